/*
 * Keeps the connection host, scheme and port in config.xml in the application data directory,
 * under xlMessenger/connection. getSettings returns them as three strings in the order domain,
 * scheme, port. When no file exists, it first runs a capture dialog that can create the file.
 * showSettings loads the values into an editing dialog and saves them if the user confirms. Every
 * write builds the XML in memory and then overwrites the whole file.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace Fenvirel.xlMessenger.UI {
    internal class ConnectionSettings {
        internal static String _PTCL_HTTP_ = "HTTP";
        internal static String _PTCL_HTTPS_ = "HTTPS";

        /// <summary>
        /// Static fields initialize in textual order. _DEF_PORT_ and _PTCL_HTTPS_ must stay above
        /// the fields that copy them, or DEF_HTTPS_PORT would be 0 and _DEF_SCHEME_ null.
        /// </summary>
        private static int _DEF_PORT_ = 443;
        private static String _DEF_SCHEME_ = _PTCL_HTTPS_;
        private static String _configFile = "config.xml";
        private static String _configRoot = "xlMessenger";
        /// <summary>
        /// Computed once, when the type is initialized.
        /// </summary>
        private static String _dlgTitle = "Connection Settings - " + Global.AppName;

        internal static int DEF_HTTP_PORT = 80;
        internal static int DEF_HTTPS_PORT = _DEF_PORT_;

        internal ConnectionSettings() {
        }

        internal static void showSettings() {
            try {
                List<String> settings = getSettings();

                // Null means no file existed and the capture dialog was not completed, so no
                // editing dialog appears.
                if (settings != null) {
                    HostServerSettingsDlg config = new HostServerSettingsDlg();

                    config.setSchemes(getConnectionSchemes());
                    config.Host = settings[0];
                    config.Scheme = settings[1];
                    // The port is stored as text, so a non-numeric value throws here and is
                    // reported by the catch below.
                    config.Port = Convert.ToInt32(settings[2]);

                    if (config.ShowDialog() != DialogResult.OK) return;

                    saveConnectionSettings(config.Host, config.Scheme, config.Port);

                    MessageBox.Show("Connection settings have been saved.", _dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex) {
                MessageBox.Show(ex.Message, _dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        private static void writeDefaultConfigSettings() {
            writeConfigSettings(String.Empty, _DEF_SCHEME_, _DEF_PORT_);
        }

        private static void writeConfigSettings(String domain, String scheme, int port) {
            // Only null is rejected, so an empty domain passes; writeDefaultConfigSettings relies
            // on that. saveConnectionSettings bypasses these checks.
            if (domain == null) throw new Exception("Invalid host domain for writing connection settings.");
            if (scheme == null) throw new Exception("Invalid scheme for writing connection settings.");
            if (port <= 0) throw new Exception("Invalid port for writing connection settings.");

            writeSettingsToFile(writeConfigXML(domain, scheme, port));
        }

        private static String getConfigFileName() {
            String appDir = xMobileUI.getAppDataDirectory();
            // For example, an appDir of C:\Data gives C:\Data\config.xml.
            return String.Format("{0}\\{1}", appDir, _configFile);
        }

        /// <summary>
        /// Produces xlMessenger/connection containing domain, scheme and port elements. The scheme
        /// is lowercased, so HTTPS is stored as "https".
        /// </summary>
        private static String writeConfigXML(String domain, String scheme, int port) {
            MemoryStream strm = new MemoryStream();
            XmlWriter xWriter = XmlWriter.Create(strm);

            xWriter.WriteStartDocument();
            xWriter.WriteStartElement(_configRoot);
            xWriter.WriteStartElement("connection");

            xWriter.WriteStartElement("domain");
            xWriter.WriteString(String.Format("{0}", domain));
            xWriter.WriteEndElement();

            xWriter.WriteElementString("scheme", scheme.ToLower());
            xWriter.WriteElementString("port", port.ToString());

            xWriter.WriteEndElement();
            xWriter.WriteEndElement();
            xWriter.Flush();

            // Copies the whole stream from the start and decodes it as UTF-8.
            byte[] xmlBytes = new byte[strm.Length];
            strm.Position = 0;
            strm.Read(xmlBytes, 0, Convert.ToInt32(strm.Length));
            String xmlStr = Encoding.UTF8.GetString(xmlBytes);
            strm.Close();

            return xmlStr;
        }

        private static List<String> readConfig() {
            String confFile = getConfigFileName();

            if (!File.Exists(confFile)) throw new Exception("Connection settings file was not found.");

            FileStream fStream = new FileStream(confFile, FileMode.Open, FileAccess.Read);
            XmlDocument xDoc = new XmlDocument();
            // With no resolver, loading fetches no external resources.
            xDoc.XmlResolver = null;
            try { xDoc.Load(fStream); }
            finally { fStream.Close(); }

            // Each path is relative to the document, so the root element must be named
            // xlMessenger. A missing element throws, while an empty element yields an empty
            // string.
            XmlNode node = xDoc.SelectSingleNode(_configRoot + "/connection/domain");
            if (node == null) throw new Exception("Missing or invalid connection host configuration.");
            String domain = node.InnerText;

            node = xDoc.SelectSingleNode(_configRoot + "/connection/scheme");
            if (node == null) throw new Exception("Missing or invalid connetion scheme configuration.");
            String scheme = node.InnerText;

            node = xDoc.SelectSingleNode(_configRoot + "/connection/port");
            if (node == null) throw new Exception("Missing or invalid connection port configuration.");
            String port = node.InnerText;

            return new List<string> { domain, scheme, port };
        }

        private static void writeSettingsToFile(String xmlStr) {
            // FileMode.Create replaces any existing file, so earlier settings are fully
            // overwritten.
            FileStream strm = new FileStream(getConfigFileName(), FileMode.Create, FileAccess.Write);
            StreamWriter writer = new StreamWriter(strm);
            try { writer.Write(xmlStr); }
            finally { writer.Close(); }
        }

        internal static void saveConnectionSettings(String domain, String protocol, int port) {
            writeSettingsToFile(writeConfigXML(domain, protocol, port));
        }

        private static void captured() { }

        /// <summary>
        /// Maps a successful HTTPS probe to HTTPS on port 443, otherwise to HTTP on port 80, and
        /// writes the file. It returns false when nothing was captured, which makes getSettings
        /// return null.
        /// </summary>
        private static bool capture() {
            try {
                ConnectionSettingsCapture capture = new ConnectionSettingsCapture();
                capture.ShowDialog();

                if (capture.Captured) {
                    String host = capture.HostDomain;
                    String protocol = (capture.IsHttpsSuccessful) ? _PTCL_HTTPS_ : _PTCL_HTTP_;
                    int port = (capture.IsHttpsSuccessful) ? DEF_HTTPS_PORT : DEF_HTTP_PORT;
                    writeConfigSettings(host, protocol, port);
                    return true;
                }
                else return false;
            }
            catch (Exception x) { throw x; }
        }

        internal static List<String> getSettings() {
            // The && short-circuits, so capture runs only when the file is missing. If capture
            // writes the file, readConfig then reads it.
            if (!File.Exists(getConfigFileName()) && !(capture())) return null;

            return readConfig();
        }

        internal static List<String> getConnectionSchemes() {
            // The dialog receives the schemes in the order HTTP, HTTPS.
            return new List<string> { _PTCL_HTTP_, _PTCL_HTTPS_ };
        }
    }
}

/*
 * Checks the rules the ribbon jobs rest on rather than whole jobs. The ribbon XML and the Addin's
 * public callbacks must name exactly the same methods. Cancelled or invalid input must stop a job
 * before it saves settings, redraws the ribbon or writes a sheet.
 */
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Fenvirel.xlMessenger.Host;
using NetOffice.OfficeApi;
using Xunit;
using static Fenvirel.xlMessenger.Tests.Ui;

namespace Fenvirel.xlMessenger.Tests
{
    /// <summary>The rules and branches the ribbon jobs rest on.</summary>
    public class RuleTests
    {
        [Fact]
        public void Ribbon_names_only_callbacks_of_the_add_in_and_wires_every_action()
        {
            using (Host host = new Host())
            {
                XDocument ribbon = XDocument.Parse(host.Addin.GetCustomUI("Microsoft.Excel.Workbook"));
                // Every callback name used by onAction, getVisible or getLabel anywhere in the
                // ribbon, each listed once.
                string[] named = ribbon.Descendants().SelectMany(e => e.Attributes())
                    .Where(a => a.Name == "onAction" || a.Name == "getVisible" || a.Name == "getLabel").Select(a => a.Value).Distinct().ToArray();
                // Public instance methods of Addin whose only parameter is an IRibbonControl count
                // as callbacks.
                string[] callbacks = typeof(Addin).GetMethods(BindingFlags.Public | BindingFlags.Instance)
                    .Where(m => m.GetParameters().Select(p => p.ParameterType).SequenceEqual(new[] { typeof(IRibbonControl) })).Select(m => m.Name).ToArray();
                // Checked both ways: no ribbon name lacks a method, and no such method is left
                // unwired.
                Assert.Empty(named.Except(callbacks));
                Assert.Empty(callbacks.Except(named));
                Assert.Equal("CustomUI_OnLoad", (string)ribbon.Root.Attribute("onLoad"));
            }
        }

        [Fact]
        public void A_cancelled_first_run_writes_no_settings_and_asks_no_login()
        {
            using (Host host = new Host(domain: null))
            {
                Run(() => host.Press("btnLogin"), Dialog("ConnectionSettingsCapture", null, "btnCancel"));
                // A second job after the cancel asks again, which shows nothing was stored.
                Run(() => host.Press("btnWebsite"), Dialog("ConnectionSettingsCapture", null, "btnCancel"));
                Assert.False(File.Exists(Host.ConfigFile));
                Assert.True(host.Visible("btnLogin"));
            }
        }

        [Fact]
        public void Login_asks_again_for_a_missing_password_before_calling_the_server()
        {
            using (Host host = new Host())
            {
                Run(() => host.Press("btnLogin"), Login("demo", ""), Box("Error: Invalid authentication password for request."), Dialog("LoginDlg", null, "btnCancel"));
                Assert.True(host.Visible("btnLogin"));
                // Nothing redrawn, so the login state never changed.
                Assert.Empty(host.Invalidated);
            }
        }

        [Fact]
        public void A_report_without_reference_is_refused_and_writes_no_sheet()
        {
            using (Host host = new Host(signIn: true))
            {
                // A single space counts as no reference.
                Run(() => host.Press("btnSpecificReport"), Set("SpecificMessageReportDlg", "txtMessageId", " "), Box("Message template identifier has not been set."));
                Assert.Equal(1, host.Excel.Worksheets.Count);
            }
        }
    }
}

// Stand-in for the Fenvirel messaging web API, written from the calls the Fenvirel.Notify client
// library makes (POST {scheme}://{host}:{port}/v4/{resource}); it is not the real service.
// This file is its HTTP side: a minimal HTTP/1.1 server on 127.0.0.1 only (request line, headers,
// Content-Length or chunked body, Expect: 100-continue, one request per connection), answering
// with status 200, Content-Type equal to the Accept label and the handshake envelope.
// Run: mono NotifyServer.exe <port> [accounts-file]   (port 0 picks a free port)
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace NotifyServer
{
    public class Server
    {
        const string Xml = "application/xml";
        const string GzbinXml = "application/vnd.fenvirel.zbm.gzbin+xml";

        TcpListener listener;
        Thread loop;
        Api api;

        /// <summary>The port listened on (the chosen one when started with port 0).</summary>
        public int Port { get; private set; }

        /// <summary>Reads the accounts file (default: accounts.xml beside this assembly) and listens on 127.0.0.1:port.</summary>
        public void Start(int port, string accountsFile)
        {
            api = new Api(accountsFile ?? Path.Combine(Path.GetDirectoryName(typeof(Server).Assembly.Location), "accounts.xml"));
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            loop = new Thread(AcceptLoop) { IsBackground = true };
            loop.Start();
        }

        public void Stop()
        {
            if (listener != null) listener.Stop();
            if (loop != null) loop.Join(2000);
        }

        void AcceptLoop()
        {
            while (true)
            {
                TcpClient c;
                try { c = listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(c));
            }
        }

        void Serve(TcpClient c)
        {
            using (c)
            {
                try
                {
                    c.ReceiveTimeout = c.SendTimeout = 30000;
                    Stream s = c.GetStream();
                    string[] head = ReadHead(s);
                    if (head == null) return;
                    string[] req = head[0].Split(' ');
                    var h = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 1; i < head.Length; i++)
                    {
                        int k = head[i].IndexOf(':');
                        if (k > 0) h[head[i].Substring(0, k).Trim()] = head[i].Substring(k + 1).Trim();
                    }
                    if (Header(h, "Expect").Equals("100-continue", StringComparison.OrdinalIgnoreCase))
                        Write(s, "HTTP/1.1 100 Continue\r\n\r\n");
                    byte[] body = ReadBody(s, h);

                    string accept = Header(h, "Accept"), path = req.Length > 1 ? req[1].Split('?')[0] : "", data = null;
                    bool gz = accept == GzbinXml;
                    int id;
                    if (accept != "" && !gz && accept != Xml && accept != "*/*") id = 1101;
                    else if (req[0] != "POST" || !path.StartsWith("/v4/")) id = 1402;
                    else id = api.Handle(path.Substring(4), Header(h, "Authorization"), Header(h, "Content-Type"), body, out data);

                    string text = "<response><handshake><id>" + id + "</id></handshake>" + (data == null ? "" : "<data>" + data + "</data>") + "</response>";
                    byte[] answer = Encoding.UTF8.GetBytes(gz ? Gzip(text) : text);
                    Write(s, "HTTP/1.1 200 OK\r\nContent-Type: " + (gz ? GzbinXml : Xml) + "\r\nContent-Length: " + answer.Length + "\r\nConnection: close\r\n\r\n");
                    s.Write(answer, 0, answer.Length);
                    Console.WriteLine("{0} {1} -> {2}", req[0], path, id);
                }
                catch (IOException) { }
                catch (SocketException) { }
            }
        }

        static string Header(Dictionary<string, string> h, string name)
        {
            string v;
            return h.TryGetValue(name, out v) ? v : "";
        }

        static void Write(Stream s, string text)
        {
            byte[] b = Encoding.ASCII.GetBytes(text);
            s.Write(b, 0, b.Length);
        }

        static string ReadLine(Stream s)
        {
            var b = new StringBuilder();
            for (int c; (c = s.ReadByte()) != '\n'; b.Append((char)c))
                if (c < 0) throw new IOException("connection closed");
            return b.ToString().TrimEnd('\r');
        }

        // The request line and header lines, up to the empty line; null when the client sent nothing.
        static string[] ReadHead(Stream s)
        {
            var lines = new List<string>();
            try
            {
                for (string line; (line = ReadLine(s)) != "" || lines.Count == 0;)
                    if (line != "") lines.Add(line);
            }
            catch (IOException) { return null; }
            return lines.ToArray();
        }

        static byte[] ReadBody(Stream s, Dictionary<string, string> h)
        {
            var ms = new MemoryStream();
            if (Header(h, "Transfer-Encoding").IndexOf("chunked", StringComparison.OrdinalIgnoreCase) >= 0)
                for (int n; (n = Convert.ToInt32(ReadLine(s).Split(';')[0].Trim(), 16)) > 0; ReadLine(s)) Copy(s, ms, n);
            else if (Header(h, "Content-Length") != "") Copy(s, ms, long.Parse(Header(h, "Content-Length")));
            return ms.ToArray();
        }

        static void Copy(Stream s, Stream to, long n)
        {
            var buf = new byte[8192];
            for (int r; n > 0; n -= r)
            {
                r = s.Read(buf, 0, (int)Math.Min(buf.Length, n));
                if (r <= 0) throw new IOException("body cut short");
                to.Write(buf, 0, r);
            }
        }

        // gzbin: base64 of the gzip of the UTF-8 text.
        static string Gzip(string text)
        {
            var ms = new MemoryStream();
            using (var z = new GZipStream(ms, CompressionMode.Compress))
            {
                byte[] b = Encoding.UTF8.GetBytes(text);
                z.Write(b, 0, b.Length);
            }
            return Convert.ToBase64String(ms.ToArray());
        }
    }

    static class Program
    {
        static int Main(string[] args)
        {
            int port;
            if (args.Length < 1 || !int.TryParse(args[0], out port))
            {
                Console.Error.WriteLine("usage: mono NotifyServer.exe <port> [accounts-file]");
                return 2;
            }
            var server = new Server();
            server.Start(port, args.Length > 1 ? args[1] : null);
            Console.WriteLine("NotifyServer listening on http://127.0.0.1:{0}/v4/", server.Port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}

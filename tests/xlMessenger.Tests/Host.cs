using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Fenvirel.xlMessenger.Host;
using Fenvirel.xlMessenger.UI;
using NetOffice.OfficeApi;
using NetOffice.Tools;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Fenvirel.xlMessenger.Tests
{
    /// <summary>
    /// Plays Excel for one test: the in-memory workbook, the stand-in server, and the add-in joined as
    /// Excel joins it (OnConnection, OnStartupComplete, the ribbon's onLoad), its ribbon buttons pressed
    /// through the callbacks the ribbon XML names.
    /// </summary>
    class Host : IDisposable, IRibbonUI
    {
        public static readonly string ConfigFile = Path.GetDirectoryName(typeof(xMobileUI).Assembly.Location) + "\\config.xml";

        public readonly NotifyServer.Server Server = new NotifyServer.Server();
        public readonly NetOffice.ExcelApi.Application Excel = new NetOffice.ExcelApi.Application();
        public readonly Addin Addin = new Addin();
        public readonly List<string> Invalidated = new List<string>();
        readonly XDocument ribbon;

        public Host(string domain = "localhost", bool signIn = false)
        {
            Server.Start(0, null);
            File.Delete(ConfigFile);
            if (domain != null)
                File.WriteAllText(ConfigFile, "<xlMessenger><connection><domain>" + domain + "</domain><scheme>http</scheme><port>" + Server.Port + "</port></connection></xlMessenger>");
            Array custom = new object[0];
            ((IDTExtensibility2)Addin).OnConnection(Excel, ext_ConnectMode.ext_cm_Startup, null, ref custom);
            ((IDTExtensibility2)Addin).OnStartupComplete(ref custom);
            ribbon = XDocument.Parse(Addin.GetCustomUI("Microsoft.Excel.Workbook"));
            Invoke(ribbon.Root.Attribute("onLoad").Value, this);
            if (signIn) Ui.Run(() => Press("btnLogin"), Ui.Login("demo", "s3cret"));
        }

        /// <summary>Calls the button's onAction callback with a control carrying its id.</summary>
        public void Press(string id) { Invoke(Control(id).Attribute("onAction").Value, new Ctl(id)); }

        /// <summary>A control shows when it and its group both show.</summary>
        public bool Visible(string id)
        {
            return Control(id).AncestorsAndSelf().All(e => e.Attribute("getVisible") == null || (bool)Invoke(e.Attribute("getVisible").Value, new Ctl((string)e.Attribute("id"))));
        }

        public string[] Shown()
        {
            return ribbon.Descendants().Where(e => e.Name.LocalName == "button").Select(e => (string)e.Attribute("id")).Where(Visible).ToArray();
        }

        XElement Control(string id) { return ribbon.Descendants().Single(e => (string)e.Attribute("id") == id); }

        object Invoke(string callback, object arg) { return Addin.GetType().GetMethod(callback).Invoke(Addin, new[] { arg }); }

        public void InvalidateControl(string controlID) { Invalidated.Add(controlID); }

        public void Dispose()
        {
            Server.Stop();
            File.Delete(ConfigFile);
        }

        class Ctl : IRibbonControl
        {
            public Ctl(string id) { Id = id; }
            public string Id { get; private set; }
        }
    }

    /// <summary>
    /// Runs ribbon jobs on one UI thread, as Excel does (WinForms' synchronization context posts to the
    /// first thread that used it); a timer on that thread hands each dialog that opens (progress windows
    /// aside) to the next answer, and an unexpected dialog fails the test.
    /// </summary>
    static class Ui
    {
        static readonly BlockingCollection<Action> jobs = new BlockingCollection<Action>();

        static Ui()
        {
            Thread thread = new Thread(() =>
            {
                SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
                foreach (Action job in jobs.GetConsumingEnumerable()) job();
            });
            thread.IsBackground = true;
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }

        public static void Run(Action job, params Action<Form>[] answers)
        {
            Exception error = null;
            int next = 0;
            ManualResetEvent done = new ManualResetEvent(false);
            jobs.Add(() =>
            {
                System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
                Form last = null;
                timer.Tick += (s, e) =>
                {
                    Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && !(f is ProgressDlg));
                    if (form == null || form == last) return;
                    last = form;
                    try
                    {
                        if (error != null || next == answers.Length) throw new Exception("Unexpected dialog: " + form.Name + " " + BoxText(form));
                        answers[next++](form);
                    }
                    catch (Exception x)
                    {
                        if (error == null) error = x;
                        form.DialogResult = DialogResult.Cancel;
                    }
                };
                timer.Start();
                try { job(); }
                catch (Exception x) { error = error ?? x; }
                timer.Dispose();
                done.Set();
            });
            if (!done.WaitOne(60000)) throw new TimeoutException("The job did not end.");
            if (error != null) throw new Exception(error.Message, error);
            Assert.Equal(answers.Length, next);
        }

        public static T Get<T>(Form form, string name) where T : Control { return (T)form.Controls.Find(name, true).Single(); }

        /// <summary>Checks the dialog, lets fill set its fields, then presses its button.</summary>
        public static Action<Form> Dialog(string name, Action<Form> fill, string button = "btnOK")
        {
            return form =>
            {
                Assert.Equal(name, form.Name);
                if (fill != null) fill(form);
                // Clicked after this tick, so a box the click opens gets ticks of its own.
                form.BeginInvoke((MethodInvoker)Get<Button>(form, button).PerformClick);
            };
        }

        public static Action<Form> Set(string dialog, string field, string text, string button = "btnOK")
        {
            return Dialog(dialog, f => Get<Control>(f, field).Text = text, button);
        }

        public static Action<Form> Login(string login, string password)
        {
            return Dialog("LoginDlg", f => { Get<TextBox>(f, "txtLogin").Text = login; Get<TextBox>(f, "txtPassword").Text = password; });
        }

        /// <summary>A message box (a Form in Mono's WinForms): its text must hold expected; answered with result.</summary>
        public static Action<Form> Box(string expected, DialogResult result = DialogResult.OK)
        {
            return form =>
            {
                Assert.Contains(expected, form.Name + BoxText(form));
                form.DialogResult = result;
            };
        }

        static string BoxText(Form form)
        {
            FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            return text == null ? "" : (string)text.GetValue(form);
        }
    }
}

/*
 * Drives each ribbon button of the add-in from end to end. A Host is built, a button is pressed,
 * and the dialogs and message boxes the job is expected to raise are answered in order. The test
 * then checks the visible buttons, the config file, the opened URLs or the new worksheet.
 * SignedOut and SignedIn are the exact lists that Host.Shown is compared with. Send logs in
 * through the messaging library itself to create a real message reference on host.Server, which
 * the report and scheduled-message tests then query.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Fenvirel.Notify.Enums;
using Fenvirel.Notify.Request;
using Fenvirel.Notify.Response;
using Xunit;
using static Fenvirel.xlMessenger.Tests.Ui;

namespace Fenvirel.xlMessenger.Tests
{
    /// <summary>One test per ribbon job of the add-in, against the stand-in server.</summary>
    public class JobTests
    {
        /// <summary>
        /// Buttons visible with nobody signed in, in the order Shown returns them. Assert.Equal
        /// compares element by element, so reordering either list fails the tests.
        /// </summary>
        static readonly string[] SignedOut = { "btnLogin", "btnHostSettings", "btnWebsite", "btnUserGuide", "btnAbout" };
        /// <summary>
        /// Signed-in set: everything except btnLogin, with the settings, website, guide and about
        /// buttons kept at the end.
        /// </summary>
        static readonly string[] SignedIn = { "btnSendSMS", "btnSendFromSession", "btnSessionMessages", "btnScheduledMessages",
            "btnSessionReport", "btnSpecificReport", "btnCreditBalance", "btnLogout", "btnHostSettings", "btnWebsite", "btnUserGuide", "btnAbout" };

        [Fact]
        public void Login_asks_the_domain_on_first_run_then_signs_in_against_the_server()
        {
            // domain: null starts without a saved domain, so the first login press must ask for
            // connection settings before the login dialog.
            using (Host host = new Host(domain: null))
            {
                Assert.Equal(SignedOut, host.Shown());
                // First run: the domain is captured and written (no HTTPS answers, so HTTP on 80); the login is cancelled.
                Run(() => host.Press("btnLogin"), Set("ConnectionSettingsCapture", "txtDomain", "localhost"), Dialog("LoginDlg", null, "btnCancel"));
                // Only the domain was typed; the scheme and port in the file are filled in by the
                // add-in.
                Assert.Contains("<domain>localhost</domain><scheme>http</scheme><port>80</port>", File.ReadAllText(Host.ConfigFile));
                // Port 80 is not where host.Server listens, so the port is set to the server's
                // before the real login; without this step the sign-in below could not connect.
                Run(() => host.Press("btnHostSettings"),
                    Dialog("HostServerSettingsDlg", f => Get<NumericUpDown>(f, "nudPort").Value = host.Server.Port), Box("saved"));

                // A wrong password first: the failure box appears and the login dialog comes back,
                // so the second Login answer is the one that signs in.
                Run(() => host.Press("btnLogin"), Login("demo", "wrong"), Box("User authentication failed."), Login("demo", "s3cret"));

                Assert.Equal(SignedIn, host.Shown());
                // Controls the add-in asked the ribbon to redraw after sign-in, in order; a login
                // that never reaches the server leaves this list empty.
                Assert.Equal(new[] { "btnLogin", "btnLogout", "grpMessaging", "grpReporting", "grpMyAccount" }, host.Invalidated);
            }
        }

        [Fact]
        public void Logout_when_confirmed_leaves_only_login()
        {
            using (Host host = new Host(signIn: true))
            {
                // Answering No keeps the session, so the signed-in set must be unchanged before
                // the Yes case is tried.
                Run(() => host.Press("btnLogout"), Box("terminate your session", DialogResult.No));
                Assert.Equal(SignedIn, host.Shown());
                Run(() => host.Press("btnLogout"), Box("terminate your session", DialogResult.Yes));
                Assert.Equal(SignedOut, host.Shown());
            }
        }

        /// <summary>
        /// Puts host, scheme and port into one space-separated string, e.g. "localhost HTTP 5000"
        /// for port 5000, so a whole form state is checked in one assertion.
        /// </summary>
        static string Settings(Form f)
        {
            return Get<TextBox>(f, "txtHost").Text + " " + Get<ComboBox>(f, "cmbScheme").Text + " " + Get<NumericUpDown>(f, "nudPort").Value;
        }

        [Fact]
        public void Connection_settings_are_shown_changed_and_saved()
        {
            using (Host host = new Host())
            {
                Run(() => host.Press("btnHostSettings"), Dialog("HostServerSettingsDlg", f =>
                {
                    // Defaults for a fresh Host: localhost over HTTP on the server's port.
                    Assert.Equal("localhost HTTP " + host.Server.Port, Settings(f));
                    Get<TextBox>(f, "txtHost").Text = "example.org";
                    Get<ComboBox>(f, "cmbScheme").SelectedItem = "HTTPS";
                    Get<NumericUpDown>(f, "nudPort").Value = 8443;
                }), Box("Connection settings have been saved."));
                // Reopening and cancelling shows the changed values were stored, not just left in
                // the closed form.
                Run(() => host.Press("btnHostSettings"), Dialog("HostServerSettingsDlg", f => Assert.Equal("example.org HTTPS 8443", Settings(f)), "btnCancel"));
            }
        }

        [Fact]
        public void Credit_balance_shows_the_server_balance()
        {
            using (Host host = new Host(signIn: true))
                Run(() => host.Press("btnCreditBalance"), Box("Your current balance is SZL100."));
        }

        [Fact]
        public void Website_and_user_guide_hand_their_URL_to_the_browser()
        {
            // The test relies on the URL launch finding xdg-open through PATH; a shell script of
            // that name appends each URL it gets to the opened file, one per line.
            string bin = Path.Combine(Path.GetTempPath(), "xlMessenger-browser"), opened = Path.Combine(bin, "opened");
            Directory.CreateDirectory(bin);
            // Removes output of earlier runs so only this run's two URLs are counted.
            File.Delete(opened);
            File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh\necho \"$1\" >> \"" + opened + "\"\n");
            // Without the execute bit the script could not be started.
            Process.Start("chmod", "+x " + Path.Combine(bin, "xdg-open")).WaitForExit();
            // Prepended so this script is found before any system xdg-open.
            Environment.SetEnvironmentVariable("PATH", bin + ":" + Environment.GetEnvironmentVariable("PATH"));

            using (Host host = new Host())
            {
                Run(() => host.Press("btnWebsite"));
                Run(() => host.Press("btnUserGuide"));
            }
            // The launches may finish after Press returns, so this polls up to 50 times at 100 ms,
            // about five seconds, until both lines exist.
            for (int i = 0; i < 50 && (!File.Exists(opened) || File.ReadAllLines(opened).Length < 2); i++) Thread.Sleep(100);
            // Launch order is not fixed, so lines are sorted by length; the shorter site URL comes
            // first.
            Assert.Equal(new[] { "http://localhost", "http://localhost/apps/xlmessenger/manual" }, File.ReadAllLines(opened).OrderBy(l => l.Length));
        }

        [Fact]
        public void About_shows_the_add_in()
        {
            using (Host host = new Host())
                Run(() => host.Press("btnAbout"), Dialog("AboutxMobileDlg", f => Assert.Equal("xlMessenger", Get<Label>(f, "lblAppName").Text)));
        }

        /// <summary>Sends an SMS to 76123456 through the library, as the send dialog would; gives its reference.</summary>
        static string Send(Host host, DateTime? schedule = null)
        {
            // Logs in with the demo credentials the login test accepts, on a plain connection to
            // host.Server.Port.
            AuthRequest auth = new AuthRequest();
            auth.setHostEx("api.localhost");
            auth.useSecureConnectionEx(false, host.Server.Port);
            auth.setAuthModel(AuthModel.PORTAL_PASS);
            auth.setAuthLogin("demo");
            auth.setAuthPassword("s3cret");
            SMSRequest sms = new SMSRequest(auth.authenticate());
            sms.setSender("ACME");
            sms.setMessage("Meeting moved to 10:00");
            sms.addDestination("76123456");
            // Without a schedule the message goes out at once; the scheduled test passes a time
            // together with a fixed +02:00 offset.
            if (schedule.HasValue) sms.setScheduleDateTime(schedule.Value, "+02:00");
            // One destination, so the first report item holds the reference that the report and
            // schedule dialogs are queried with.
            return ((MessageResponse)sms.submit()).getReports().getItem(0).getReference();
        }

        [Fact]
        public void Specific_message_report_writes_a_new_sheet_or_shows_the_server_error()
        {
            using (Host host = new Host(signIn: true))
            {
                string reference = Send(host);
                Run(() => host.Press("btnSpecificReport"), Set("SpecificMessageReportDlg", "txtMessageId", reference));

                // The report goes to a new sheet beside the workbook's single starting sheet and
                // becomes the active one.
                Assert.Equal(2, host.Excel.Worksheets.Count);
                // Value2 of a multi-cell range is a 1-based 2D array: row 1 holds headers, row 2
                // the message.
                object[,] cells = (object[,])((NetOffice.ExcelApi.Worksheet)host.Excel.ActiveSheet).UsedRange.Value2;
                Assert.Equal(new object[] { "Message Id", "Phone Number", "Country", "Message Type", "Message", "From", "Length", "Count", "Status", "Status Description", "Submit Date", "Report Date" },
                    Enumerable.Range(1, 12).Select(c => cells[1, c]));
                // 76123456 was sent, and the report gives it as 26876123456.
                Assert.Equal(new object[] { "26876123456", "Meeting moved to 10:00", "ACME", "DELIVERED", "Message has been delivered" },
                    new[] { cells[2, 2], cells[2, 5], cells[2, 6], cells[2, 9], cells[2, 10] });

                // An unknown reference brings the server's error back as a box.
                Run(() => host.Press("btnSpecificReport"), Set("SpecificMessageReportDlg", "txtMessageId", "no-such-reference"),
                    Box("Missing or invalid message reference identifier."));
                // Still two sheets: the failed lookup added none.
                Assert.Equal(2, host.Excel.Worksheets.Count);
            }
        }

        [Fact]
        public void Scheduled_messages_are_listed_all_or_by_days_and_none_gives_a_box()
        {
            using (Host host = new Host(signIn: true))
            {
                // Two days ahead keeps the whole date range in the future.
                DateTime day = DateTime.Today.AddDays(2);
                // Late on its day, so a range must take its last day whole.
                string reference = Send(host, day.AddHours(23.5));
                // Shared answer: the list must show exactly the one reference in its second
                // column, then it is closed.
                Action<Form> listed = Dialog("MessagesViewDlg", f => Assert.Equal(new[] { reference },
                    Get<ListView>(f, "lvMessages").Items.Cast<ListViewItem>().Select(i => i.SubItems[1].Text)), "btnClose");
                // Builds the answer that switches the specifier to a date range with the given
                // from and to days.
                Func<DateTime, DateTime, Action<Form>> days = (from, to) => Dialog("ScheduledSpecifierDlg", f =>
                {
                    Get<RadioButton>(f, "rbDateRange").Checked = true;
                    Get<DateTimePicker>(f, "dtpFrom").Value = from;
                    Get<DateTimePicker>(f, "dtpTo").Value = to;
                });

                // A null fill keeps the dialog's own choice, which lists all scheduled messages.
                Run(() => host.Press("btnScheduledMessages"), Dialog("ScheduledSpecifierDlg", null), listed);
                // From and to are both the message's day, and the 23:30 message must still be
                // found.
                Run(() => host.Press("btnScheduledMessages"), days(day, day), listed);
                // The range starts the day after, so the message falls outside and a box replaces
                // the list.
                Run(() => host.Press("btnScheduledMessages"), days(day.AddDays(1), day.AddDays(3)), Box("There are no scheduled messages."));
            }
        }
    }
}

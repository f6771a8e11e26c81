/*
 * Drives the send-SMS dialog and the session-message jobs. The send dialog is modeless, so Open
 * runs it in its own message loop, and Later answers it from a timer once it is usable; a chain of
 * answers can therefore press buttons whose work opens further dialogs and boxes. Destinations
 * come from cells written by Fill and from range addresses returned by a scripted InputBox.
 * Results are read back with Row, and the static busy set keeps a timer from answering a form
 * while another answer to it is still running.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Fenvirel.xlMessenger.Host;
using Fenvirel.xlMessenger.UI;
using Worksheet = NetOffice.ExcelApi.Worksheet;
using Xunit;
using static Fenvirel.xlMessenger.Tests.Ui;

namespace Fenvirel.xlMessenger.Tests
{
    /// <summary>Send SMS and the session-message jobs (issue 5), against the stand-in server.</summary>
    public class SendSMSTests
    {
        [Fact]
        public void Job1_send_SMS_to_numbers_selected_in_the_sheet()
        {
            using (Host host = new Host(signIn: true))
            {
                // Four numbers in A1:A4; column B stays empty.
                Fill(host, new[] { "26876123456" }, new[] { "26871234567" }, new[] { "78123456" }, new[] { "447700900123" });
                // A single empty cell first: it adds nothing.
                int asked = 0;
                // The first InputBox call returns the empty B1, and every later call returns the
                // filled column.
                host.Excel.InputBoxHandler = (prompt, title) => asked++ == 0 ? "$B$1" : "$A$1:$A$4";

                // Sending with no text is refused; then text is typed and B1 is added, so there
                // are no destinations; then A1:A4 is added, 447700900123 is refused by the route
                // check, and three numbers are sent.
                Run(() => Open(host, "btnSendSMS"),
                    Later("SendSMSDlg", null, "btnSend"), Box("Invalid message text."),
                    Later("SendSMSDlg", f =>
                    {
                        Get<TextBox>(f, "txtMessage").Text = "Hello";
                        Get<Button>(f, "btnAddDests").PerformClick();
                    }, "btnSend"), Box("There are no destinations"),
                    Later("SendSMSDlg", null, "btnAddDests"), Box("447700900123: Invalid or network route not permitted"),
                    Later("SendSMSDlg", f => Assert.Equal(3, Get<ListView>(f, "lvDests").Items.Count), "btnSend"));

                // The send results go to the active sheet, with headers in row 1.
                Assert.Equal(new[] { "Message Id", "Phone Number", "Status", "Status Description" }, Row(host, 1));
                Assert.Equal(new[] { "26876123456", "SUBMITTED" }, Row(host, 2).Skip(1).Take(2));
                Assert.Equal(new[] { "26871234567", "REJECTED_NETWORK" }, Row(host, 3).Skip(1).Take(2));
                // 78123456 from the sheet is sent as 26878123456.
                Assert.Equal(new[] { "26878123456", "SUBMITTED" }, Row(host, 4).Skip(1).Take(2));
                // Each destination gets its own message id.
                Assert.NotEqual(Row(host, 2)[0], Row(host, 4)[0]);
            }
        }

        [Fact]
        public void Job2_and_5_personalised_SMS_gives_each_row_its_text_shown_in_the_session_report()
        {
            using (Host host = new Host(signIn: true))
            {
                // A header row, then three people; Cid's amount cell is left empty.
                Fill(host, new[] { "Phone", "Name", "Amount" }, new[] { "26876123456", "Ann", "12.50" },
                     new[] { "26878123456", "Bob", "7" }, new[] { "26879123456", "Cid", null });
                string[] columns = { "A", "B", "C" };

                Run(() => Open(host, "btnSendSMS"),
                    Later("SendSMSDlg", f => Get<TextBox>(f, "txtMessage").Text = "Hi {$name}, you owe {$amount}", "btnAddDests"),
                    Later("PersonalisedValuesColumnsDlg", f =>
                    {
                        DataGridView grid = Get<DataGridView>(f, "dataGridView1");
                        // Maps each placeholder row to sheet column A, B or C.
                        for (int i = 0; i < 3; i++) grid.Rows[i].Cells[1].Value = columns[i];
                        grid.Rows[2].Cells[2].Value = false; // the amount's value, not its text: null when empty
                    }, "btnOptions"),
                    Dialog("PersonalisedValuesOptionsDlg", f => Get<DataGridView>(f, "dgvReplacements").Rows[1].Cells[1].Value = "0"),
                    Dialog("PersonalisedValuesColumnsDlg", null),
                    Later("SendSMSDlg", f => Assert.Equal(new[] { "{Ann, 12.50}", "{Bob, 7}", "{Cid, 0}" },
                        Get<ListView>(f, "lvDests").Items.Cast<ListViewItem>().Select(i => i.SubItems[2].Text)), "btnSend"));

                // The report for the newest session message lists the text each destination got.
                Run(() => host.Press("btnSessionReport"), Dialog("SelectSessionMessageDlg", f => SelectLast(f), "btnQueryReport"));

                // The Message column is found by its header, not by a fixed index.
                int message = Array.IndexOf(Row(host, 1), "Message");
                // Cid's empty amount became 0 through the replacement set in the options dialog.
                Assert.Equal(new[] { "Hi Ann, you owe 12.50", "Hi Bob, you owe 7", "Hi Cid, you owe 0" }, new[] { 2, 3, 4 }.Select(r => Row(host, r)[message]));
            }
        }

        [Fact]
        public void Job3_session_messages_lists_the_sent_message_and_forwards_it()
        {
            using (Host host = new Host(signIn: true))
            {
                SendPlain(host, "Forward me");
                // Every add-in made in this test process subscribed the static forward event; only this one answers.
                FieldInfo forward = typeof(xMobileUI).Assembly.GetType("Fenvirel.xlMessenger.UI.SessionMessages").GetField("onForwardSessionMessage", BindingFlags.NonPublic | BindingFlags.Static);
                // The add-in's own UI object, read from a private field.
                object ui = typeof(Addin).GetField("xMobileApp", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(host.Addin);
                // Binds the static field to this test's UI alone, replacing every earlier
                // subscriber.
                forward.SetValue(null, Delegate.CreateDelegate(forward.FieldType, ui, "OnForwardSessionMessage"));

                Run(() => Open(host, "btnSessionMessages"),
                    Dialog("SelectSessionMessageDlg", f =>
                    {
                        // In this job the query button is labelled Forward.
                        Assert.Equal("&Forward", Get<Button>(f, "btnQueryReport").Text);
                        ListViewItem last = SelectLast(f);
                        Assert.Equal(new[] { "SMS", "TEXT (GSM Default)", "ACME" }, new[] { last.SubItems[1].Text, last.SubItems[2].Text, last.SubItems[3].Text });
                    }, "btnQueryReport"),
                    Later("SendSMSDlg", f => Assert.Equal("Forward me", Get<TextBox>(f, "txtMessage").Text), "btnClose"));
            }
        }

        [Fact]
        public void Job4_send_SMS_from_a_session_message_starts_from_it()
        {
            using (Host host = new Host(signIn: true))
            {
                SendPlain(host, "Send me again");

                Run(() => Open(host, "btnSendFromSession"),
                    Dialog("SelectSessionMessageDlg", f => SelectLast(f), "btnQueryReport"),
                    Later("SendSMSDlg", f =>
                    {
                        Assert.Equal("Send me again", Get<TextBox>(f, "txtMessage").Text);
                        Assert.Equal("ACME", Get<ComboBox>(f, "cboSender").Text);
                        // "Send me again" has 13 characters, which fit in one message.
                        Assert.Equal("Characters: 13, Messages: 1", Get<Label>(f, "lblCount").Text);
                    }, "btnClose"));
            }
        }

        /// <summary>Presses the button, then runs the modeless send dialog it opens until it closes.</summary>
        static void Open(Host host, string button)
        {
            host.Press(button);
            Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Name == "SendSMSDlg");
            // No send dialog was opened, so there is no loop to run.
            if (dialog == null) return;
            // A failed answer cancels the dialog it met, which does not close a modeless one.
            System.Windows.Forms.Timer watch = new System.Windows.Forms.Timer { Interval = 100 };
            // Checks every 100 ms; closing the dialog ends Application.Run below.
            watch.Tick += (s, e) => { if (dialog.DialogResult == DialogResult.Cancel) dialog.Close(); };
            watch.Start();
            // Blocks in a message loop until the dialog closes; the Later timers and this watch
            // tick inside it.
            Application.Run(dialog);
            watch.Dispose();
        }

        /// <summary>
        /// Forms whose answer is running right now. PerformClick can open nested dialogs that pump
        /// messages and let this form's other timers tick again.
        /// </summary>
        static readonly System.Collections.Generic.HashSet<Form> busy = new System.Collections.Generic.HashSet<Form>();

        /// <summary>As Dialog, but run by a timer of its own once the dialog is usable and the work of its last
        /// button is over (a progress window may still be over it), so the dialogs this work opens are answered too.</summary>
        static Action<Form> Later(string name, Action<Form> fill, string button)
        {
            return form =>
            {
                Assert.Equal(name, form.Name);
                System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 20 };
                timer.Tick += (s, e) =>
                {
                    // Waits while a progress window or a child dialog has disabled the form, or
                    // while another answer to it is mid-click.
                    if (!form.Enabled || busy.Contains(form)) return;
                    // Disposed first so this answer runs only once.
                    timer.Dispose();
                    busy.Add(form);
                    try
                    {
                        if (fill != null) fill(form);
                        Get<Button>(form, button).PerformClick();
                    }
                    finally { busy.Remove(form); }
                };
                timer.Start();
            };
        }

        static void SendPlain(Host host, string text)
        {
            Fill(host, new[] { "26876123456" });
            // Every InputBox call returns A1, the one filled cell.
            host.Excel.InputBoxHandler = (prompt, title) => "$A$1";
            Run(() => Open(host, "btnSendSMS"), Later("SendSMSDlg", f =>
            {
                Get<TextBox>(f, "txtMessage").Text = text;
                Get<Button>(f, "btnAddDests").PerformClick();
            }, "btnSend"));
        }

        static ListViewItem SelectLast(Form form)
        {
            ListView list = Get<ListView>(form, "lvSessionMessages");
            // The newest session message is the last item; an empty list throws here.
            ListViewItem last = list.Items[list.Items.Count - 1];
            last.Selected = true;
            return last;
        }

        static void Fill(Host host, params string[][] rows)
        {
            Worksheet sheet = (Worksheet)host.Excel.ActiveSheet;
            // Sheet cells are 1-based, hence the +1; a null entry leaves its cell empty.
            for (int r = 0; r < rows.Length; r++)
                for (int c = 0; c < rows[r].Length; c++)
                    sheet.Cells[r + 1, c + 1].Value2 = rows[r][c];
        }

        static string[] Row(Host host, int row)
        {
            Worksheet sheet = (Worksheet)host.Excel.ActiveSheet;
            object[,] values = (object[,])sheet.Range(sheet.Cells[row, 1], sheet.Cells[row, 20]).Value2;
            // Reads columns A to T and drops trailing blanks; Convert.ToString(null) gives "", so
            // "Id", "", "x", "", "" becomes "Id", "", "x".
            return Enumerable.Range(1, 20).Select(c => Convert.ToString(values[1, c])).Reverse().SkipWhile(v => v == "").Reverse().ToArray();
        }
    }
}

/*
 * Dialog for composing and submitting one SMS. The load handler builds the request from the
 * profile before anything else runs, and every later handler works on that same request.
 * Destinations are read from the sheet into the request and shown in the list view. Send hands the
 * request to a background worker while a modal progress dialog blocks the UI thread. After a
 * successful send it raises OnMessageSubmitted and closes; on any failure it stays open so the
 * user can try again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using Fenvirel.Notify.Compose;
using Fenvirel.Notify.Enums;
using Fenvirel.Notify.Request;
using Fenvirel.Notify.Response;
using Fenvirel.Notify.Store;
using Fenvirel.xlMessenger.UI.Messaging;
using Fenvirel.xlMessenger.UI.Messaging.SMS;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Composes an SMS on an SMSRequest built with the profile, reads its destinations from the
      /// sheet and submits it. Shown modeless, so the sheet stays usable while composing.
      /// </summary>
      internal partial class SendSMSDlg : Form
      {
            internal delegate void MessageSubmitted(MessageSubmittedEventArgs ea);
            /// <summary>
            /// Raised at most once per dialog, after a successful submit and just before the dialog
            /// closes. It is skipped when nothing is subscribed.
            /// </summary>
            internal event MessageSubmitted OnMessageSubmitted;

            /// <summary>
            /// Static, so every instance uses the same title, both for the form caption and for
            /// every message box.
            /// </summary>
            private static string dlgTitle = "Send SMS - " + Global.AppName;
            private AuthProfile _authProfile = null;
            private SMSComposer _composer = null;
            private List<string> _sheetColumns = null;
            private SMSRequest _request = null;
            /// <summary>
            /// Written by submitAsync on the worker thread and read in btnSend_Click only after the
            /// progress dialog has closed, which orders the write before the read.
            /// </summary>
            private MessageResponse _response = null;

            public SendSMSDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal NetOffice.ExcelApi.Application ExcelApp { get; set; }

            /// <summary>
            /// Write-only, and it must be set before the form is shown, because the load handler
            /// passes it straight to the SMSRequest constructor.
            /// </summary>
            internal AuthProfile AuthProfile
            {
                  set { _authProfile = value; }
            }

            /// <summary>
            /// A message to start from (a forwarded session message); read when the dialog loads.
            /// </summary>
            internal SMSComposer Composer
            {
                  set { _composer = value; }
            }

            #endregion

            /// <summary>
            /// The sheet columns offered for the phone number and the variables of a personalised
            /// message.
            /// </summary>
            internal void setSheetColumns(List<string> columns)
            {
                  // The caller's list object itself is kept, not a copy; it is handed to the
                  // column dialog each time destinations are added.
                  _sheetColumns = columns;
            }

            #region GUI EVENT HANDLERS

            private void SendSMSDlg_Load(object sender, EventArgs e)
            {
                  // Senders, message types and routes come from the account the profile holds.
                  _request = new SMSRequest(_authProfile);

                  string[] senders = _request.getRegisteredSenderIds();
                  // A null result leaves the sender combo empty, and the user can still type a
                  // sender.
                  if (senders != null)
                        cboSender.Items.AddRange(senders);

                  foreach (TextMessageType type in SMSRequest.getMessageTypes())
                        cboMessageType.Items.Add(type);

                  if (_composer != null)
                  {
                        txtMessage.Text = _composer.getMessage();
                        // Set as text rather than as a selected item, so a sender that is not in
                        // the registered list is still kept.
                        cboSender.Text = _composer.getSender();
                        cboMessageType.SelectedItem = _composer.getMessageType();
                  }
                  else
                  {
                        // With no composer and no registered senders, the sender combo stays
                        // blank.
                        if (cboSender.Items.Count > 0)
                              cboSender.SelectedIndex = 0;

                        cboMessageType.SelectedItem = _request.getMessageType();
                  }
            }

            private void message_Changed(object sender, EventArgs e)
            {
                  // This guard also covers events fired before the load handler runs, when there
                  // is no request yet to count with.
                  if (_request == null || cboMessageType.SelectedItem == null)
                        return;

                  // The length is the raw character count, while the message count comes from the
                  // request for the selected type. The two differ once the text spans several
                  // parts.
                  lblCount.Text = string.Format("Characters: {0}, Messages: {1}", txtMessage.Text.Length,
                        _request.getMessageCountEx(txtMessage.Text, (TextMessageType)cboMessageType.SelectedItem));
            }

            private void btnAddDests_Click(object sender, EventArgs e)
            {
                  try
                  {
                        // The text decides whether destinations carry personalised values, so it is
                        // set before any is read.
                        setMessage();

                        MessageDestinationsReader reader = new MessageDestinationsReader();

                        // A plain message skips the column dialog, and the reader runs with its
                        // default settings.
                        if (_request.isPersonalised())
                        {
                              PersonalisedValuesColumnsDlg dlg = new PersonalisedValuesColumnsDlg();
                              dlg.setVariables(_request.getMessageVariables());
                              dlg.setSheetColumns(_sheetColumns);

                              // Cancelling here reads nothing, but setMessage has already run, so
                              // the list may already have been cleared.
                              if (dlg.ShowDialog() != DialogResult.OK)
                                    return;

                              reader.VariablesColumns = dlg.getVariablesColumns();
                              reader.ReadCustomColumns = true;
                              reader.IgnoreMissing = dlg.ignoreMissing();
                              reader.MissingValuesReplacements = dlg.getMissingReplacements();
                              reader.ExlusionRows = dlg.getExclusionRows();
                        }

                        // Fills both the request and the list view. Numbers it refuses are not
                        // added and are collected for showRejected.
                        reader.read(_request, lvDests);

                        showRejected(reader.getRejectedDestinations());
                  }
                  catch (Exception ex)
                  {
                        // This catches the refusal from setMessage as well as any reading error.
                        // The dialog stays open in both cases.
                        MessageBox.Show(ex.Message, dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                  }
            }

            private void btnSend_Click(object sender, EventArgs e)
            {
                  try
                  {
                        // All validation runs on the UI thread before the worker starts, so a bad
                        // text, sender or type stops the send without showing the progress dialog.
                        setMessage();
                        _request.setSender(cboSender.Text);
                        _request.setMessageType((TextMessageType)cboMessageType.SelectedItem);
                  }
                  catch (Exception ex)
                  {
                        MessageBox.Show(ex.Message, dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                  }

                  AsyncWorker worker = new AsyncWorker();
                  worker.DoWork += new DoWorkEventHandler(submitAsync);
                  worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(submitCompleted);
                  // No cancel button is offered because submitAsync never checks for cancellation.
                  worker.Progress.AllowCancel = false;
                  worker.Progress.Style = ProgressBarStyle.Marquee;
                  worker.Progress.Title = dlgTitle;
                  worker.Progress.ProgressText = "Submitting message...";

                  // The worker is passed as its own argument so submitAsync can record an error on
                  // it.
                  worker.RunWorkerAsync(worker);
                  // Blocks until submitCompleted closes the progress dialog.
                  worker.Progress.ShowDialog();

                  // The request's own checks (no destination, no sender) end up here too.
                  if (worker.Error)
                  {
                        MessageBox.Show(worker.ErrorMsg, dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                  }

                  // The reference the server gave the message is its template id.
                  string templateId = _response.getReports().getItem(0).getReference();

                  // The composer is cast to MessageComposer for the event arguments, together with
                  // the response and the reference.
                  if (OnMessageSubmitted != null)
                        OnMessageSubmitted(new MessageSubmittedEventArgs(_response, (MessageComposer)_request.getComposer(), templateId));

                  // Reached only on success; every error path above returns before this line and
                  // leaves the dialog open.
                  Close();
            }

            private void btnClose_Click(object sender, EventArgs e)
            {
                  Close();
            }

            #endregion

            /// <summary>
            /// Both Add and Send call this, so the request always holds the text currently in the
            /// box before it reads or submits destinations.
            /// </summary>
            private void setMessage()
            {
                  // An empty text is refused here by the request.
                  _request.setMessage(txtMessage.Text);

                  // A change between a plain and a personalised text clears the request's
                  // destinations, so the list is cleared with them.
                  if (_request.getDestinationsCount() == 0)
                        lvDests.Items.Clear();
            }

            private void showRejected(List<string[]> rejected)
            {
                  // An empty list shows no message box at all.
                  if (rejected.Count == 0)
                        return;

                  string text = "These numbers were not added:";
                  // Each entry shows its first two strings on one line. For example, the entries
                  // {"a","b"} and {"c","d"} give the heading, then "a: b" and "c: d" on separate
                  // lines.
                  foreach (string[] item in rejected)
                        text += string.Format("\n{0}: {1}", item[0], item[1]);

                  MessageBox.Show(text, dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            /// <summary>
            /// Runs on the worker thread and touches no controls; it only reads _request and writes
            /// _response.
            /// </summary>
            private void submitAsync(object sender, DoWorkEventArgs e)
            {
                  AsyncWorker worker = e.Argument as AsyncWorker;

                  try
                  {
                        // If submit returns another response type, the as cast leaves _response
                        // null.
                        _response = _request.submit() as MessageResponse;
                  }
                  catch (Exception ex)
                  {
                        // Kept on the worker and shown once the progress dialog has closed.
                        worker.setError(ex.Message);
                  }
            }

            private void submitCompleted(object sender, RunWorkerCompletedEventArgs e)
            {
                  ((AsyncWorker)sender).Progress.Close();
            }
      }
}

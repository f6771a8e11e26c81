/*
 * Writes the per-destination results of a message response into a new Excel worksheet on a
 * background worker while a modal progress dialog is shown. writeMessageResponse starts an
 * AsyncWorker whose DoWork handler builds an object grid from the first report, header row first.
 * The handler then adds a sheet, formats its columns and assigns the whole grid in one range
 * write. The completion handler closes the dialog, which ends the blocking ShowDialog call, and
 * any error caught on the worker is rethrown there. The static helpers turn enum values into the
 * labels shown in the cells.
 */
namespace Fenvirel.xlMessenger.UI
{
    using NetOffice.ExcelApi;
    using System;
    using System.ComponentModel;
    using System.Text.RegularExpressions;
    using System.Windows.Forms;
    using Fenvirel.Notify.Enums;
    using Fenvirel.Notify.Response;
    using Fenvirel.Notify.Store;

    internal class SheetDataWriter
    {
        /// <summary>
        /// Null until setExcelApp is called; writeMessageResponse hands whatever is held here to
        /// the worker, so a missing application makes the worksheet step fail and come back as an
        /// exception.
        /// </summary>
        private NetOffice.ExcelApi.Application _excelApp;

        public SheetDataWriter()
        {
            _excelApp = null;
        }

        internal void setExcelApp(NetOffice.ExcelApi.Application excelApp)
        {
            _excelApp = excelApp;
        }

        /// <summary>
        /// Builds a zero-based grid whose row 0 holds headers and each later row one destination,
        /// in getItem order. The column count depends on the report: 4 for a plain report (Id,
        /// Phone, Status, Description), 9 for a delivery report, and 12 for an SMS delivery report,
        /// which adds Message, From and Length. The header and row code must push columns in the
        /// same order and under the same conditions, since colId is only advanced, never looked up
        /// by name.
        /// </summary>
        private object[,] initResponseDataArray(MessageReport msgRept,
                            ProgressDlg progress)
        {
            object[,] data = null;

            // One extra row for the header, so 3 destinations give a 4-row grid.
            int rows = msgRept.getDestinationsCount() + 1;
            int cols = 4;

            if (msgRept.isDeliveryReport())
            {
                cols += 5;

                if (msgRept.getMessageCategory() == MessageCategory.MC_SMS)
                    cols += 3;
           }

            data = new object[rows, cols];

            int colId = 0, rowId = 0;

            data[rowId, colId++] = "Message Id";
            data[rowId, colId++] = "Phone Number";

            if (msgRept.isDeliveryReport())
            {
                data[rowId, colId++] = "Country";
                data[rowId, colId++] = "Message Type";

                if (msgRept.getMessageCategory() == MessageCategory.MC_SMS)
                {
                    data[rowId, colId++] = "Message";
                    data[rowId, colId++] = "From";
                    data[rowId, colId++] = "Length";
                }

                data[rowId, colId++] = "Count";
            }

            data[rowId, colId++] = "Status";
            data[rowId, colId++] = "Status Description";

            if (msgRept.isDeliveryReport())
            {
                data[rowId, colId++] = "Submit Date";
                data[rowId, colId++] = "Report Date";
            }

            // Row ids start at 1 because row 0 is the header, so destination rowId - 1 fills grid
            // row rowId; with no destinations the loop does not run and the progress division
            // below is never reached.
            for (rowId = 1; rowId <= msgRept.getDestinationsCount(); rowId++)
            {
                colId = 0;
                MessageDestination dest = msgRept.getDestinations().getItem(rowId - 1);

                data[rowId, colId++] = dest.getMessageId();
                data[rowId, colId++] = dest.getPhoneNumber();

                if (msgRept.isDeliveryReport())
                {
                    data[rowId, colId++] = dest.getCountry();
                    data[rowId, colId++] = getMessageTypeLabel(msgRept);

                    if (msgRept.getMessageCategory() == MessageCategory.MC_SMS)
                    {
                        // A personalised report carries its own text per destination; otherwise
                        // every row repeats the report's shared message.
                        data[rowId, colId++] = msgRept.isPersonalised() ?
                                    dest.getMessage() : msgRept.getMessage();
                        data[rowId, colId++] = msgRept.getSender();
                        // Length is the character count of the same text placed in the Message
                        // column.
                        data[rowId, colId++] = msgRept.isPersonalised() ?
                                    dest.getMessage().Length : msgRept.getMessage().Length;
                    }

                    data[rowId, colId++] = dest.getMessageCount();
                }

                // Message status and status description.
                DestinationStatus destStatus = dest.getStatus();
                // For DS_UNKNOWN the raw status id is shown instead, so an id of 57 appears as 57,
                // which has no prefix for the next step to strip.
                string statusStr = destStatus == DestinationStatus.DS_UNKNOWN ?
                        dest.getStatusId().ToString() : destStatus.ToString();
                // The "DS_" prefix of the enum name is removed, so DS_SUBMIT_QUEUED shows as SUBMIT_QUEUED.
                data[rowId, colId++] = Regex.Replace(statusStr, @"^DS_", "");
                // The description follows the enum value, so an unknown status still reads Unknown
                // destination status while its Status cell shows the number.
                data[rowId, colId++] = getStatusDescription(destStatus);

                if (msgRept.isDeliveryReport())
                {
                    // A missing date leaves its cell empty and the column still advances, so a
                    // report date with no submit date stays under Report Date.
                    if (dest.getSubmitDateTime() != null)
                        data[rowId, colId] = dest.getSubmitDateTime().Value.ToString();
                    colId++;

                    if (dest.getDeliveryReportDateTime() != null)
                        data[rowId, colId++] = dest.getDeliveryReportDateTime().Value.ToString();
                }

                // Progress is the percentage of destinations processed, rounded down by integer
                // division: row 3 of 4 gives 3 * 100 / 4 = 75.
                xMobileUI.updateProgressStep(progress,
                        rowId * 100 / msgRept.getDestinationsCount());
            }

            return data;
        }

        /// <summary>
        /// Writes header labels and widths straight into worksheet cells from the given row and
        /// column, which are 1-based Excel indexes, following the same column order and conditions
        /// as the grid headers.
        /// </summary>
        private void writeMessageResponseColumns(MessageReport msgRept, Range cells,
                                                    int rowId, int colId)
        {
            int visRowId = rowId;
            int visColId = colId;

            cells[visRowId, visColId].Value2 = "Message Id";
            cells[visRowId, visColId++].ColumnWidth = 15;

            cells[visRowId, visColId].Value2 = "Phone Number";
            cells[visRowId, visColId++].ColumnWidth = 15;

            if (msgRept.isDeliveryReport())
            {
                cells[visRowId, visColId].Value2 = "Country";
                cells[visRowId, visColId++].ColumnWidth = 15;

                cells[visRowId, visColId].Value2 = "Message Type";
                cells[visRowId, visColId++].ColumnWidth = 18;

                if (msgRept.getMessageCategory() == MessageCategory.MC_SMS)
                {
                    cells[visRowId, visColId].Value2 = "Message";
                    cells[visRowId, visColId++].ColumnWidth = 30;

                    cells[visRowId, visColId].Value2 = "Sender";
                    cells[visRowId, visColId++].ColumnWidth = 13;

                    cells[visRowId, visColId].Value2 = "Length";
                    cells[visRowId, visColId++].ColumnWidth = 8;
                }

                cells[visRowId, visColId].Value2 = "Count";
                cells[visRowId, visColId++].ColumnWidth = 8;
            }

            cells[visRowId, visColId].Value2 = "Status";
            cells[visRowId, visColId ++].ColumnWidth = 17;

            cells[visRowId, visColId].Value2 = "Status Description";
            cells[visRowId, visColId++].ColumnWidth = 25;

            if (msgRept.isDeliveryReport())
            {
                cells[visRowId, visColId].Value2 = "Submit Date";
                cells[visRowId, visColId++].ColumnWidth = 15;

                cells[visRowId, visColId].Value2 = "Report Date";
                // The last width is set without advancing the column, since nothing follows it.
                cells[visRowId, visColId].ColumnWidth = 15;
            }
        }

        /// <summary>
        /// Widths are set by column position rather than by header: columns 3 and 4 for a plain
        /// report, and columns 3 to 12 for any delivery report.
        /// </summary>
        private void setColumnProperties(Worksheet sheet, MessageReport msgReport)
        {
            sheet.Columns[1].ColumnWidth = 15;

            // Text format on the phone number column keeps Excel from turning numbers into
            // numerics, which would drop leading zeros or a plus sign.
            sheet.Columns[2].NumberFormat = "@";
            sheet.Columns[2].ColumnWidth = 15;
            sheet.Columns[2].HorizontalAlignment = NetOffice.ExcelApi.Enums.
                                                                        XlHAlign.xlHAlignRight;

            if (!msgReport.isDeliveryReport())
            {
                sheet.Columns[3].ColumnWidth = 17;

                sheet.Columns[4].ColumnWidth = 25;
            }
            else
            {
                sheet.Columns[3].ColumnWidth = 14;

                sheet.Columns[4].ColumnWidth = 18;

                sheet.Columns[5].ColumnWidth = 30;

                sheet.Columns[6].ColumnWidth = 13;

                sheet.Columns[7].ColumnWidth = 8;

                sheet.Columns[8].ColumnWidth = 8;

                sheet.Columns[9].ColumnWidth = 17;

                sheet.Columns[10].ColumnWidth = 25;

                sheet.Columns[11].ColumnWidth = 15;

                sheet.Columns[12].ColumnWidth = 15;
            }
        }

        /// <summary>
        /// Runs on the worker thread, and the argument array must hold the worker, the Excel
        /// application and the response in that order, as packed by writeMessageResponse.
        /// </summary>
        private void writeResponsesAsync(object sender, DoWorkEventArgs e)
        {
            object[] args = e.Argument as object[];

            AsyncWorker worker = args[0] as AsyncWorker;
            NetOffice.ExcelApi.Application excelApp = args[1] as NetOffice.ExcelApi.Application;
            MessageResponse response = args[2] as MessageResponse;

            try
            {
                // Only the first report of the response is written.
                MessageReport report = response.getReports().getItem(0);
                // The grid is built completely before a sheet is added, so the progress bar covers
                // the row building and the sheet receives a single write.
                object[,] data = initResponseDataArray(report, worker.Progress);
                int rows = data.GetLength(0);
                int cols = data.GetLength(1);

                // Adds one new worksheet; with Before and After missing, Excel places it before
                // the active sheet.
                NetOffice.ExcelApi.Worksheet sheet = (NetOffice.ExcelApi.Worksheet)excelApp.
                                                    Worksheets.Add(Type.Missing,
                                                            Type.Missing, 1, Type.Missing);

                // Formatting comes first so the text format of column 2 is in force when the
                // values are assigned.
                setColumnProperties(sheet, report);

                // The grid is written in one assignment to the range from A1 to its bottom-right
                // corner, sized to the grid's rows and columns, and the 0-based array lands on
                // Excel's 1-based cells.
                Range rgM = sheet.Cells[1, 1];
                Range rgR = sheet.Cells[rows, cols];
                sheet.Range(rgM, rgR).Value2 = data;

                return;
            }
            catch (Exception err)
            {
                // The exception is not rethrown on the worker: its message is stored and the
                // handler returns normally, so the completion handler still closes the dialog and
                // writeMessageResponse raises the error on the calling thread.
                worker.setError(err.Message);
            }
        }

        private void writeResponsesAsyncCompleted(object sender,
                            RunWorkerCompletedEventArgs e)
        {
            // Closing the dialog ends the modal ShowDialog call in writeMessageResponse, letting
            // it go on to check the worker's error.
            AsyncWorker worker = (AsyncWorker)sender;
            worker.Progress.Close();
        }

        /// <summary>
        /// Blocks the caller until the sheet is written or the work fails, then throws with the
        /// stored message if the worker reported an error.
        /// </summary>
        internal void writeMessageResponse(MessageResponse response)
        {
            AsyncWorker aWorker = new AsyncWorker();
            aWorker.DoWork += new DoWorkEventHandler(writeResponsesAsync);
            aWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler
                                            (writeResponsesAsyncCompleted);
            aWorker.WorkerSupportsCancellation = true;

            aWorker.Progress.Style = ProgressBarStyle.Blocks;
            aWorker.Progress.AllowCancel = true;
            aWorker.Progress.Title = "Message Response";
            aWorker.Progress.ProgressText = "Writing message destination responses...";

            object[] args = { aWorker, _excelApp, response };
            // The worker must start before ShowDialog, because ShowDialog does not return until
            // the completion handler closes the dialog.
            aWorker.RunWorkerAsync(args);

            aWorker.Progress.ShowDialog();

            if (aWorker.Error)
                throw new System.Exception(aWorker.ErrorMsg);

            return;
        }

        /// <summary>
        /// SMS reports map their message type through getSMSTypeLabel, voice gives Voice, and any
        /// other category gives an empty string.
        /// </summary>
        private static string getMessageTypeLabel(MessageReport report)
        {
            switch (report.getMessageCategory())
            {
                case MessageCategory.MC_SMS:
                    // The message type is cast to TextMessageType, so an SMS report's type is read
                    // as one of that enum's values.
                    return getSMSTypeLabel((TextMessageType)report.getMessageType());

                case MessageCategory.MC_VOICE:
                    return "Voice";
            }

            return string.Empty;
        }

        /// <summary>
        /// A type outside the five listed cases gives an empty string, leaving the Message Type
        /// cell blank.
        /// </summary>
        private static string getSMSTypeLabel(TextMessageType type)
        {
            switch (type)
            {
                case TextMessageType.TEXT:
                    return "Text (GSM Default)";

                case TextMessageType.UNICODE:
                    return "Unicode";

                case TextMessageType.FLASH_TEXT:
                    return "Flash (GSM Default)";

                case TextMessageType.FLASH_UNICODE:
                    return "Flash (Unicode)";

                case TextMessageType.WAP_PUSH:
                    return "WAP Push";
            }

            return string.Empty;
        }

        /// <summary>
        /// Maps each status to the text of the Status Description column; a value not in the list
        /// gives Unknown status, which differs from the DS_UNKNOWN text.
        /// </summary>
        private static string getStatusDescription(DestinationStatus status)
        {
            switch (status)
            {
                case DestinationStatus.DS_UNKNOWN:
                    return "Unknown destination status";

                case DestinationStatus.DS_SCHEDULE_CANCELLED:
                    return "Message scheduling cancelled";

                case DestinationStatus.DS_SCHEDULE_DELETED:
                    return "Scheduled message deleted";

                case DestinationStatus.DS_SUBMIT_SCHEDULED:
                    return "Message submission scheduled";

                case DestinationStatus.DS_SUBMIT_ENROUTE:
                    return "Message is dispatched";

                case DestinationStatus.DS_SUBMIT_PENDING_ACK:
                    return "Submitted; pending acknowledgement";
                  
                case DestinationStatus.DS_SUBMIT_PROCESSING:
                    return "Processing message for submission";

                case DestinationStatus.DS_SUBMIT_QUEUED:
                    return "Message has been queued";

                case DestinationStatus.DS_PENDING_DELIV_REPT:
                    return "Submitted; pending delivery report";

                case DestinationStatus.DS_SUBMITTED:
                    return "Message has been submitted";

                case DestinationStatus.DS_DELIVERED:
                    return "Message has been delivered";

                case DestinationStatus.DS_EXPIRED:
                    return "Message delivery expired";

                case DestinationStatus.DS_UNDELIVERED:
                    return "Message not delivered";
              
                // These two rejection statuses share one description, so only the Status column
                // tells them apart.
                case DestinationStatus.DS_REJECTED:
                case DestinationStatus.DS_REJECTED_CREDIT_HOLD:
                    return "Message is rejected";

                case DestinationStatus.DS_REJECTED_VALUES_EMPTY:
                    return "Rejected; personalised values empty";

                case DestinationStatus.DS_REJECTED_VALUES_MISVAL:
                    return "Rejected; missing personalised value";

                case DestinationStatus.DS_REJECTED_VALUES_EXISTS:
                    return "Rejected; personalised value exists";

                case DestinationStatus.DS_REJECTED_VALUES_COUNT:
                    return "Rejected; personalised values count";

                case DestinationStatus.DS_REJECTED_DESTINATION:
                    return "Rejected; destination";

                case DestinationStatus.DS_REJECTED_DESTINATION_DUPLICATE:
                    return "Rejected; destination exists";

                case DestinationStatus.DS_REJECTED_INSUFF_CREDIT:
                    return "Rejected; insufficient credit";

                case DestinationStatus.DS_REJECTED_NETWORK:
                    return "Rejected; network not permitted";

                case DestinationStatus.DS_REJECTED_NETWORK_IGNORED:
                    return "Rejected; network ignored";

                case DestinationStatus.DS_REJECTED_MESSAGE:
                    return "Rejected; invalid message";

                case DestinationStatus.DS_REJECTED_MESSAGE_TYPE:
                    return "Rejected; message type";

                case DestinationStatus.DS_REJECTED_SENDER:
                    return "Rejected; invalid sender";

                case DestinationStatus.DS_REJECTED_SENDER_NUMERIC:
                    return "Rejected; numeric sender";

                case DestinationStatus.DS_REJECTED_SENDER_UNREGISTERED:
                    return "Rejected; unregistered sender";

                case DestinationStatus.DS_REJECTED_OPERATOR:
                    return "Rejected; operator or route not permitted";

                case DestinationStatus.DS_REJECTED_OPERATOR_SPAM:
                    return "Rejected; spam flagged";

                case DestinationStatus.DS_REJECTED_MSGID_DUPLICATE:
                    return "Rejected; message identifier exists";

                case DestinationStatus.DS_REJECTED_MSGID_LENGTH:
                    return "Rejected; message identifier length";

                case DestinationStatus.DS_REJECTED_MSGID_INVALID:
                    return "Rejected; invalid message identifier";

                case DestinationStatus.DS_REJECTED_UNAV_CONN:
                    return "Rejected: connection unavailable";

                case DestinationStatus.DS_REJECTED_SCHEDULE:
                    return "Rejected; invalid scheduling date";

                case DestinationStatus.DS_REJECTED_WAP_TITLE:
                    return "Rejected; wap push title";

                case DestinationStatus.DS_REJECTED_WAP_URL:
                    return "Rejected; wap push URL";

                case DestinationStatus.DS_IGNORED_LOAD_MAX:
                    return "Maximum load exceeded";
            }

            return "Unknown status";
        }
    }
}

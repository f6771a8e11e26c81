/*
 * Collects phone-number destinations for a message request from one of three sources: an Excel
 * range the user picks in an InputBox, per-row personalised columns on the active sheet, or a list
 * of strings from the caller. read picks the source from flags set through the properties. It then
 * runs the reading on an AsyncWorker while a modal progress dialog blocks the calling thread, and
 * the DoWork handler sends the work to the matching reader. Every reader passes strings to
 * addDestination, which extracts and validates numbers and adds them to the request. Accepted
 * numbers go to the ListView through Invoke, and refused ones are recorded with a reason. The
 * added count and the rejection list are reset only by the constructor, so they build up over
 * repeated reads on one instance.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Fenvirel.Notify.Request;
using Fenvirel.Notify.Enums;
using Fenvirel.Notify.Utils;
using ExcelApi = NetOffice.ExcelApi;
using Request = Fenvirel.Notify.Request;

namespace Fenvirel.xlMessenger.UI.Messaging
{
    /// <summary>
    /// Handles reading the destinations nnumbers from the worksheet and adding them
    /// to the message request object. Also keeps the list of rejected phone
    /// numbers and their reasons of rejection.
    /// </summary>
    public class MessageDestinationsReader
    {
        /// <summary>
        /// _readFromSheet is set to false only by read when a non-empty list is passed, and stays
        /// false until the ReadFromSheet setter or the two-argument read sets it back.
        /// _readCustomColumns chooses the personalised-columns reader over the InputBox selection.
        /// </summary>
        private bool _readFromSheet = true,
                     _ignoreMissing = true,
                     _readCustomColumns;

        /// <summary>
        /// Each entry is either one row number, which excludes that row, or a start row plus a
        /// marker, which excludes that row and every later one. The row texts are parsed with
        /// Convert.ToInt32, so a non-numeric entry throws FormatException during reading.
        /// </summary>
        private List<string[]> _exlusionRows;
        /// <summary>
        /// Keyed by variable name. Element [0] is a column name converted by
        /// ExcelApplication.columnNameToNumber, and element [1] is a flag where 0 means Value2 and
        /// anything else means the displayed Text. A "Phone Number" key is required, or the
        /// dictionary indexer throws KeyNotFoundException.
        /// </summary>
        private Dictionary<string, object[]> _variablesColumns;
        /// <summary>
        /// Text substituted for an empty cell, looked up by the same variable name used as the key
        /// in _variablesColumns.
        /// </summary>
        private Dictionary<string, string> _missingReplacements;
        private List<string> _customDestsList;
        /// <summary>
        /// Each entry is { number, remark }, appended by addRejected.
        /// </summary>
        private List<string[]> _rejected;
        private int _addedCount;
        /// <summary>
        /// Set only from the InputBox result and read by readSelection. It keeps its value across
        /// later calls on the same instance.
        /// </summary>
        private ExcelApi.Range _selectionRange;
        private AsyncWorker _asyncWorker;

        public MessageDestinationsReader()
        {
            _rejected = new List<string[]>();
            _addedCount = 0;
            _selectionRange = null;
        }

        public bool ReadFromSheet
        {
            set { _readFromSheet = value; }
        }

        public bool ReadCustomColumns
        {
            get { return _readCustomColumns; }
            set { _readCustomColumns = value; }
        }

        /// <summary>
        /// No getter: the columns can only be supplied, and a null assignment throws at once,
        /// before any reading starts.
        /// </summary>
        public Dictionary<string, object[]> VariablesColumns
        {
            set
            {
                if (value == null)
                {
                    throw new Exception("Invalid reference to variables columns data.");
                }

                _variablesColumns = value;
            }
        }

        public bool IgnoreMissing
        {
            set { _ignoreMissing = value; }
        }

        public Dictionary<string, string> MissingValuesReplacements
        {
            set { _missingReplacements = value; }
        }

        public List<string[]> ExlusionRows
        {
            set { _exlusionRows = value; }
        }

        /// <summary>
        /// Gets the number of destinations added.
        /// </summary>
        public int getAddedDestinationsCount()
        {
            return _addedCount;
        }

        /// <summary>
        /// Gets the numbers not added, each as { number, reason }.
        /// </summary>
        public List<string[]> getRejectedDestinations()
        {
            return _rejected;
        }

        public int addFromCustomList( List<string> list )
        {
            return 0;
        }

        /// <summary>
        /// Reads the message destinations from the worksheet selection.
        /// </summary>
        /// <param name="request">The message request object</param>
        public bool read( Request.MessageRequest request, ListView lvDests )
        {
            // Resetting the flag here keeps an earlier list-based call from sending this one down
            // the list path. The source is then the InputBox selection, or the personalised
            // columns if ReadCustomColumns is set.
            _readFromSheet = true;
            return read(request, lvDests, null);
        }

        public bool read(Request.MessageRequest request, ListView lvDests, List<string> destsList)
        {
            // A null or empty list leaves the current source unchanged. In that case the reading
            // follows whatever _readFromSheet already holds.
            if (destsList != null && destsList.Count > 0)
            {
                _customDestsList = destsList;
                _readFromSheet = false;
            }

            // A new worker is created on each call, so handlers are never attached twice to the
            // same worker.
            _asyncWorker = new AsyncWorker();
            _asyncWorker.WorkerSupportsCancellation = true;

            _asyncWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(asyncWorker_DoWork);
            _asyncWorker.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(asyncWorker_RunCompleted);

            _asyncWorker.Progress.Style = ProgressBarStyle.Blocks;
            // Cancel is turned off, so the dialog stays open until the worker completes.
            _asyncWorker.Progress.AllowCancel = false;
            _asyncWorker.Progress.Title = String.Format("Message Destinations -{0}", xMobileUI.getAppName());
            _asyncWorker.Progress.ProgressText = "Reading message destinations...";

            ExcelApi.Application excelApp = xMobileUI.getExcelApplication();

            if (_readFromSheet && !_readCustomColumns)
            {
                // Type 8 makes Excel's InputBox return a Range reference. If the user cancels,
                // Excel returns False instead, which fails the type check below, and read returns
                // false without starting the worker.
                object rngObject = excelApp.InputBox(
                       "Select phone numbers to add to message destinations list.",
                       Global.AppName,
                       Type.Missing,
                       Type.Missing,
                       Type.Missing,
                       Type.Missing,
                       Type.Missing,
                       8);

                if (!(rngObject is ExcelApi.Range))
                {
                    return false;
                }
                
                _selectionRange = (ExcelApi.Range)rngObject;
            }
            
            // asyncWorker_DoWork unpacks these by index, so this order must stay in step with it.
            object[] args = { _asyncWorker, excelApp, request, lvDests };

            // The work starts before ShowDialog, which blocks this thread until
            // asyncWorker_RunCompleted closes the dialog. That is why ListView updates from the
            // worker go through Invoke.
            _asyncWorker.RunWorkerAsync(args);
            _asyncWorker.Progress.ShowDialog();

            // Any exception from the readers is caught in DoWork and stored. It resurfaces here on
            // the calling thread as a plain Exception that carries only the message.
            if (_asyncWorker.Error)
            {
                throw new Exception(_asyncWorker.ErrorMsg);
            }

            // Cancelled holds the reader's return value. Both custom readers always return true,
            // and readSelection returns true whenever a range was chosen, so true here means
            // reading ran to the end.
            return _asyncWorker.Cancelled;
        }

        private void asyncWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            object[] args = e.Argument as object[];
            AsyncWorker worker = args[0] as AsyncWorker;

            try
            {
                Request.MessageRequest request = args[2] as Request.MessageRequest;
                ListView lvDests = args[3] as ListView;

                // The personalised-columns and selection readers need the Excel application from
                // the arguments, while the list reader works only from _customDestsList.
                if (_readFromSheet)
                {
                    ExcelApi.Application excelApp = args[1] as ExcelApi.Application;

                    if (!_readCustomColumns)
                    {
                        worker.Cancelled = readSelection(excelApp, request, lvDests, worker.Progress);
                    }
                    else
                    {
                        worker.Cancelled = readCustomRowsAndColumns(excelApp, request, lvDests, worker.Progress);
                    }
                }
                else
                {
                    worker.Cancelled = readCustomDestinationsList(request, lvDests, worker.Progress);
                }

                // Reading finishes, then the worker waits one second before completion closes the
                // progress dialog.
                System.Threading.Thread.Sleep(1000);
            }
            catch (Exception ex)
            {
                // Exceptions are caught here and stored on the worker, so read can rethrow them
                // once ShowDialog returns.
                worker.setError(ex.Message);
            }
        }

        private void asyncWorker_RunCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            AsyncWorker worker = sender as AsyncWorker;
            // Closing the progress dialog releases the ShowDialog call that read is blocked on.
            worker.Progress.Close();
        }

        // User list of destinations...
        private bool readCustomDestinationsList(Request.MessageRequest request, ListView lvDests, ProgressDlg progress)
        {
            // This holds only when no non-empty list was ever passed to read.
            if (_customDestsList == null)
            {
                throw new Exception("Invalid object reference for adding to message destinations list.");
            }

            // Counting from 1 makes the last item report exactly 100. For example, four items
            // report 25, 50, 75 and 100, and the item used is at index i - 1.
            for (int i = 1; i <= _customDestsList.Count; i++)
            {
                int progressVal = (i * 100) / _customDestsList.Count;
                
                xMobileUI.updateProgressStep(progress, progressVal);
                addDestination(lvDests, request, _customDestsList[i - 1]);
            }

            return true;
        }
        
        // ======================================================
        // Reads personalised list of data...
        // ======================================================
        private bool readCustomRowsAndColumns(ExcelApi.Application xlApp, Request.MessageRequest request, ListView lvDests, ProgressDlg progress)
        {
            // Takes the active sheet through ExcelApplication, not through the xlApp parameter,
            // and starts at row 1. Header rows are read like data unless they are excluded or have
            // an empty phone cell.
            ExcelApi.Worksheet sheet = ExcelApplication.getActiveSheet();
            int lastRow = getLastSheetRow(sheet);

            for (int row = 1; row <= lastRow; row++)
            {
                xMobileUI.updateProgressStep(progress, (row * 100) / lastRow);

                bool isLast = false;

                // An excluded row is skipped. If its exclusion ends with _ROWS_LIMIT_CHAR, every
                // later row is dropped, so the loop stops instead of continuing.
                if (rowExluded(row, out isLast))
                {
                    if (isLast)
                    {
                        break;
                    }

                    continue;
                }

                // Returns null when the phone cell is empty, or when a variable is empty, has no
                // replacement, and IgnoreMissing is set.
                List<string> rowValues = getRowColumnVariables(sheet, row);

                // Rows with an empty phone cell, or an ignored missing value, produce no destination
                // and no rejection entry.
                if (rowValues == null)
                {
                    continue;
                }

                // The phone is always first in the list. The rest are the variable values in the
                // enumeration order of _variablesColumns and become the personalised data for this
                // number.
                string phone = rowValues[0];
                rowValues.RemoveAt(0);

                addDestination(lvDests, request, phone, rowValues.ToArray());
            }

            return true;
        }

        private List<string> getRowColumnVariables(ExcelApi.Worksheet sheet, int rowNumber)
        {
            // Looked up separately so the phone value lands at index 0, whatever its place in the
            // dictionary.
            object[] phoneInfo = _variablesColumns["Phone Number"];
            int phoneColumn = ExcelApplication.columnNameToNumber(phoneInfo[0].ToString());
            // A flag of 0 selects the raw Value2. Any other value ("Use Displayed Text" ticked)
            // selects the cell's displayed Text.
            bool phoneUseValue = Convert.ToInt32(phoneInfo[1]) == 0;

            ExcelApi.Range cell = sheet.Cells[rowNumber, phoneColumn] as ExcelApi.Range;

            object value = (phoneUseValue) ? cell.Value2 : cell.Text;

            // An empty phone cell drops the row at once, before any variable column is read.
            if (value == null || string.IsNullOrEmpty(value.ToString()))
            {
                return null;
            }

            List<string> values = new List<string>();
            values.Add(value.ToString());

            foreach (KeyValuePair<string, object[]> columnData in _variablesColumns)
            {
                if (columnData.Key == "Phone Number")
                {
                    continue;
                }

                // The phoneColumn variable is reused here to hold each variable's column number.
                phoneColumn = ExcelApplication.columnNameToNumber(columnData.Value[0].ToString());
                cell = sheet.Cells[rowNumber, phoneColumn] as ExcelApi.Range;

                value = (Convert.ToInt32(columnData.Value[1]) == 0) ? cell.Value2 : cell.Text;
                // Convert.ToString turns a null cell into an empty string, so empty cells always
                // reach the missing-value check below.
                string str = Convert.ToString(value);

                // An empty value takes its replacement; without one the row is skipped when
                // missing values are ignored.
                if (string.IsNullOrEmpty(str) && _missingReplacements != null && _missingReplacements.ContainsKey(columnData.Key))
                    str = _missingReplacements[columnData.Key];
                // When IgnoreMissing is false, the empty string is kept as the value and the
                // request receives it with the other data.
                if (string.IsNullOrEmpty(str) && _ignoreMissing)
                    return null;

                values.Add(str);
            }

            return values;
        }

        /// <summary>
        /// Entries are checked in list order and the first match wins. For example, {"5"} excludes
        /// row 5 only. {"10","$"} excludes row 10 and stops the read, while {"10","x"} excludes row
        /// 10 and every row after it but lets the loop run on to the last row. Entries of any other
        /// length are ignored.
        /// </summary>
        private bool rowExluded(int rowNumber, out bool isLast)
        {
            isLast = false;

            if (_exlusionRows != null)
            {
                for (int i = 0; i < _exlusionRows.Count; i++)
                {
                    string[] exlusion = _exlusionRows[i];

                    if (exlusion.Length == 1)
                    {
                        if (Convert.ToInt32(exlusion[0]) == rowNumber)
                        {
                            return true;
                        }
                    }
                    else if (exlusion.Length == 2)
                    {
                        if (rowNumber >= Convert.ToInt32(exlusion[0]))
                        {
                            // The second element only decides whether reading stops after this
                            // point. It is compared against _ROWS_LIMIT_CHAR.
                            isLast = exlusion[1] == _ROWS_LIMIT_CHAR;
                            return true;
                        }
                    }
                }
            }

            return false;
        }

        // ======================================================
        // This is the 'old' reader - Single row had single column
        // Reads the destinations from the selection
        // ======================================================
        private bool readSelection(ExcelApi.Application xlApp, Request.MessageRequest request, ListView lvDests, ProgressDlg progress)
        {
            // _selectionRange is null when the InputBox path was not taken, and the method then
            // returns false with nothing added.
            if (_selectionRange != null)
            {
                ExcelApi.Worksheet sheet = (ExcelApi.Worksheet)xlApp.ActiveSheet;

                ExcelApi.Range usedRange = sheet.UsedRange;
                string usedAddress = usedRange.Address;
                Int32 usedAreasCount = usedRange.Areas.Count;

                try
                {
                    // A multi-area selection has an address such as "$A$1:$A$3,$C$5". Splitting on
                    // commas reads each area separately through get_Range on the active sheet.
                    string[] selectionAreas = _selectionRange.Address.Split(new char[] { ',' });

                    for (int i = 0; i < selectionAreas.Length; i++)
                    {
                        object valuesObj = sheet.get_Range(selectionAreas[i]).Value2;

                        // A single-cell area gives a scalar Value2, or null when the cell is
                        // empty. A larger area gives a two-dimensional array with 1-based bounds.
                        if (!(valuesObj is Array) && valuesObj != null)
                        {
                            readSingleColumnSelection(valuesObj, request, lvDests);
                            // A single cell has no rows to step through, so the progress jumps
                            // straight to 100.
                            xMobileUI.updateProgressStep(progress, 100);
                        }
                        else if (valuesObj != null)
                        {
                            // Progress restarts for each area, because readMultiColumnSelection
                            // counts only its own rows.
                            readMultiColumnSelection(valuesObj as Array, request, lvDests, progress);
                        }
                    }

                    return true;
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }

            return false;
        }

        // Reads destinations from a single column selection type range...
        private void readSingleColumnSelection(object value, Request.MessageRequest request, ListView lvDests)
        {
            // Numeric cells come from Value2 as doubles, so they are converted with ToString
            // before number extraction.
            string str = value.ToString();

            if (!string.IsNullOrEmpty(str))
            {
                addDestination(lvDests, request, str);
            }
        }

        // Reads destinations from a multi column selection type range...
        private void readMultiColumnSelection(Array valuesArr, Request.MessageRequest request, ListView lvDests, ProgressDlg progress)
        {
            // The Value2 array has lower bounds of 1, so looping from 1 to GetLength reaches every
            // cell. For example, A1:B3 gives rows = 3 and cols = 2.
            Int32 rows = valuesArr.GetLength(0),
                  cols = valuesArr.GetLength(1);

            for (Int32 i = 1; i <= rows; i++)
            {
                for (Int32 j = 1; j <= cols; j++)
                {
                    if (valuesArr.GetValue(i, j) != null && valuesArr.GetValue(i, j).ToString() != String.Empty)
                    {
                        string str = valuesArr.GetValue(i, j).ToString();

                        if (!string.IsNullOrEmpty(str))
                        {
                            addDestination(lvDests, request, str);
                        }
                    }
                }

                // Progress is reported once per row, after all of that row's columns have been
                // read.
                int percent = (i * 100) / rows;
                xMobileUI.updateProgressStep(progress, percent);
            }
        }
        // ======================================================
        // END: 'Old' reader
        // ======================================================

        // Add destination 

        private void addDestination(ListView lvDests, Request.MessageRequest request, string phone)
        {
            // Non-personalised callers pass null data. It is used only if the request turns out to
            // be a personalised SMS request.
            addDestination(lvDests, request, phone, null);
        }

        private void addDestination(ListView lvDests, Request.MessageRequest request, string str, string[] data)
        {
            // One cell or list entry can yield several numbers, and each is validated and added on
            // its own. If no number comes out, nothing is added and nothing is recorded as
            // rejected.
            List<string> numbers = PhoneUtil.extractPhoneNumbers(str);

            if (numbers != null && numbers.Count > 0)
            {
                for (int i = 0; i < numbers.Count; i++)
                {
                    // Numbers that fail validation are recorded as rejected, as invalid phone
                    // numbers.
                    if (PhoneUtil.isValidPhoneNumber(numbers[i]))
                    {
                        string phone = numbers[i];

                        // The request itself can refuse a valid number, for example as a
                        // duplicate. It reports this through the returned code instead of an
                        // exception.
                        NumberAddInfo addInfo = addRequestDestination(request, phone, data);

                        if (addInfo == NumberAddInfo.NAI_OK)
                        {
                            // Only numbers the request accepted are counted, so _addedCount
                            // matches the ListView rows added by this instance.
                            _addedCount++;

                            // An empty country lookup is shown as "N/A" in the second column.
                            string country = request.getDestinationCountry(phone);

                            ListViewItem lvi = new ListViewItem(phone);
                            lvi.SubItems.Add(string.IsNullOrEmpty(country) ? "N/A" : country);

                            if (request is SMSRequest && ((SMSRequest)request).isPersonalised())
                            {
                                string dataStr = "";

                                // The values are joined with ", ". For example, { "Ann", "12" }
                                // becomes "Ann, 12", and the format below wraps it as "{Ann, 12}".
                                for (int j = 0; j < data.Length; j++)
                                {
                                    dataStr += ((!string.IsNullOrEmpty(dataStr) ? ", " : "") + data[j]);
                                }

                                lvi.SubItems.Add(string.Format("{{{0}}}", dataStr));
                                // The Tag keeps the raw values array, so code reading the ListView
                                // can get them back without parsing the display text.
                                lvi.Tag = data;
                            }

                            // This code runs on the worker thread, so the add is marshalled to the
                            // ListView's UI thread. Invoke waits until the item has been added.
                            lvDests.Invoke((MethodInvoker)(() =>
                            {
                                lvDests.Items.Add(lvi);
                            }));
                        }
                        else
                        {
                            // The request's refusal code is turned into a readable remark before
                            // it is stored.
                            addRejected(phone, getNumberAddInfoRemark(addInfo));
                        }
                    }
                    else
                    {
                        addRejected(numbers[i]);
                    }
                }
            }
        }

        /// <summary>
        /// Only personalised SMS requests receive the data array, and every other request gets the
        /// number alone.
        /// </summary>
        private NumberAddInfo addRequestDestination(Request.MessageRequest request, string phoneNumber, string[] data)
        {
            if (request is SMSRequest && ((SMSRequest)request).isPersonalised())
            {
                return ((SMSRequest)request).addDestination(phoneNumber, false, data);
            }

            return request.addDestination(phoneNumber, false);    
        }

        /// <summary>
        /// NAI_OK and any code not listed fall through to the default remark, although NAI_OK never
        /// reaches here from addDestination.
        /// </summary>
        private string getNumberAddInfoRemark(NumberAddInfo info)
        {
            switch (info)
            {
                case NumberAddInfo.NAI_REJTD_EXISTS:
                    return "Destination already exists";

                case NumberAddInfo.NAI_REJTD_INVALID:
                    return "Invalid message phone number destination";

                case NumberAddInfo.NAI_REJTD_MSGID_EXISTS:
                    return "Message identifier already exists";

                case NumberAddInfo.NAI_REJTD_MSGID_INVALID:
                    return "Invalid message identifier";

                case NumberAddInfo.NAI_REJTD_MSGID_LENGTH:
                    return "Invalid message identifier length";

                case NumberAddInfo.NAI_REJTD_NON_PSND:
                    return "Message is not personalised";

                case NumberAddInfo.NAI_REJTD_ROUTE:
                    return "Invalid or network route not permitted";

                case NumberAddInfo.NAI_REJTD_VALUES_COUNT:
                    return "Mismatch variables and values count";

                case NumberAddInfo.NAI_REJTD_VALUES_EMPTY:
                    return "Empty personalised values";

                case NumberAddInfo.NAI_REJTD_VALUES_EXIST:
                    return "Personalised values already exist";

                case NumberAddInfo.NAI_REJTD_VALUES_MISVAL:
                    return "Missing personalised value";

                default:
                    return "Unknown destination remark";
            }
        }

        private void addRejected(string number)
        {
            // The default remark for a number that failed PhoneUtil.isValidPhoneNumber.
            addRejected(number, "Invalid phone number");
        }

        private void addRejected(string number, string remark)
        {
            // Nothing shown here removes entries, and getRejectedDestinations returns this same
            // list.
            _rejected.Add(new string[] { number, remark });
        }

        private int getLastSheetRow(ExcelApi.Worksheet sheet)
        {
            // Excel's last cell can sit below the last row with data when cells were used or
            // formatted earlier. Such rows end up with an empty phone cell and are skipped.
            return sheet.UsedRange.SpecialCells(NetOffice.ExcelApi.Enums.XlCellType.xlCellTypeLastCell, Type.Missing).Row;
        }

        /// <summary>
        /// The marker compared against the second element of a two-element exclusion entry. A match
        /// stops readCustomRowsAndColumns at that row.
        /// </summary>
        private static string _ROWS_LIMIT_CHAR = "$";
    }
}

/*
 * Holds one Excel application reference in a static field and reports on its active worksheet,
 * mainly which column letters the used range spans. setExcelApp must run first, because
 * getUsedSheetColumns and getActiveSheet read the field without a null check. The two converters
 * translate between column letters and 1-based column numbers, and they are used to list every
 * column between the range's first and last.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using NetOffice.ExcelApi;


namespace Fenvirel.xlMessenger.UI
{
    class ExcelApplication
    {
        private static Application _xlApp;


        #region Public Methods

        internal static void setExcelApp(Application excelApp)
        {
            if (excelApp == null)
                throw new Exception("Invalid reference to Excel application.");

            _xlApp = excelApp;
        }

        internal static List<string> getUsedSheetColumns()
        {
            // Address looks like "$A$1:$C$10" for a block or "$B$2" for a single cell; stripping
            // the non-letters leaves "A" and "C", which gives the list A, B, C.
            string _usedRange = ((Worksheet)_xlApp.ActiveSheet).UsedRange.Address;
            string[] _ranges = _usedRange.Split(':');
            List<string> _columns = new List<string>();

            string pattern = "[^a-zA-Z]";
            string _beginning = Regex.Replace(_ranges[0], pattern, String.Empty);
            if (_ranges.Length == 1)
            {
                _columns.Add(_beginning);
            }
            else
            {
                string _ending = Regex.Replace(_ranges[1], pattern, String.Empty);
                int _start = columnNameToNumber(_beginning);
                int _end = columnNameToNumber(_ending);
                for (int i = _start; i <= _end; i++)
                {
                    _columns.Add(columnNumberToName(i));
                }
            }

            return _columns;
        }

        internal static Worksheet getActiveSheet()
        {
            return (Worksheet)_xlApp.ActiveSheet;
        }

        #endregion

        internal static int columnNameToNumber(string columnName)
        {
            if (String.IsNullOrEmpty(columnName)) throw new ArgumentNullException("columnName");

            columnName = columnName.ToUpperInvariant();
            char[] chars = columnName.ToUpper().ToCharArray();
            int length = chars.Length;
            // The first letter is weighted by 26 to the power of length minus one, and for three
            // or more letters the rest is converted recursively: "ABC" gives 676*1 + ("BC" = 26*2
            // + 3) = 731.
            return (int)Math.Pow(26, (length - 1)) * (Convert.ToInt32(chars[0]) - 64)
                + (length > 2 ? (columnNameToNumber(columnName.Substring(1, columnName.Length - 1))) : (length == 2 ? (Convert.ToInt32(chars[length - 1]) - 64) : 0));
        }

        internal static string columnNumberToName(int col_num)
        {
            StringBuilder _sb = new StringBuilder();
            int _shorterCount = 0;
            // Starts at one less than the name's letter count, estimated with a base-26 logarithm;
            // for example, 28 gives i = 1, so the name has two letters.
            for (int i = (int)((Math.Log((Double)(25 * (col_num + 1))) / Math.Log(26))) - 1; i >= 0; i--)
            {
                _shorterCount = (int)(((Math.Pow(26, (i + 1)) - 1) / 25) - 1);
                // _shorterCount counts the columns whose names are shorter than i+1 letters, so
                // 28 > 26 yields "A", then "B".
                if (col_num > _shorterCount)
                {
                    _sb.Append(Convert.ToChar((int)((col_num - _shorterCount - 1) / Math.Pow(26, i) % 26 + 65)));
                }
            }
            return _sb.ToString();
        }
    }
}

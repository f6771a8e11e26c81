// Stand-in for NetOffice.ExcelApi: a small in-memory Excel (one workbook) with only the members the add-in
// calls, plus what a host or a test needs to play Excel: Worksheets.Count and its indexer, a sheet's Name and
// Activate, the InputBoxHandler answer hook and the SheetAdded/SheetChange events.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using NetOffice.ExcelApi.Enums;

namespace NetOffice.ExcelApi.Enums
{
    public enum XlHAlign { xlHAlignRight = -4152 }
    public enum XlCellType { xlCellTypeLastCell = 11 }
}

namespace NetOffice.ExcelApi
{
    public class Application
    {
        public Application()
        {
            Worksheets = new Sheets(this);
            Worksheets.Add(Type.Missing, Type.Missing, 1, Type.Missing);
        }

        public Sheets Worksheets { get; private set; }
        public object ActiveSheet { get; internal set; }

        /// <summary>Answers InputBox: (prompt, title) gives the text the user entered, a range address for
        /// type 8, or null when the user cancels. Unset, every InputBox is cancelled.</summary>
        public Func<string, string, string> InputBoxHandler { get; set; }

        /// <summary>Raised when Worksheets.Add adds a sheet (on the caller's thread).</summary>
        public event Action<Worksheet> SheetAdded;
        /// <summary>Raised after a write to a sheet's cells (on the caller's thread).</summary>
        public event Action<Worksheet> SheetChange;

        public object InputBox(object prompt, object title, object @default, object left, object top, object helpFile, object helpContextID, object type)
        {
            string answer = InputBoxHandler == null ? null : InputBoxHandler(Convert.ToString(prompt), title as string);
            if (answer == null) return false;
            if (Equals(type, 8)) return ((Worksheet)ActiveSheet).get_Range(answer);
            return answer;
        }

        internal void OnSheetAdded(Worksheet sheet) { if (SheetAdded != null) SheetAdded(sheet); }
        internal void OnSheetChange(Worksheet sheet) { if (SheetChange != null) SheetChange(sheet); }
    }

    public class Sheets
    {
        private readonly Application _application;
        private readonly List<Worksheet> _sheets = new List<Worksheet>();
        private int _created;

        internal Sheets(Application application) { _application = application; }

        public int Count { get { lock (_sheets) return _sheets.Count; } }
        public Worksheet this[int index] { get { lock (_sheets) return _sheets[index - 1]; } }

        /// <summary>Adds count sheets before the active one, as Excel does by default, and activates the
        /// last; before, after and type are not supported.</summary>
        public object Add(object before, object after, object count, object type)
        {
            Worksheet sheet = null;
            for (int i = 0; i < (count is int ? (int)count : 1); i++)
            {
                lock (_sheets)
                {
                    sheet = new Worksheet(_application, "Sheet" + (++_created));
                    int at = _sheets.IndexOf(_application.ActiveSheet as Worksheet);
                    _sheets.Insert(at < 0 ? _sheets.Count : at, sheet);
                    _application.ActiveSheet = sheet;
                }
                _application.OnSheetAdded(sheet);
            }
            return sheet;
        }
    }

    public class Worksheet
    {
        internal const int MaxRows = 1048576, MaxColumns = 16384;

        private readonly Application _application;
        private readonly Dictionary<(int, int), object> _cells = new Dictionary<(int, int), object>();
        private readonly Dictionary<(string, int), object> _columnFormats = new Dictionary<(string, int), object>();

        internal Worksheet(Application application, string name)
        {
            _application = application;
            Name = name;
        }

        public string Name { get; set; }

        public void Activate() { _application.ActiveSheet = this; }

        public Range Cells { get { return new Range(this, new Area(1, 1, MaxRows, MaxColumns)); } }
        public Range Columns { get { return new Range(this, true, new Area(1, 1, MaxRows, MaxColumns)); } }

        /// <summary>From the first to the last row and column holding a value; $A$1 on an empty sheet.</summary>
        public Range UsedRange
        {
            get
            {
                lock (_cells)
                {
                    if (_cells.Count == 0) return new Range(this, new Area(1, 1, 1, 1));
                    return new Range(this, new Area(_cells.Keys.Min(k => k.Item1), _cells.Keys.Min(k => k.Item2),
                        _cells.Keys.Max(k => k.Item1), _cells.Keys.Max(k => k.Item2)));
                }
            }
        }

        /// <summary>cell1: an address such as "A1", "$B$2:$D$9", "C:C" or a comma list of them.</summary>
        public Range get_Range(object cell1)
        {
            if (cell1 is Range) return (Range)cell1;
            return new Range(this, Convert.ToString(cell1).Split(',').Select(ParseArea).ToArray());
        }

        /// <summary>The block spanning the first areas of both ends.</summary>
        public Range Range(object cell1, object cell2)
        {
            Area a = get_Range(cell1).First, b = get_Range(cell2).First;
            return new Range(this, new Area(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2)));
        }

        internal object GetCell(int row, int column)
        {
            object value;
            lock (_cells) return _cells.TryGetValue((row, column), out value) ? value : null;
        }

        internal void SetCell(int row, int column, object value)
        {
            lock (_cells)
            {
                if (value == null || value as string == "") _cells.Remove((row, column));
                else _cells[(row, column)] = value;
            }
        }

        internal void Changed() { _application.OnSheetChange(this); }

        internal object GetColumnFormat(string name, int column, object unset)
        {
            object value;
            lock (_columnFormats) return _columnFormats.TryGetValue((name, column), out value) ? value : unset;
        }

        internal void SetColumnFormat(string name, int column, object value)
        {
            lock (_columnFormats) _columnFormats[(name, column)] = value;
        }

        private static Area ParseArea(string address)
        {
            Match m = Regex.Match(address.Trim(), @"^\$?([A-Za-z]{1,3})\$?(\d+)(?::\$?([A-Za-z]{1,3})\$?(\d+))?$");
            if (m.Success)
            {
                int r1 = int.Parse(m.Groups[2].Value), c1 = ColumnNumber(m.Groups[1].Value);
                int r2 = m.Groups[3].Success ? int.Parse(m.Groups[4].Value) : r1, c2 = m.Groups[3].Success ? ColumnNumber(m.Groups[3].Value) : c1;
                return new Area(Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
            }
            m = Regex.Match(address.Trim(), @"^\$?([A-Za-z]{1,3}):\$?([A-Za-z]{1,3})$");
            if (m.Success)
            {
                int c1 = ColumnNumber(m.Groups[1].Value), c2 = ColumnNumber(m.Groups[2].Value);
                return new Area(1, Math.Min(c1, c2), MaxRows, Math.Max(c1, c2));
            }
            throw new ArgumentException("Reference is not valid: " + address);
        }

        private static int ColumnNumber(string name)
        {
            int n = 0;
            foreach (char c in name.ToUpperInvariant()) n = n * 26 + (c - 'A' + 1);
            return n;
        }

        internal static string ColumnName(int number)
        {
            string name = "";
            for (; number > 0; number = (number - 1) / 26) name = (char)('A' + (number - 1) % 26) + name;
            return name;
        }
    }

    internal struct Area
    {
        public readonly int R1, C1, R2, C2;
        public Area(int r1, int c1, int r2, int c2) { R1 = r1; C1 = c1; R2 = r2; C2 = c2; }

        public override string ToString()
        {
            if (R1 == 1 && R2 == Worksheet.MaxRows)
                return "$" + Worksheet.ColumnName(C1) + ":$" + Worksheet.ColumnName(C2);
            string first = "$" + Worksheet.ColumnName(C1) + "$" + R1;
            return R1 == R2 && C1 == C2 ? first : first + ":$" + Worksheet.ColumnName(C2) + "$" + R2;
        }
    }

    public class Areas
    {
        internal Areas(int count) { Count = count; }
        public int Count { get; private set; }
    }

    public class Range
    {
        private readonly Worksheet _sheet;
        private readonly Area[] _areas;
        private readonly bool _columns;

        internal Range(Worksheet sheet, params Area[] areas) : this(sheet, false, areas) { }
        internal Range(Worksheet sheet, bool columns, params Area[] areas)
        {
            _sheet = sheet;
            _columns = columns;
            _areas = areas;
        }

        internal Area First { get { return _areas[0]; } }

        /// <summary>Read: the value of a single cell, else a 1-based object[,] of the first area.
        /// Written: a value for every cell, or a two-dimensional array (any bounds) laid from the top-left.</summary>
        public object Value2
        {
            get
            {
                Area a = First;
                if (a.R1 == a.R2 && a.C1 == a.C2) return _sheet.GetCell(a.R1, a.C1);
                object[,] values = (object[,])Array.CreateInstance(typeof(object), new[] { a.R2 - a.R1 + 1, a.C2 - a.C1 + 1 }, new[] { 1, 1 });
                for (int r = a.R1; r <= a.R2; r++)
                    for (int c = a.C1; c <= a.C2; c++)
                        values[r - a.R1 + 1, c - a.C1 + 1] = _sheet.GetCell(r, c);
                return values;
            }
            set
            {
                Array array = value as Array;
                foreach (Area a in _areas)
                {
                    if (array != null && array.Rank == 2)
                    {
                        for (int i = 0; i <= a.R2 - a.R1 && i < array.GetLength(0); i++)
                            for (int j = 0; j <= a.C2 - a.C1 && j < array.GetLength(1); j++)
                                _sheet.SetCell(a.R1 + i, a.C1 + j, array.GetValue(array.GetLowerBound(0) + i, array.GetLowerBound(1) + j));
                    }
                    else
                    {
                        for (int r = a.R1; r <= a.R2; r++)
                            for (int c = a.C1; c <= a.C2; c++)
                                _sheet.SetCell(r, c, value);
                    }
                }
                _sheet.Changed();
            }
        }

        /// <summary>The first cell's value as shown.</summary>
        public object Text
        {
            get
            {
                object value = _sheet.GetCell(First.R1, First.C1);
                return value == null ? "" : value.ToString();
            }
        }

        public string Address { get { return string.Join(",", _areas.Select(a => a.ToString())); } }

        public Areas Areas { get { return new Areas(_areas.Length); } }

        public int Row { get { return First.R1; } }

        // Formats are kept per column: a set applies to every column of the range, a get reads the first.
        public object ColumnWidth
        {
            get { return _sheet.GetColumnFormat("ColumnWidth", First.C1, 8.43); }
            set { SetColumnFormat("ColumnWidth", value); }
        }

        public object NumberFormat
        {
            get { return _sheet.GetColumnFormat("NumberFormat", First.C1, "General"); }
            set { SetColumnFormat("NumberFormat", value); }
        }

        public object HorizontalAlignment
        {
            get { return _sheet.GetColumnFormat("HorizontalAlignment", First.C1, 1); }
            set { SetColumnFormat("HorizontalAlignment", value); }
        }

        /// <summary>On Columns the index-th column; else the index-th cell of the first area, row by row.</summary>
        public Range this[object rowIndex]
        {
            get
            {
                Area a = First;
                int index = Convert.ToInt32(rowIndex) - 1;
                if (_columns) return new Range(_sheet, new Area(a.R1, a.C1 + index, a.R2, a.C1 + index));
                int width = a.C2 - a.C1 + 1;
                return this[index / width + 1, index % width + 1];
            }
        }

        /// <summary>The cell at (rowIndex, columnIndex) counted from the range's top-left cell, 1-based.</summary>
        public Range this[object rowIndex, object columnIndex]
        {
            get
            {
                int r = First.R1 + Convert.ToInt32(rowIndex) - 1, c = First.C1 + Convert.ToInt32(columnIndex) - 1;
                return new Range(_sheet, new Area(r, c, r, c));
            }
        }

        /// <summary>Only xlCellTypeLastCell: the cell at the sheet's last used row and column.</summary>
        public Range SpecialCells(XlCellType type, object value)
        {
            if (type != XlCellType.xlCellTypeLastCell) throw new NotSupportedException(type.ToString());
            Area used = _sheet.UsedRange.First;
            return new Range(_sheet, new Area(used.R2, used.C2, used.R2, used.C2));
        }

        private void SetColumnFormat(string name, object value)
        {
            foreach (Area a in _areas)
                for (int c = a.C1; c <= a.C2; c++)
                    _sheet.SetColumnFormat(name, c, value);
        }
    }
}

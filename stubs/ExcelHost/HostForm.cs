// Stand-in for Excel's window: each sheet in an editable grid tab, the add-in's ribbon as groups of buttons
// whose callbacks are called by name, and the range prompt of InputBox(type 8).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml.Linq;
using NetOffice.Tools;
using NetOffice.OfficeApi;
using NetOffice.ExcelApi.Enums;
using NetOffice.ExcelApi.Tools;
using Excel = NetOffice.ExcelApi;

namespace ExcelHost
{
    class HostForm : Form, IRibbonUI
    {
        private const string AddinProgId = "Fenvirel.xlMessenger";

        private readonly Excel.Application _excel = new Excel.Application();
        private readonly string _addinPath;
        private COMAddin _addin;
        private readonly TabControl _ribbon = new TabControl { Dock = DockStyle.Top, Height = 130 };
        private readonly TabControl _sheets = new TabControl { Dock = DockStyle.Fill, Alignment = TabAlignment.Bottom };
        private readonly Dictionary<Excel.Worksheet, DataGridView> _grids = new Dictionary<Excel.Worksheet, DataGridView>();
        private readonly Dictionary<string, KeyValuePair<Control, XElement>> _controls = new Dictionary<string, KeyValuePair<Control, XElement>>();
        private bool _loading, _writing;

        public HostForm(string csv, string addinPath)
        {
            _addinPath = addinPath;
            Text = (csv == null ? "Book1" : Path.GetFileName(csv)) + " - ExcelHost";
            Size = new Size(1200, 700);
            Controls.Add(_sheets);
            Controls.Add(_ribbon);

            Excel.Worksheet first = (Excel.Worksheet)_excel.ActiveSheet;
            if (csv != null)
            {
                first.Name = Path.GetFileNameWithoutExtension(csv);
                // Each file line becomes one row, so a quoted field that spans lines is split
                // across rows. Excel keeps such a field in one cell.
                string[] lines = File.ReadAllLines(csv);
                for (int r = 0; r < lines.Length; r++)
                {
                    List<string> fields = ParseCsvLine(lines[r]);
                    // Every non-empty field is stored as text. Excel, when it opens a CSV, turns
                    // numeric fields such as 42 into numbers.
                    for (int c = 0; c < fields.Count; c++)
                        if (fields[c] != "") first.Cells[r + 1, c + 1].Value2 = fields[c];
                }
            }
            AddSheetTab(first);

            _excel.SheetAdded += sheet => BeginInvoke(new Action<Excel.Worksheet>(AddSheetTab), sheet);
            _excel.SheetChange += sheet => { if (!_writing) BeginInvoke(new Action<Excel.Worksheet>(LoadGrid), sheet); };
            _excel.InputBoxHandler = AskAddress;
            _sheets.SelectedIndexChanged += (s, e) => { if (_sheets.SelectedTab != null) ((Excel.Worksheet)_sheets.SelectedTab.Tag).Activate(); };
            Shown += (s, e) => StartAddin();
            FormClosed += (s, e) =>
            {
                Array custom = new object[0];
                // Only OnDisconnection is called. Excel calls OnBeginShutdown before it on host
                // shutdown.
                if (_addin != null) ((IDTExtensibility2)_addin).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            };
        }

        // As Excel: create the add-in by ProgId, OnConnection, OnStartupComplete, then load its ribbon.
        private void StartAddin()
        {
            try
            {
                Assembly assembly = Assembly.LoadFrom(_addinPath);
                Type type = assembly.GetExportedTypes().First(t => typeof(COMAddin).IsAssignableFrom(t)
                    && Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute)) is ProgIdAttribute progId && progId.Value == AddinProgId);
                _addin = (COMAddin)Activator.CreateInstance(type);
                Array custom = new object[0];
                ((IDTExtensibility2)_addin).OnConnection(_excel, ext_ConnectMode.ext_cm_Startup, _addin, ref custom);
                ((IDTExtensibility2)_addin).OnStartupComplete(ref custom);
            }
            catch (Exception exception)
            {
                _addin = null;
                Exception inner = exception is TargetInvocationException ? exception.InnerException : exception;
                MessageBox.Show(this, "The add-in " + AddinProgId + " (" + _addinPath + ") could not be loaded: " + inner.Message, "ExcelHost");
                return;
            }

            string xml = _addin.GetCustomUI("Microsoft.Excel.Workbook");
            if (xml == null) return;
            XElement customUI = XElement.Parse(xml);
            if (customUI.Attribute("onLoad") != null) Callback((string)customUI.Attribute("onLoad"), this);

            foreach (XElement tab in customUI.Descendants().Where(e => e.Name.LocalName == "tab"))
            {
                TabPage page = new TabPage((string)tab.Attribute("label") ?? "");
                FlowLayoutPanel groups = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, AutoScroll = true };
                foreach (XElement group in tab.Elements().Where(e => e.Name.LocalName == "group"))
                {
                    GroupBox box = new GroupBox { Height = 75 };
                    FlowLayoutPanel buttons = new FlowLayoutPanel { Location = new Point(4, 18), AutoSize = true, WrapContents = false };
                    // Only button elements placed directly in a group are shown. Excel also
                    // renders the other ribbon control types and nested containers such as box.
                    foreach (XElement element in group.Elements().Where(e => e.Name.LocalName == "button"))
                    {
                        Button button = new Button { AutoSize = true };
                        string onAction = (string)element.Attribute("onAction"), id = (string)element.Attribute("id");
                        if (onAction != null) button.Click += (s, e) => Callback(onAction, new RibbonControl(id));
                        buttons.Controls.Add(button);
                        Register(button, element);
                    }
                    box.Controls.Add(buttons);
                    groups.Controls.Add(box);
                    Register(box, group);
                }
                page.Controls.Add(groups);
                _ribbon.TabPages.Add(page);
            }
            foreach (KeyValuePair<Control, XElement> control in _controls.Values) Refresh(control);
            FitGroups();
        }

        // Mono's GroupBox does not size itself to its buttons.
        private void FitGroups()
        {
            foreach (GroupBox box in _controls.Values.Select(c => c.Key).OfType<GroupBox>())
                box.Width = box.Controls[0].PreferredSize.Width + 8;
        }

        private void Register(Control control, XElement element)
        {
            _controls[(string)element.Attribute("id") ?? ""] = new KeyValuePair<Control, XElement>(control, element);
        }

        // Labels and visibility come from getLabel/getVisible when the XML names them, else from label/visible.
        private void Refresh(KeyValuePair<Control, XElement> control)
        {
            XElement element = control.Value;
            RibbonControl ribbonControl = new RibbonControl((string)element.Attribute("id"));
            string getLabel = (string)element.Attribute("getLabel"), getVisible = (string)element.Attribute("getVisible");
            // Only the label and visibility are applied. Excel also honours getEnabled, images,
            // screentips and the other control attributes.
            control.Key.Text = getLabel != null ? Callback(getLabel, ribbonControl) as string : (string)element.Attribute("label");
            control.Key.Visible = getVisible != null ? Callback(getVisible, ribbonControl) as bool? == true : (string)element.Attribute("visible") != "false";
        }

        private object Callback(string name, object argument)
        {
            MethodInfo method = _addin.GetType().GetMethod(name, BindingFlags.Public | BindingFlags.Instance);
            if (method == null)
            {
                Console.Error.WriteLine("ExcelHost: the add-in has no callback " + name);
                return null;
            }
            try
            {
                return method.Invoke(_addin, new[] { argument });
            }
            catch (TargetInvocationException exception)
            {
                Console.Error.WriteLine("ExcelHost: " + name + " failed: " + exception.InnerException);
                return null;
            }
        }

        public void InvalidateControl(string controlID)
        {
            if (InvokeRequired) { BeginInvoke(new Action<string>(InvalidateControl), controlID); return; }
            if (_controls.ContainsKey(controlID)) Refresh(_controls[controlID]);
            FitGroups();
        }

        private void AddSheetTab(Excel.Worksheet sheet)
        {
            DataGridView grid = new DataGridView { Dock = DockStyle.Fill, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersWidth = 60 };
            grid.CellValueChanged += (s, e) =>
            {
                if (_loading || e.RowIndex < 0) return;
                _writing = true;
                try { sheet.Cells[e.RowIndex + 1, e.ColumnIndex + 1].Value2 = grid[e.ColumnIndex, e.RowIndex].Value; }
                finally { _writing = false; }
            };
            _grids[sheet] = grid;
            TabPage page = new TabPage(sheet.Name) { Tag = sheet };
            page.Controls.Add(grid);
            int index = 0;
            while (index < _excel.Worksheets.Count && _excel.Worksheets[index + 1] != sheet) index++;
            bool active = _excel.ActiveSheet == sheet;
            TabPage shown = _sheets.SelectedTab;
            _sheets.TabPages.Insert(Math.Min(index, _sheets.TabPages.Count), page);
            if (shown != null) _sheets.SelectedTab = shown; // Mono's selected index stays where the shown page was before the insert
            LoadGrid(sheet);
            if (active) _sheets.SelectedTab = page;
        }

        // Reads the sheet from A1 to its last cell back into the grid, with the column widths and alignment.
        private void LoadGrid(Excel.Worksheet sheet)
        {
            DataGridView grid = _grids[sheet];
            object value = sheet.Range(sheet.Cells[1, 1], sheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell, Type.Missing)).Value2;
            object[,] values = value as object[,] ?? new object[,] { { value } };
            int rows = values.GetLength(0), cols = values.GetLength(1);
            _loading = true;
            try
            {
                if (grid.ColumnCount < cols + 2) grid.ColumnCount = Math.Max(cols + 2, 10);
                if (grid.RowCount < rows + 10) grid.RowCount = Math.Max(rows + 10, 30);
                for (int c = 0; c < grid.ColumnCount; c++)
                {
                    Excel.Range column = sheet.Columns[c + 1];
                    grid.Columns[c].HeaderText = Regex.Replace(sheet.Cells[1, c + 1].Address, "[$0-9]", "");
                    grid.Columns[c].SortMode = DataGridViewColumnSortMode.NotSortable;
                    grid.Columns[c].Width = (int)(Convert.ToDouble(column.ColumnWidth) * 7 + 5);
                    grid.Columns[c].DefaultCellStyle.Alignment = Convert.ToInt32(column.HorizontalAlignment) == (int)XlHAlign.xlHAlignRight
                        ? DataGridViewContentAlignment.MiddleRight : DataGridViewContentAlignment.MiddleLeft;
                }
                for (int r = 0; r < grid.RowCount; r++)
                {
                    grid.Rows[r].HeaderCell.Value = (r + 1).ToString();
                    for (int c = 0; c < grid.ColumnCount; c++)
                        grid[c, r].Value = r < rows && c < cols ? values[values.GetLowerBound(0) + r, values.GetLowerBound(1) + c] : null;
                }
            }
            finally { _loading = false; }
        }

        // InputBox: asks for a range address, prefilled with the active grid's selection; null when cancelled.
        private string AskAddress(string prompt, string title)
        {
            if (InvokeRequired) return (string)Invoke(new Func<string, string, string>(AskAddress), prompt, title);
            using (Form dialog = new Form { Text = title ?? "Input", FormBorderStyle = FormBorderStyle.FixedDialog, ClientSize = new Size(380, 110), StartPosition = FormStartPosition.CenterParent, MinimizeBox = false, MaximizeBox = false })
            {
                TextBox address = new TextBox { Left = 10, Top = 45, Width = 360, Text = SelectionAddress() };
                Button ok = new Button { Text = "OK", Left = 214, Top = 75, DialogResult = DialogResult.OK };
                Button cancel = new Button { Text = "Cancel", Left = 295, Top = 75, DialogResult = DialogResult.Cancel };
                dialog.Controls.AddRange(new Control[] { new Label { Text = prompt, Left = 10, Top = 8, Width = 360, Height = 34 }, address, ok, cancel });
                dialog.AcceptButton = ok;
                dialog.CancelButton = cancel;
                return dialog.ShowDialog(this) == DialogResult.OK ? address.Text : null;
            }
        }

        // The selected cells as Excel writes them: blocks of whole rectangles joined by commas.
        private string SelectionAddress()
        {
            Excel.Worksheet sheet = (Excel.Worksheet)_excel.ActiveSheet;
            if (!_grids.ContainsKey(sheet)) return "";
            HashSet<Point> left = new HashSet<Point>(_grids[sheet].SelectedCells.Cast<DataGridViewCell>().Select(c => new Point(c.ColumnIndex + 1, c.RowIndex + 1)));
            List<string> areas = new List<string>();
            foreach (Point start in left.OrderBy(p => p.Y).ThenBy(p => p.X).ToList())
            {
                if (!left.Contains(start)) continue;
                int right = start.X, bottom = start.Y;
                while (left.Contains(new Point(right + 1, start.Y))) right++;
                while (Enumerable.Range(start.X, right - start.X + 1).All(x => left.Contains(new Point(x, bottom + 1)))) bottom++;
                for (int y = start.Y; y <= bottom; y++)
                    for (int x = start.X; x <= right; x++) left.Remove(new Point(x, y));
                areas.Add(sheet.Range(sheet.Cells[start.Y, start.X], sheet.Cells[bottom, right]).Address);
            }
            return string.Join(",", areas);
        }

        private static List<string> ParseCsvLine(string line)
        {
            List<string> fields = new List<string>();
            StringBuilder field = new StringBuilder();
            bool quoted = false;
            for (int i = 0; i < line.Length; i++)
            {
                char c = line[i];
                if (quoted && c == '"' && i + 1 < line.Length && line[i + 1] == '"') { field.Append('"'); i++; }
                else if (c == '"') quoted = !quoted;
                else if (c == ',' && !quoted) { fields.Add(field.ToString()); field.Clear(); }
                else field.Append(c);
            }
            fields.Add(field.ToString());
            return fields;
        }

        private class RibbonControl : IRibbonControl
        {
            public RibbonControl(string id) { Id = id; }
            public string Id { get; private set; }
        }
    }
}

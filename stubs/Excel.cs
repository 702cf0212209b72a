// Stand-in for Microsoft Excel's object model (Microsoft.Office.Interop.Excel): no Excel runs on this
// machine. CreateObject("Excel.Application") makes one; it registers itself as running, so
// GetObject(, "Excel.Application") finds it. Workbooks and sheets live in memory; Open and SaveAs
// read and write the Excel 2003 XML spreadsheet format (SpreadsheetML), which Excel opens as .xls.
// Only the members the project calls are here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);

    [ComVisible(true), ProgId("Excel.Application")]
    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
            RunningObjects.Register("Excel.Application", this);
        }

        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public string Caption { get; set; } = "Microsoft Excel";
        public int Hwnd => Process.GetCurrentProcess().MainWindowHandle.ToInt32();
        public string Path => System.IO.Path.GetDirectoryName(typeof(Application).Assembly.Location);
        public Workbooks Workbooks { get; }
        public Microsoft.Vbe.Interop.VBE VBE { get; } = new Microsoft.Vbe.Interop.VBE();
        public Workbook ActiveWorkbook { get; internal set; }
        public Sheets Sheets => ActiveWorkbook.Sheets;
        public object Selection { get; internal set; }
        public int ReferenceStyle { get; set; } = 1;
        public bool R1C1MODE => ReferenceStyle == -4150;

        /// <summary>True while the user edits a cell; Excel then refuses to change Interactive.</summary>
        public bool Editing { get; set; }
        bool interactive = true;
        public bool Interactive
        {
            get => interactive;
            set { if (Editing) throw new COMException("Exception from HRESULT: 0x800AC472"); interactive = value; }
        }

        /// <summary>The folder the user picks in the next folder dialog; null means Cancel.</summary>
        public string FolderDialogAnswer { get; set; }
        public FileDialog FileDialog(Core.MsoFileDialogType type) => new FileDialog(this);

        public void Quit()
        {
            foreach (Workbook wb in Workbooks.ToArray()) wb.Close();
            RunningObjects.Revoke("Excel.Application", this);
        }

        internal bool RaiseBeforeClose(Workbook wb)
        {
            bool cancel = false;
            WorkbookBeforeClose?.Invoke(wb, ref cancel);
            return cancel;
        }
    }

    public class FileDialog
    {
        readonly Application app;
        internal FileDialog(Application app) { this.app = app; }
        public List<string> SelectedItemsList { get; } = new List<string>();
        public string SelectedItems(int index) => SelectedItemsList[index - 1];

        /// <summary>-1 when the user chose a folder, 0 when the dialog was cancelled.</summary>
        public int Show()
        {
            if (app.FolderDialogAnswer == null) return 0;
            SelectedItemsList.Add(app.FolderDialogAnswer);
            return -1;
        }
    }

    public class Workbooks
    {
        readonly Application app;
        readonly List<Workbook> list = new List<Workbook>();
        internal Workbooks(Application app) { this.app = app; }

        public int Count => list.Count;
        public Workbook this[object index] => index is string name
            ? list.FirstOrDefault(w => string.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("Subscript out of range")
            : list[Convert.ToInt32(index) - 1];

        public Workbook Add()
        {
            var wb = new Workbook(app, "Book" + (list.Count + 1), Directory.GetCurrentDirectory());
            wb.Sheets.Add();
            return Activate(wb);
        }

        public Workbook Open(string Filename)
        {
            var full = System.IO.Path.GetFullPath(Filename);
            var wb = new Workbook(app, System.IO.Path.GetFileName(full), System.IO.Path.GetDirectoryName(full));
            wb.Load(full);
            return Activate(wb);
        }

        Workbook Activate(Workbook wb)
        {
            list.Add(wb);
            app.ActiveWorkbook = wb;
            return wb;
        }

        internal void Remove(Workbook wb)
        {
            list.Remove(wb);
            if (app.ActiveWorkbook == wb) app.ActiveWorkbook = list.LastOrDefault();
        }

        internal Workbook[] ToArray() => list.ToArray();
    }

    public class Workbook
    {
        static readonly XNamespace ss = "urn:schemas-microsoft-com:office:spreadsheet";
        static readonly XNamespace x = "urn:schemas-microsoft-com:office:excel";
        bool closing;

        internal Workbook(Application app, string name, string path)
        {
            Application = app;
            Name = name;
            Path = path;
            Sheets = new Sheets(this);
            VBProject = app.VBE.VBProjects.Add("VBAProject", FullName);
            VBProject.VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_Document, "ThisWorkbook");
            VBProject.References.Add(new Microsoft.Vbe.Interop.Reference { Name = "VBA", Description = "Visual Basic For Applications", FullPath = "VBE7.DLL", Guid = "{000204EF-0000-0000-C000-000000000046}", BuiltIn = true });
            VBProject.References.Add(new Microsoft.Vbe.Interop.Reference { Name = "Excel", Description = "Microsoft Excel 16.0 Object Library", FullPath = System.IO.Path.Combine(app.Path, "EXCEL.EXE"), Guid = "{00020813-0000-0000-C000-000000000046}", BuiltIn = true });
        }

        /// <summary>The workbook's VBA project, in the editor's project list while the workbook is open.</summary>
        public Microsoft.Vbe.Interop.VBProject VBProject { get; }

        public Application Application { get; }
        public string Name { get; private set; }
        public string Path { get; private set; }
        public string FullName => System.IO.Path.Combine(Path, Name);
        public Sheets Sheets { get; }

        public void Close()
        {
            if (closing) return;
            closing = true;
            if (Application.RaiseBeforeClose(this)) { closing = false; return; }
            Application.Workbooks.Remove(this);
            Application.VBE.VBProjects.Remove(VBProject);
        }

        internal void Load(string file)
        {
            var doc = XDocument.Load(file);
            var styles = doc.Root.Element(ss + "Styles")?.Elements(ss + "Style")
                .ToDictionary(s => (string)s.Attribute(ss + "ID"), s => s.Element(ss + "Font"));
            foreach (var ws in doc.Root.Elements(ss + "Worksheet"))
            {
                var sheet = Sheets.Add((string)ws.Attribute(ss + "Name"));
                var visible = (string)ws.Element(x + "WorksheetOptions")?.Element(x + "Visible");
                sheet.Visible = visible == "SheetHidden" ? 0 : visible == "SheetVeryHidden" ? 2 : -1;
                var table = ws.Element(ss + "Table");
                if (table == null) continue;
                sheet.StandardWidth = (double?)table.Attribute(ss + "DefaultColumnWidth") ?? sheet.StandardWidth;
                sheet.StandardHeight = (double?)table.Attribute(ss + "DefaultRowHeight") ?? sheet.StandardHeight;
                int col = 0, row = 0;
                foreach (var c in table.Elements(ss + "Column"))
                {
                    col = (int?)c.Attribute(ss + "Index") ?? col + 1;
                    if (c.Attribute(ss + "Width") != null) sheet.ColumnWidths[col] = (double)c.Attribute(ss + "Width");
                }
                foreach (var r in table.Elements(ss + "Row"))
                {
                    row = (int?)r.Attribute(ss + "Index") ?? row + 1;
                    if (r.Attribute(ss + "Height") != null) sheet.RowHeights[row] = (double)r.Attribute(ss + "Height");
                    col = 0;
                    foreach (var c in r.Elements(ss + "Cell"))
                    {
                        col = (int?)c.Attribute(ss + "Index") ?? col + 1;
                        var data = c.Element(ss + "Data");
                        if (data != null) sheet.Values[(row, col)] = ReadData(data);
                        var font = styles != null && c.Attribute(ss + "StyleID") != null ? styles[(string)c.Attribute(ss + "StyleID")] : null;
                        if (font != null) sheet.Fonts[(row, col)] = new Font { Name = (string)font.Attribute(ss + "FontName") ?? "", Size = (double?)font.Attribute(ss + "Size") };
                        int across = (int?)c.Attribute(ss + "MergeAcross") ?? 0, down = (int?)c.Attribute(ss + "MergeDown") ?? 0;
                        if (across > 0 || down > 0) sheet.Merges.Add(new[] { row, col, row + down, col + across });
                        col += across;
                    }
                }
            }
        }

        static object ReadData(XElement data)
        {
            switch ((string)data.Attribute(ss + "Type"))
            {
                case "Number": return double.Parse(data.Value, CultureInfo.InvariantCulture);
                case "Boolean": return data.Value == "1";
                default: return data.Value;
            }
        }

        public void SaveAs(string Filename)
        {
            var full = System.IO.Path.GetFullPath(Filename);
            var doc = new XElement(ss + "Workbook", new XAttribute("xmlns", ss.NamespaceName), new XAttribute(XNamespace.Xmlns + "ss", ss.NamespaceName),
                new XAttribute(XNamespace.Xmlns + "x", x.NamespaceName),
                Sheets.Cast<Worksheet>().Select(s => new XElement(ss + "Worksheet", new XAttribute(ss + "Name", s.Name),
                    new XElement(ss + "Table",
                        s.ColumnWidths.OrderBy(k => k.Key).Select(k => new XElement(ss + "Column", new XAttribute(ss + "Index", k.Key), new XAttribute(ss + "Width", k.Value))),
                        s.Values.Keys.Select(k => k.Item1).Concat(s.RowHeights.Keys).Distinct().OrderBy(r => r).Select(r => new XElement(ss + "Row", new XAttribute(ss + "Index", r),
                            s.RowHeights.ContainsKey(r) ? new XAttribute(ss + "Height", s.RowHeights[r]) : null,
                            s.Values.Where(v => v.Key.Item1 == r).OrderBy(v => v.Key.Item2).Select(v => new XElement(ss + "Cell", new XAttribute(ss + "Index", v.Key.Item2),
                                new XElement(ss + "Data", new XAttribute(ss + "Type", v.Value is double ? "Number" : v.Value is bool ? "Boolean" : "String"),
                                    v.Value is bool b ? (b ? "1" : "0") : Convert.ToString(v.Value, CultureInfo.InvariantCulture))))))),
                    s.Visible == -1 ? null : new XElement(x + "WorksheetOptions", new XElement(x + "Visible", s.Visible == 0 ? "SheetHidden" : "SheetVeryHidden")))));
            new XDocument(new XProcessingInstruction("mso-application", "progid=\"Excel.Sheet\""), doc).Save(full);
            Name = System.IO.Path.GetFileName(full);
            Path = System.IO.Path.GetDirectoryName(full);
            VBProject.FileName = full;
        }
    }

    public class Sheets : IEnumerable
    {
        readonly Workbook workbook;
        readonly List<Worksheet> list = new List<Worksheet>();
        internal Sheets(Workbook workbook) { this.workbook = workbook; }

        public Worksheet this[object index] => index is string name
            ? list.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("Subscript out of range")
            : list[Convert.ToInt32(index) - 1];

        public Worksheet Add() => Add(null);

        internal Worksheet Add(string name)
        {
            var sheet = new Worksheet(workbook, name ?? "Sheet" + (list.Count + 1));
            list.Add(sheet);
            workbook.VBProject.VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_Document, "Sheet" + list.Count);
            return sheet;
        }

        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    public class Worksheet
    {
        internal readonly Dictionary<(int, int), object> Values = new Dictionary<(int, int), object>();
        internal readonly Dictionary<(int, int), Font> Fonts = new Dictionary<(int, int), Font>();
        internal readonly Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();
        internal readonly Dictionary<int, double> RowHeights = new Dictionary<int, double>();
        internal readonly List<int[]> Merges = new List<int[]>();

        internal Worksheet(Workbook parent, string name) { Parent = parent; Name = name; }

        public Workbook Parent { get; }
        public string Name { get; set; }
        /// <summary>-1 visible, 0 hidden, 2 very hidden (XlSheetVisibility).</summary>
        public int Visible { get; set; } = -1;
        /// <summary>Column width and row height in points where the sheet sets none.</summary>
        public double StandardWidth { get; set; } = 48;
        public double StandardHeight { get; set; } = 15;

        /// <summary>An A1 address such as "B2" or "A1:D4".</summary>
        public Range Range(string address)
        {
            var parts = address.Replace("$", "").Split(':');
            var a = ParseCell(parts[0]);
            var b = parts.Length > 1 ? ParseCell(parts[1]) : a;
            return new Range(this, Math.Min(a.Item1, b.Item1), Math.Min(a.Item2, b.Item2), Math.Max(a.Item1, b.Item1), Math.Max(a.Item2, b.Item2));
        }

        static (int, int) ParseCell(string cell)
        {
            int i = 0, col = 0;
            for (; i < cell.Length && char.IsLetter(cell[i]); i++) col = col * 26 + char.ToUpperInvariant(cell[i]) - 'A' + 1;
            return (int.Parse(cell.Substring(i)), col);
        }

        internal double ColumnWidth(int col) => ColumnWidths.TryGetValue(col, out var w) ? w : StandardWidth;
        internal double RowHeight(int row) => RowHeights.TryGetValue(row, out var h) ? h : StandardHeight;
    }

    public class Font
    {
        public object Name { get; set; } = "Calibri";
        /// <summary>Null when the range mixes sizes.</summary>
        public object Size { get; set; } = 11.0;
    }

    public class Range
    {
        readonly Worksheet sheet;
        readonly int r1, c1, r2, c2;

        internal Range(Worksheet sheet, int r1, int c1, int r2, int c2)
        {
            this.sheet = sheet; this.r1 = r1; this.c1 = c1; this.r2 = r2; this.c2 = c2;
        }

        bool byRows, byColumns;
        public int Count => byRows ? r2 - r1 + 1 : byColumns ? c2 - c1 + 1 : (r2 - r1 + 1) * (c2 - c1 + 1);
        public Range Cells => new Range(sheet, r1, c1, r2, c2);
        public Range Rows => new Range(sheet, r1, c1, r2, c2) { byRows = true };
        public Range Columns => new Range(sheet, r1, c1, r2, c2) { byColumns = true };

        /// <summary>Cells(row, column) relative to this range; Item(n) counts cells row by row.</summary>
        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int r = Convert.ToInt32(RowIndex), c;
                if (ColumnIndex == null)
                {
                    int width = c2 - c1 + 1;
                    c = (r - 1) % width + 1;
                    r = (r - 1) / width + 1;
                }
                else c = Convert.ToInt32(ColumnIndex);
                return new Range(sheet, r1 + r - 1, c1 + c - 1, r1 + r - 1, c1 + c - 1);
            }
        }

        public object Value
        {
            get => sheet.Values.TryGetValue((r1, c1), out var v) ? v : null;
            set { if (value == null) sheet.Values.Remove((r1, c1)); else sheet.Values[(r1, c1)] = value; }
        }

        public double Left => Enumerable.Range(1, c1 - 1).Sum(sheet.ColumnWidth);
        public double Top => Enumerable.Range(1, r1 - 1).Sum(sheet.RowHeight);
        public double Width => Enumerable.Range(c1, c2 - c1 + 1).Sum(sheet.ColumnWidth);
        public double Height => Enumerable.Range(r1, r2 - r1 + 1).Sum(sheet.RowHeight);

        public Range MergeArea
        {
            get
            {
                var m = sheet.Merges.FirstOrDefault(a => r1 >= a[0] && r1 <= a[2] && c1 >= a[1] && c1 <= a[3]);
                return m == null ? new Range(sheet, r1, c1, r1, c1) : new Range(sheet, m[0], m[1], m[2], m[3]);
            }
        }

        public void Merge() => sheet.Merges.Add(new[] { r1, c1, r2, c2 });

        public Font Font
        {
            get
            {
                var fonts = Keys().Select(k => sheet.Fonts.TryGetValue(k, out var f) ? f : new Font()).ToList();
                var sizes = fonts.Select(f => f.Size).Distinct().Count();
                var names = fonts.Select(f => f.Name).Distinct().Count();
                return new Font { Name = names == 1 ? fonts[0].Name : "", Size = sizes == 1 ? fonts[0].Size : null };
            }
        }

        public void Select() => sheet.Parent.Application.Selection = this;

        IEnumerable<(int, int)> Keys()
        {
            for (int r = r1; r <= r2; r++)
                for (int c = c1; c <= c2; c++) yield return (r, c);
        }
    }
}

namespace Microsoft.Office.Core
{
    public enum MsoFileDialogType { msoFileDialogFolderPicker = 4 }
}

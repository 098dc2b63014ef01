// Stand-in for Spire.Xls (not served here): the members that pelrito's clsJFLtoIceXLSX calls,
// written from those callers and handing on to ClosedXML. Sheet indexes are 0-based, rows and
// columns 1-based, as the callers use them.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClosedXML.Excel;

namespace Spire.Xls
{
    public enum HyperLinkType { Url }

    public class Workbook
    {
        private XLWorkbook _book = new XLWorkbook();

        public WorksheetsCollection Worksheets => new WorksheetsCollection(_book);

        public void LoadFromFile(string fileName)
        {
            // Read into memory so the same file can be saved over afterwards.
            _book = new XLWorkbook(new MemoryStream(File.ReadAllBytes(fileName)));
        }

        public void SaveToFile(string fileName)
        {
            _book.SaveAs(fileName);
        }
    }

    public class WorksheetsCollection : IEnumerable<Worksheet>
    {
        private readonly XLWorkbook _book;

        internal WorksheetsCollection(XLWorkbook book) { _book = book; }

        public int Count => _book.Worksheets.Count;

        public Worksheet this[int index] => new Worksheet(_book.Worksheet(index + 1));

        public Worksheet Add(string name)
        {
            return new Worksheet(_book.Worksheets.Add(name));
        }

        public void Clear()
        {
            foreach (var sheet in _book.Worksheets.ToList())
            {
                sheet.Delete();
            }
        }

        public IEnumerator<Worksheet> GetEnumerator()
        {
            return _book.Worksheets.Select(s => new Worksheet(s)).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class Worksheet
    {
        internal readonly IXLWorksheet Sheet;

        internal Worksheet(IXLWorksheet sheet) { Sheet = sheet; }

        public string Name => Sheet.Name;

        /// <summary>The 0-based position of the sheet in the workbook, the index the callers use on Worksheets.</summary>
        public int Index => Sheet.Position - 1;

        public CellRanges Range => new CellRanges(this);

        /// <summary>One range per column of the used area, from column 1.</summary>
        public CellRange[] Columns => Enumerable.Range(1, Sheet.LastColumnUsed()?.ColumnNumber() ?? 0).Select(c => Range[1, c]).ToArray();

        /// <summary>One range per row of the used area, from row 1.</summary>
        public CellRange[] Rows => Enumerable.Range(1, Sheet.LastRowUsed()?.RowNumber() ?? 0).Select(r => Range[r, 1]).ToArray();

        public HyperLinksCollection HyperLinks => new HyperLinksCollection();

        public void AutoFitColumn(int column)
        {
            // Width from the longest text in the column (characters), without font measurement.
            int longest = Sheet.Column(column).CellsUsed().Select(c => c.GetString().Length).DefaultIfEmpty(0).Max();
            Sheet.Column(column).Width = longest + 2;
        }
    }

    public class CellRanges
    {
        private readonly Worksheet _sheet;

        internal CellRanges(Worksheet sheet) { _sheet = sheet; }

        public CellRange this[int row, int column] => new CellRange(_sheet.Sheet.Cell(row, column));
    }

    public class CellRange
    {
        internal readonly IXLCell Cell;

        internal CellRange(IXLCell cell) { Cell = cell; }

        public string Text
        {
            get => Cell.GetString();
            set => Cell.SetValue(value ?? "");
        }

        public CellStyle Style => new CellStyle(Cell);
    }

    public class CellStyle
    {
        private readonly IXLCell _cell;

        internal CellStyle(IXLCell cell) { _cell = cell; }

        public CellFont Font => new CellFont(_cell);
    }

    public class CellFont
    {
        private readonly IXLCell _cell;

        internal CellFont(IXLCell cell) { _cell = cell; }

        public bool IsBold
        {
            set { _cell.Style.Font.Bold = value; }
        }
    }

    public class HyperLinksCollection
    {
        public HyperLink Add(CellRange range)
        {
            return new HyperLink(range.Cell);
        }
    }

    public class HyperLink
    {
        private readonly IXLCell _cell;

        internal HyperLink(IXLCell cell) { _cell = cell; }

        public HyperLinkType Type { get; set; }

        public string TextToDisplay
        {
            set { _cell.SetValue(value ?? ""); }
        }

        public string Address
        {
            set { _cell.Hyperlink = new XLHyperlink(new System.Uri(value, System.UriKind.RelativeOrAbsolute)); }
        }
    }
}

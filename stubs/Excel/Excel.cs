// Stand-in for Excel's interop types (Microsoft.Office.Interop.Excel): no Excel and no COM. Workbooks are real .xlsx
// files, read and written through ClosedXML. Only the members the project's Excel code calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ClosedXML.Excel;

namespace Microsoft.Office.Interop.Excel
{
    public class Application
    {
        public Application() { Workbooks = new Workbooks(); }
        public Workbooks Workbooks { get; private set; }
        /// <summary>Ends the application: open workbooks are closed without saving.</summary>
        public void Quit() { Workbooks.Close(); }
    }

    public class Workbooks
    {
        readonly List<Workbook> m_open = new List<Workbook>();
        /// <summary>Loads the workbook file (a missing file throws FileNotFoundException).</summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null)
        {
            string path = Path.GetFullPath(Filename);
            if (!File.Exists(path)) throw new FileNotFoundException("The workbook '" + path + "' could not be found.", path);
            return Keep(new Workbook(new XLWorkbook(path), path));
        }
        /// <summary>A new workbook with one worksheet, Sheet1, not yet saved to a file.</summary>
        public Workbook Add()
        {
            XLWorkbook book = new XLWorkbook();
            book.AddWorksheet("Sheet1");
            return Keep(new Workbook(book, null));
        }
        Workbook Keep(Workbook wb) { m_open.Add(wb); return wb; }
        /// <summary>Closes every open workbook; unsaved changes are dropped.</summary>
        public void Close()
        {
            foreach (Workbook wb in m_open) wb.m_book.Dispose();
            m_open.Clear();
        }
    }

    public class Workbook
    {
        internal readonly XLWorkbook m_book;
        string m_path;
        internal Workbook(XLWorkbook book, string path) { m_book = book; m_path = path; }
        public Sheets Worksheets { get { return new Sheets(this); } }
        public void Save() { m_book.SaveAs(m_path); }
        public void SaveAs(object Filename)
        {
            m_path = Path.GetFullPath((string)Filename);
            Save();
        }
    }

    public class Sheets : IEnumerable
    {
        readonly Workbook m_wb;
        internal Sheets(Workbook wb) { m_wb = wb; }
        /// <summary>Adds an empty worksheet named SheetN (the first free N) at the end.</summary>
        public Worksheet Add()
        {
            int n = m_wb.m_book.Worksheets.Count + 1;
            while (m_wb.m_book.Worksheets.Contains("Sheet" + n)) n++;
            return new Worksheet(m_wb.m_book.AddWorksheet("Sheet" + n));
        }
        public IEnumerator GetEnumerator() { return m_wb.m_book.Worksheets.Select(s => new Worksheet(s)).GetEnumerator(); }
    }

    public class Worksheet
    {
        readonly IXLWorksheet m_ws;
        internal Worksheet(IXLWorksheet ws) { m_ws = ws; }
        public string Name { get { return m_ws.Name; } set { m_ws.Name = value; } }
        /// <summary>Every cell of the sheet.</summary>
        public Range Cells { get { return new Range(m_ws, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber); } }
        /// <summary>From A1 to the last cell holding a value (A1 alone on an empty sheet).</summary>
        public Range UsedRange
        {
            get
            {
                IXLRange r = m_ws.RangeUsed(XLCellsUsedOptions.Contents);
                return r == null ? new Range(m_ws, 1, 1, 1, 1)
                    : new Range(m_ws, 1, 1, r.LastRow().RowNumber(), r.LastColumn().ColumnNumber());
            }
        }
    }

    /// <summary>A block of cells (rows r1..r2, columns c1..c2). Rows and Columns count its rows and columns.</summary>
    public class Range
    {
        enum Unit { Cells, Rows, Columns }
        readonly IXLWorksheet m_ws;
        readonly int m_r1, m_c1, m_r2, m_c2;
        readonly Unit m_unit;
        internal Range(IXLWorksheet ws, int r1, int c1, int r2, int c2) : this(ws, r1, c1, r2, c2, Unit.Cells) { }
        Range(IXLWorksheet ws, int r1, int c1, int r2, int c2, Unit unit) { m_ws = ws; m_r1 = r1; m_c1 = c1; m_r2 = r2; m_c2 = c2; m_unit = unit; }

        /// <summary>The cell at 1-based row and column within this range.</summary>
        public Range this[object RowIndex, object ColumnIndex]
        {
            get
            {
                int r = m_r1 + Convert.ToInt32(RowIndex) - 1, c = m_c1 + Convert.ToInt32(ColumnIndex) - 1;
                return new Range(m_ws, r, c, r, c);
            }
        }
        public Range Rows { get { return new Range(m_ws, m_r1, m_c1, m_r2, m_c2, Unit.Rows); } }
        public Range Columns { get { return new Range(m_ws, m_r1, m_c1, m_r2, m_c2, Unit.Columns); } }
        public int Count
        {
            get
            {
                int rows = m_r2 - m_r1 + 1, cols = m_c2 - m_c1 + 1;
                return m_unit == Unit.Rows ? rows : m_unit == Unit.Columns ? cols : rows * cols;
            }
        }

        /// <summary>The first cell's value: null when blank, a double for numbers and dates, else text or a boolean.
        /// Set: text that reads as a number is stored as a number, as Excel does with typed input.</summary>
        public object Value2
        {
            get
            {
                XLCellValue v = m_ws.Cell(m_r1, m_c1).Value;
                switch (v.Type)
                {
                    case XLDataType.Blank: return null;
                    case XLDataType.Boolean: return v.GetBoolean();
                    case XLDataType.Number: return v.GetNumber();
                    case XLDataType.DateTime: return v.GetDateTime().ToOADate();
                    case XLDataType.TimeSpan: return v.GetTimeSpan().TotalDays;
                    default: return v.ToString(CultureInfo.InvariantCulture);
                }
            }
            set
            {
                double d;
                XLCellValue v;
                if (value == null || value is DBNull) v = Blank.Value;
                else if (value is bool) v = (bool)value;
                else if (value is DateTime) v = (DateTime)value;
                else if (value is string && !double.TryParse((string)value, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) v = (string)value;
                else v = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                m_ws.Range(m_r1, m_c1, m_r2, m_c2).Value = v;
            }
        }

        /// <summary>Empties the cells: values and formats.</summary>
        public object Clear()
        {
            m_ws.Range(m_r1, m_c1, m_r2, m_c2).Clear();
            return true;
        }
    }
}

// Excel: a plain stand-in of Microsoft Excel's application object for part 003, not Excel itself.
// Mono's CreateObject("Excel.Application") finds the Application class below by its ProgId when
// Excel.dll lies in the application folder. It offers only the members that the wrappers call;
// workbooks live in memory as ClosedXML workbooks, which also read and write the .xlsx files.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ClosedXML.Excel;

namespace Excel
{
    /// <summary>The application: its open workbooks; Quit closes them without saving.</summary>
    [ProgId("Excel.Application")]
    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks();
        }

        public Workbooks Workbooks { get; private set; }

        public void Quit()
        {
            Workbooks.Close();
        }
    }

    /// <summary>Open workbooks, indexed from 1.</summary>
    public class Workbooks
    {
        internal readonly List<Workbook> List = new List<Workbook>();
        int m_Created;

        internal Workbooks()
        {
        }

        public int Count
        {
            get { return List.Count; }
        }

        public Workbook this[int index]
        {
            get { return List[index - 1]; }
        }

        /// <summary>A new workbook named BookN with one sheet, Sheet1.</summary>
        public Workbook Add()
        {
            XLWorkbook book = new XLWorkbook();
            book.Worksheets.Add("Sheet1").SetTabActive();
            return Opened(new Workbook(this, book, "Book" + (++m_Created), null));
        }

        /// <summary>Reads an .xlsx file; fails when it is missing or not a workbook.</summary>
        public Workbook Open(string filename)
        {
            string path = Path.GetFullPath(filename);
            return Opened(new Workbook(this, new XLWorkbook(path), Path.GetFileName(path), path));
        }

        /// <summary>Closes every workbook without saving.</summary>
        public void Close()
        {
            foreach (Workbook wb in List.ToArray()) wb.Close(false);
        }

        Workbook Opened(Workbook wb)
        {
            List.Add(wb);
            return wb;
        }
    }

    /// <summary>One workbook and the file it was read from or saved to.</summary>
    public class Workbook
    {
        readonly Workbooks m_Workbooks;
        internal readonly XLWorkbook Book;
        string m_Path;

        internal Workbook(Workbooks workbooks, XLWorkbook book, string name, string path)
        {
            m_Workbooks = workbooks;
            Book = book;
            Name = name;
            m_Path = path;
            Worksheets = new Worksheets(book);
        }

        /// <summary>Read-only, as in Excel: SaveAs changes it.</summary>
        public string Name { get; private set; }

        public Worksheets Worksheets { get; private set; }

        /// <summary>Saves to the workbook's file, or to Name.xlsx in the current folder when it has none.</summary>
        public void Save()
        {
            SaveAs(m_Path ?? Name + ".xlsx");
        }

        public void SaveAs(string filename)
        {
            m_Path = Path.GetFullPath(filename);
            Book.SaveAs(m_Path);
            Name = Path.GetFileName(m_Path);
        }

        /// <summary>False (or nothing) discards changes; True saves to filename, or else to the workbook's file.</summary>
        public void Close(bool saveChanges = false, string filename = null)
        {
            if (saveChanges)
            {
                if (filename != null) SaveAs(filename);
                else Save();
            }
            m_Workbooks.List.Remove(this);
            Book.Dispose();
        }
    }

    /// <summary>The sheets of a workbook, indexed from 1.</summary>
    public class Worksheets
    {
        readonly XLWorkbook m_Book;

        internal Worksheets(XLWorkbook book)
        {
            m_Book = book;
        }

        public int Count
        {
            get { return m_Book.Worksheets.Count; }
        }

        public Worksheet this[int index]
        {
            get { return new Worksheet(m_Book.Worksheet(index)); }
        }

        /// <summary>As in Excel, the new sheet goes before the active sheet and becomes active.</summary>
        public Worksheet Add()
        {
            IXLWorksheet active = m_Book.Worksheets.FirstOrDefault(w => w.TabActive) ?? m_Book.Worksheets.FirstOrDefault();
            int n = Count + 1;
            while (m_Book.Worksheets.Contains("Sheet" + n)) n++;
            IXLWorksheet ws = m_Book.Worksheets.Add("Sheet" + n, active == null ? 1 : active.Position);
            foreach (IXLWorksheet w in m_Book.Worksheets) w.TabActive = false;
            ws.SetTabActive();
            return new Worksheet(ws);
        }
    }

    public class Worksheet
    {
        readonly IXLWorksheet m_Sheet;

        internal Worksheet(IXLWorksheet sheet)
        {
            m_Sheet = sheet;
        }

        /// <summary>ClosedXML refuses duplicate, too long and badly formed names, as Excel does.</summary>
        public string Name
        {
            get { return m_Sheet.Name; }
            set { m_Sheet.Name = value; }
        }

        public Range Columns
        {
            get { return new Range(WholeSheet(), RangeCount.Columns); }
        }

        public Range Rows
        {
            get { return new Range(WholeSheet(), RangeCount.Rows); }
        }

        /// <summary>From the first to the last cell with contents; A1 on an empty sheet.</summary>
        public Range UsedRange
        {
            get { return new Range(m_Sheet.RangeUsed() ?? m_Sheet.Range("A1"), RangeCount.Cells); }
        }

        /// <summary>cell1 is a cell ("C4") or an area ("B2:F15"); with cell2, the rectangle of both corners.</summary>
        public Range Range(string cell1, string cell2 = null)
        {
            return new Range(cell2 == null ? m_Sheet.Range(cell1) : m_Sheet.Range(cell1, cell2), RangeCount.Cells);
        }

        public void Delete()
        {
            m_Sheet.Delete();
        }

        IXLRange WholeSheet()
        {
            return m_Sheet.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber);
        }
    }

    /// <summary>What Count counts: a range taken from Columns or Rows counts those.</summary>
    public enum RangeCount
    {
        Cells,
        Columns,
        Rows
    }

    /// <summary>A rectangle of cells. Several cells read as a 2-D array with lower bounds 1.</summary>
    public class Range
    {
        readonly IXLRange m_Range;
        readonly RangeCount m_Counts;

        internal Range(IXLRange range, RangeCount counts)
        {
            m_Range = range;
            m_Counts = counts;
        }

        /// <summary>Dates come as DateTime.</summary>
        public object Value
        {
            get { return Read(c => ToObject(c.Value, false)); }
            set { Write(value); }
        }

        /// <summary>Like Value, but dates and times come as Double.</summary>
        public object Value2
        {
            get { return Read(c => ToObject(c.Value, true)); }
            set { Write(value); }
        }

        /// <summary>The formula with its "=", or else the constant as text ("" for an empty cell).</summary>
        public object Formula
        {
            get { return Read(c => c.HasFormula ? "=" + c.FormulaA1 : c.Value.ToString(CultureInfo.InvariantCulture)); }
            set { Write(value); }
        }

        public Range Columns
        {
            get { return new Range(m_Range, RangeCount.Columns); }
        }

        public Range Rows
        {
            get { return new Range(m_Range, RangeCount.Rows); }
        }

        public int Count
        {
            get
            {
                if (m_Counts == RangeCount.Columns) return m_Range.ColumnCount();
                if (m_Counts == RangeCount.Rows) return m_Range.RowCount();
                return m_Range.RowCount() * m_Range.ColumnCount();
            }
        }

        /// <summary>Same top-left cell; a missing column count keeps the columns.</summary>
        public Range Resize(int rowSize, int columnSize = 0)
        {
            IXLCell first = m_Range.FirstCell();
            int columns = columnSize > 0 ? columnSize : m_Range.ColumnCount();
            IXLRange range = m_Range.Worksheet.Range(first.Address.RowNumber, first.Address.ColumnNumber,
                first.Address.RowNumber + rowSize - 1, first.Address.ColumnNumber + columns - 1);
            return new Range(range, m_Counts);
        }

        object Read(Func<IXLCell, object> read)
        {
            int rows = m_Range.RowCount(), columns = m_Range.ColumnCount();
            if (rows == 1 && columns == 1) return read(m_Range.FirstCell());
            Array ret = Array.CreateInstance(typeof(object), new int[] { rows, columns }, new int[] { 1, 1 });
            for (int r = 1; r <= rows; r++)
                for (int c = 1; c <= columns; c++)
                    ret.SetValue(read(m_Range.Cell(r, c)), r, c);
            return ret;
        }

        /// <summary>A 2-D array goes cell by cell in the range's shape; anything else goes to every cell.</summary>
        void Write(object value)
        {
            Array arr = value as Array;
            for (int r = 1; r <= m_Range.RowCount(); r++)
                for (int c = 1; c <= m_Range.ColumnCount(); c++)
                {
                    if (arr == null || arr.Rank != 2) SetCell(m_Range.Cell(r, c), value);
                    else if (r <= arr.GetLength(0) && c <= arr.GetLength(1))
                        SetCell(m_Range.Cell(r, c), arr.GetValue(arr.GetLowerBound(0) + r - 1, arr.GetLowerBound(1) + c - 1));
                }
        }

        /// <summary>Text that starts with "=" becomes a formula, as in Excel.</summary>
        static void SetCell(IXLCell cell, object value)
        {
            string text = value as string;
            if (text != null && text.StartsWith("=")) cell.FormulaA1 = text.Substring(1);
            else cell.Value = XLCellValue.FromObject(value);
        }

        static object ToObject(XLCellValue v, bool datesAsNumbers)
        {
            switch (v.Type)
            {
                case XLDataType.Blank: return null;
                case XLDataType.Boolean: return v.GetBoolean();
                case XLDataType.Number: return v.GetNumber();
                case XLDataType.Text: return v.GetText();
                case XLDataType.DateTime: return datesAsNumbers ? (object)v.GetUnifiedNumber() : v.GetDateTime();
                case XLDataType.TimeSpan: return v.GetUnifiedNumber();
                default: return v.ToString();
            }
        }
    }
}

// Stand-in for the ComponentOne Excel library (C1.C1Excel): the members part 002 calls, handing
// on to NPOI for reading .xls and .xlsx workbooks (texts, values and top borders as in the file).
using System;
using System.Collections.Generic;
using System.IO;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace C1.C1Excel
{
    /// <summary>Only None is compared against; other line styles keep NPOI's BorderStyle number.</summary>
    public enum XLLineStyleEnum { None }

    public class C1XLBook
    {
        public XLSheetCollection Sheets { get; } = new XLSheetCollection();

        public void Load(string fileName)
        {
            IWorkbook wb;
            using (var fs = File.OpenRead(fileName)) wb = WorkbookFactory.Create(fs);
            Sheets.Items.Clear();
            for (int i = 0; i < wb.NumberOfSheets; i++) Sheets.Items.Add(new XLSheet(wb.GetSheetAt(i)));
        }
    }

    public class XLSheetCollection
    {
        internal readonly List<XLSheet> Items = new List<XLSheet>();
        public int Count => Items.Count;
        public XLSheet this[int index] => Items[index];
        public XLSheet this[string name] => Items.Find(s => s.Name == name);
    }

    public class XLSheet
    {
        readonly ISheet sheet;
        internal XLSheet(ISheet s) { sheet = s; Rows = new XLRowCollection { Count = s.PhysicalNumberOfRows == 0 ? 0 : s.LastRowNum + 1 }; }
        public string Name => sheet.SheetName;
        public XLRowCollection Rows { get; }

        /// <summary>0-based; like the original, never Nothing: a cell outside the file reads empty and grows Rows.Count.</summary>
        public XLCell this[int row, int col]
        {
            get
            {
                if (row >= Rows.Count) Rows.Count = row + 1;
                return new XLCell(sheet.GetRow(row)?.GetCell(col));
            }
        }
    }

    public class XLRowCollection { public int Count { get; internal set; } }

    public class XLCell
    {
        static readonly DataFormatter formatter = new DataFormatter();
        readonly ICell cell;
        internal XLCell(ICell c) { cell = c; }

        /// <summary>Number (double), string, DateTime or bool as in the file; Nothing for an empty cell.</summary>
        public object Value
        {
            get
            {
                if (cell == null) return null;
                var type = cell.CellType == CellType.Formula ? cell.CachedFormulaResultType : cell.CellType;
                switch (type)
                {
                    case CellType.Numeric: return DateUtil.IsCellDateFormatted(cell) ? (object)cell.DateCellValue : cell.NumericCellValue;
                    case CellType.String: return cell.StringCellValue;
                    case CellType.Boolean: return cell.BooleanCellValue;
                    default: return null;
                }
            }
        }

        /// <summary>The cell's text as Excel shows it ("" for an empty cell).</summary>
        public string Text
        {
            get
            {
                if (cell == null) return "";
                if (cell.CellType != CellType.Formula) return formatter.FormatCellValue(cell);
                var v = Value;
                if (v is double d) return formatter.FormatRawCellContents(d, cell.CellStyle.DataFormat, cell.CellStyle.GetDataFormatString());
                return v is bool b ? (b ? "TRUE" : "FALSE") : Convert.ToString(v);
            }
        }

        /// <summary>Nothing for a cell with no style of its own.</summary>
        public XLStyle Style => cell == null || cell.CellStyle.Index == 0 ? null : new XLStyle(cell.CellStyle);
    }

    public class XLStyle
    {
        internal XLStyle(ICellStyle s)
        {
            // .xlsx: the border the file gives the cell, also where its format lacks applyBorder (NPOI then reports none).
            if (s is XSSFCellStyle x) x.GetCoreXf().applyBorder = true;
            BorderTop = (XLLineStyleEnum)(int)s.BorderTop;
        }
        public XLLineStyleEnum BorderTop { get; }
    }
}

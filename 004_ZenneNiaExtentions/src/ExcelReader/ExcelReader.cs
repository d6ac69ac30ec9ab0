/*
 * Opens an .xlsx file through ClosedXML and wraps it in a chain of small read-only wrappers: the
 * pack holds the workbook, the workbook its worksheets, a worksheet its used range and cells, and
 * a cell its shown text and number format. Commands.OpenExcel is the entry point, and every other
 * wrapper is reached from its result. Each worksheet indexer or Cells access builds a new wrapper
 * over the ClosedXML object, so nothing is cached between calls.
 */
using System;
using System.Globalization;
using System.IO;
using ClosedXML.Excel;
using ExcelNumberFormat;

namespace ZenneNia.ExcelReader
{
    /// <summary>Reads .xlsx workbooks (through ClosedXML): worksheets, their used range, cells' shown text and number format.</summary>
    public static class Commands
    {
        /// <summary>The workbook in the file, or null when it can't be read. A file open in Excel is read too.</summary>
        public static EReaderPack OpenExcel(string path)
        {
            // Any failure to open or parse, such as a missing path, no read access or content that
            // is not a workbook, gives null instead of an exception, so callers must check for
            // null.
            try
            {
                // FileShare.ReadWrite lets the file open while another process holds it for
                // writing. The stream is disposed when the return leaves the using block, so the
                // workbook is built before then.
                using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    return new EReaderPack(new XLWorkbook(stream));
            }
            catch (Exception)
            {
                return null;
            }
        }
    }

    public class EReaderPack
    {
        internal EReaderPack(XLWorkbook workbook)
        {
            Workbook = new EReaderWorkbook(workbook);
        }

        public EReaderWorkbook Workbook { get; }
    }

    public class EReaderWorkbook
    {
        internal EReaderWorkbook(XLWorkbook workbook)
        {
            Worksheets = new EReaderWorksheets(workbook);
        }

        public EReaderWorksheets Worksheets { get; }
    }

    public class EReaderWorksheets
    {
        private readonly XLWorkbook workbook;

        internal EReaderWorksheets(XLWorkbook workbook)
        {
            this.workbook = workbook;
        }

        /// <summary>The worksheet at a position counted from 1.</summary>
        public EReaderWsheet this[int position] => new EReaderWsheet(workbook.Worksheet(position));
    }

    public class EReaderWsheet
    {
        private readonly IXLWorksheet sheet;

        internal EReaderWsheet(IXLWorksheet sheet)
        {
            this.sheet = sheet;
        }

        /// <summary>The used range, from its first to its last used cell; null for an empty sheet.</summary>
        public EReaderAddress Dimension
        {
            get
            {
                // RangeUsed gives null for a sheet with no used cells, which is why Dimension can
                // be null.
                IXLRange used = sheet.RangeUsed();
                if (used == null)
                    return null;
                // Rows and columns are counted from 1. For example, cells used from B2 to D10 give
                // Start (2, 2) and End (10, 4).
                return new EReaderAddress(
                    new EReaderCellAddress(used.RangeAddress.FirstAddress.RowNumber, used.RangeAddress.FirstAddress.ColumnNumber),
                    new EReaderCellAddress(used.RangeAddress.LastAddress.RowNumber, used.RangeAddress.LastAddress.ColumnNumber));
            }
        }

        public EReaderCells Cells => new EReaderCells(sheet);
    }

    public class EReaderAddress
    {
        internal EReaderAddress(EReaderCellAddress start, EReaderCellAddress end)
        {
            Start = start;
            End = end;
        }

        public EReaderCellAddress Start { get; }
        public EReaderCellAddress End { get; }
    }

    public class EReaderCellAddress
    {
        internal EReaderCellAddress(int row, int column)
        {
            Row = row;
            Column = column;
        }

        public int Row { get; }
        public int Column { get; }
    }

    public class EReaderCells
    {
        private readonly IXLWorksheet sheet;

        internal EReaderCells(IXLWorksheet sheet)
        {
            this.sheet = sheet;
        }

        /// <summary>
        /// Row and column are counted from 1.
        /// </summary>
        public EReaderRange this[int row, int column] => new EReaderRange(sheet.Cell(row, column));
    }

    public class EReaderRange
    {
        private readonly IXLCell cell;

        internal EReaderRange(IXLCell cell)
        {
            this.cell = cell;
            // The style captures the format code once, at construction, while Text reads it again
            // on each call.
            Style = new EReaderStyle(cell.Style.NumberFormat.Format);
        }

        /// <summary>The cell's value as Excel shows it: numbers in the cell's number format.</summary>
        public string Text
        {
            get
            {
                string format = cell.Style.NumberFormat.Format;
                // A number with a format code is formatted by ExcelNumberFormat in the current
                // culture; for example, 1234.5 with "0.00" gives "1234.50" in an English culture.
                // Text cells, and cells with an empty format code, use ClosedXML's own formatted
                // string.
                if (cell.DataType == XLDataType.Number && !string.IsNullOrEmpty(format))
                    return new NumberFormat(format).Format(cell.GetDouble(), CultureInfo.CurrentCulture);
                return cell.GetFormattedString();
            }
        }

        public EReaderStyle Style { get; }
    }

    public class EReaderStyle
    {
        internal EReaderStyle(string numberFormat)
        {
            Numberformat = new EReaderNumberFormat(numberFormat);
        }

        public EReaderNumberFormat Numberformat { get; }
    }

    public class EReaderNumberFormat
    {
        internal EReaderNumberFormat(string format)
        {
            Format = format;
        }

        /// <summary>The number format code, e.g. "0.00"; empty for a built-in format.</summary>
        public string Format { get; }
    }
}

// Stand-in for Excel-DNA's value types: ExcelReference, ExcelError, ExcelEmpty, ExcelMissing.
using Microsoft.Office.Interop.Excel;

namespace ExcelDna.Integration
{
    /// <summary>Excel's error values, numbered as Excel-DNA numbers them.</summary>
    public enum ExcelError
    {
        ExcelErrorNull = 0,
        ExcelErrorDiv0 = 7,
        ExcelErrorValue = 15,
        ExcelErrorRef = 23,
        ExcelErrorName = 29,
        ExcelErrorNum = 36,
        ExcelErrorNA = 42,
        ExcelErrorGettingData = 43
    }

    public sealed class ExcelEmpty
    {
        public static readonly ExcelEmpty Value = new ExcelEmpty();
        private ExcelEmpty() { }
    }

    public sealed class ExcelMissing
    {
        public static readonly ExcelMissing Value = new ExcelMissing();
        private ExcelMissing() { }
    }

    /// <summary>A block of cells of one sheet; rows and columns are 0-based as in Excel-DNA.</summary>
    public class ExcelReference
    {
        public ExcelReference(int rowFirst, int rowLast, int columnFirst, int columnLast, Worksheet sheet)
        {
            RowFirst = rowFirst; RowLast = rowLast; ColumnFirst = columnFirst; ColumnLast = columnLast; Sheet = sheet;
        }

        public int RowFirst { get; }
        public int RowLast { get; }
        public int ColumnFirst { get; }
        public int ColumnLast { get; }
        /// <summary>The Excel stand-in's sheet (Excel-DNA keeps a sheet id instead).</summary>
        public Worksheet Sheet { get; }

        internal Range Range =>
            Sheet.get_Range(Sheet.get_Cells(RowFirst + 1, ColumnFirst + 1), Sheet.get_Cells(RowLast + 1, ColumnLast + 1));
    }
}

// Stand-in for Excel-DNA's XlCall and ExcelDnaUtil: the few C API calls the add-in makes, answered
// from the Excel stand-in's running Application.
using System;
using Microsoft.Office.Interop.Excel;

namespace ExcelDna.Integration
{
    public static class ExcelDnaUtil
    {
        /// <summary>The Excel stand-in's running Application.</summary>
        public static object Application => Microsoft.Office.Interop.Excel.Application.Running;
    }

    public static class XlCall
    {
        public const int xlfCaller = 89;
        public const int xlfReftext = 146;
        public const int xlCoerce = 0x4000 | 2;
        public const int xlSheetNm = 0x4000 | 5;

        /// <summary>
        /// xlfCaller: the cell being computed, as an ExcelReference; xlSheetNm: "[Book.xlsx]Sheet" of a
        /// reference; xlCoerce: the values of a reference (a scalar, or a 0-based object[,]); xlfReftext:
        /// the A1 address of a reference with its book and sheet, "[Book.xlsx]Sheet!$A$1:$B$3" (A1 style only).
        /// </summary>
        public static object Excel(int xlFunction, params object[] parameters)
        {
            var app = Microsoft.Office.Interop.Excel.Application.Running;
            switch (xlFunction)
            {
                case xlfCaller:
                    var c = app.Caller as Range;
                    if (c == null) return ExcelError.ExcelErrorRef;
                    return new ExcelReference(c.Row - 1, c.Row - 1, c.Column - 1, c.Column - 1, c.Worksheet);
                case xlSheetNm:
                    var sheet = ((ExcelReference)parameters[0]).Sheet;
                    return "[" + sheet.Parent.Name + "]" + sheet.Name;
                case xlfReftext:
                    return ((ExcelReference)parameters[0]).Range.get_Address(true, true, XlReferenceStyle.xlA1, true);
                case xlCoerce:
                    return app.ToDna(((ExcelReference)parameters[0]).Range.Value2);
                default:
                    throw new NotSupportedException("XlCall " + xlFunction + " is not in the stand-in");
            }
        }
    }
}

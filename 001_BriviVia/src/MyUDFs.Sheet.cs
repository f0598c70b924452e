/*
 * Excel worksheet functions, registered through Excel-DNA, that return the calling cell's sheet
 * name, look up a value by two keys, return a named range's contents, and sum or count cells by
 * fill colour. The lookup works on the values passed in and compares them as text through
 * SafeString. GetNamerange and the colour functions use the Excel object model by late binding
 * instead: AsAddress turns a reference into address text and GetComProperty reads each property.
 * Every public function catches exceptions and returns a fallback value.
 */
using System;
using ExcelDna.Integration;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.InteropServices;

namespace BriviVia
{
    public static partial class MyUDFs
    {
        /// <summary>
        /// From a worksheet cell the caller is an ExcelReference, and xlSheetNm returns its sheet
        /// name with the workbook in brackets, so "[Book1.xlsx]Data" is cut down to "Data".
        /// </summary>
        [ExcelFunction(Description = "Tên sheet chứa công thức")]
        public static string MyCurrentSheet()
        {
            try
            {
                object caller = XlCall.Excel(XlCall.xlfCaller);

                if (caller is ExcelReference callerRef)
                {
                    object sheetName = XlCall.Excel(XlCall.xlSheetNm, callerRef);
                    if (sheetName != null)
                        return ParseSheetName(sheetName.ToString());
                }
                else if (caller is string)
                {
                    return ParseSheetName(caller.ToString());
                }

                return "Không xác định";
            }
            catch (Exception ex)
            {
                return "Lỗi: " + ex.Message;
            }
        }
        /// <summary>
        /// Drops everything up to the last "]" and then everything from the first "!" on, so
        /// "[Book1.xlsx]Data!$A$1" becomes "Data!$A$1" and then "Data". Text with neither mark
        /// comes back unchanged.
        /// </summary>
        private static string ParseSheetName(string fullRef)
        {
            try
            {
                string result = fullRef;

                // Nếu có dấu ]
                if (result.Contains("]"))
                {
                    result = result.Substring(result.LastIndexOf("]") + 1);
                }

                // Nếu có dấu !
                if (result.Contains("!"))
                {
                    result = result.Split('!')[0];
                }

                return result;
            }
            catch
            {
                return fullRef;
            }
        }
        /// <summary>
        /// The first column holds the row keys. The search takes the first row whose key matches
        /// cellA, then the first cell in that row matching cellB, and returns the cell to its
        /// right; matching trims and ignores case. For example, the row "Item1 | Qty | 5 | Price |
        /// 7" with cellA "item1" and cellB "price" gives 7. A miss, a match in the last column, or
        /// an empty neighbour gives 0, and an exception gives #VALUE!.
        /// </summary>
        [ExcelFunction(Description = "Tìm giá trị ở ô bên phải cellB, trong hàng có cellA.")]
        public static object FindColumnValue(
            [ExcelArgument(Description = "Vùng cần tìm")] object dataRange,
            [ExcelArgument(Description = "Giá trị A")] string cellA,
            [ExcelArgument(Description = "Giá trị B")] string cellB)
        {
            try
            {
                object[,] arr;

                // These branches bring a reference, an array or a single value to one 2D array, so
                // the search below runs the same way on each. A single value becomes a 1x1 array.
                if (dataRange is ExcelReference xref)
                {
                    arr = (object[,])XlCall.Excel(XlCall.xlCoerce, xref);
                }
                else if (dataRange is object[,] arr2)
                {
                    arr = arr2;
                }
                else
                {
                    arr = new object[1, 1];
                    arr[0, 0] = dataRange;
                }

                // The bounds are read from the array instead of being assumed to start at 0.
                int rowStart = arr.GetLowerBound(0);
                int rowEnd = arr.GetUpperBound(0);
                int colStart = arr.GetLowerBound(1);
                int colEnd = arr.GetUpperBound(1);

                // ==== Tìm dòng có cellA ====
                int rowA = -1;
                for (int r = rowStart; r <= rowEnd; r++)
                {
                    if (SafeString(arr[r, colStart]).Equals(cellA.Trim(), StringComparison.OrdinalIgnoreCase))
                    {
                        rowA = r;
                        break;
                    }
                }

                if (rowA == -1) return 0;

                // ==== Tìm cột có cellB ====
                int colB = -1;
                // The search starts at colStart, so when cellA and cellB are equal, the key cell
                // itself matches and the second column is returned.
                for (int c = colStart; c <= colEnd; c++)
                {
                    if (SafeString(arr[rowA, c]).Equals(cellB.Trim(), StringComparison.OrdinalIgnoreCase))
                    {
                        colB = c;
                        break;
                    }
                }

                if (colB == -1) return 0;

                // ==== Ô ngay bên phải ====
                if (colB + 1 <= colEnd)
                {
                    // Reached only when a column exists right of colB.
                    object result = arr[rowA, colB + 1];
                    if (IsEmptyOrError(result))
                        return 0;

                    return result;
                }

                return 0;
            }
            catch
            {
                return ExcelError.ExcelErrorValue;
            }
        }
        /// <summary>
        /// Gives trimmed text for comparison, and null, DBNull, Excel errors and COM objects become
        /// "". A numeric 5 reads as "5", so it matches a key typed as "5". A value with no string
        /// conversion fails inside the inner try and also reads as "".
        /// </summary>
        private static string SafeString(object value)
        {
            try
            {
                if (value == null) return "";
                if (value is DBNull) return "";
                if (value is ExcelError) return "";
                if (Marshal.IsComObject(value)) return "";

                string s = "";
                try
                {
                    s = Conversions.ToString(value);
                }
                catch
                {
                    return "";
                }

                return s.Trim();
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Because SafeString trims, text made only of spaces counts as empty here. Numeric zero
        /// does not, so a real 0 is returned as a value.
        /// </summary>
        private static bool IsEmptyOrError(object value)
        {
            if (value == null) return true;
            if (value is DBNull) return true;
            if (value is ExcelError) return true;
            if (SafeString(value) == "") return true;

            return false;
        }
        /// <summary>
        /// Reads Application.Range(nameRange).Value2, so the argument can be a defined name or any
        /// address that Range accepts. A multi-cell result is cast to a 2D array, a single cell is
        /// wrapped in a 1x1 array, and a failure such as an unknown name returns the message in a
        /// 1x1 array.
        /// </summary>
        [ExcelFunction(Description = "Trả về toàn bộ vùng dữ liệu của một Name Range")]
        public static object[,] GetNamerange(string nameRange)
        {
            try
            {
                object app = ExcelDnaUtil.Application;

                object rng = app.GetType().InvokeMember("Range",
                    System.Reflection.BindingFlags.GetProperty,
                    null, app, new object[] { nameRange });
                object values = rng.GetType().InvokeMember("Value2",
                    System.Reflection.BindingFlags.GetProperty,
                    null, rng, null);

                if (values is Array)
                {
                    return (object[,])values;
                }
                else
                {
                    return new object[,] { { values } };
                }
            }
            catch
            {
                return new object[,] { { "Name range không tồn tại" } };
            }
        }
        /// <summary>
        /// Adds the numeric values of the cells in rng whose Interior.Color equals colorCell's. A
        /// single cell's Value2 is not an array, so the 1x1 fallback makes the loop visit that one
        /// cell. Any exception makes the result 0.
        /// </summary>
        [ExcelFunction(Description = "Tính tổng của các ô theo màu")]
        public static double SUMCOLOR(
            [ExcelArgument(Description = "Vùng tính tổng", AllowReference = true)] object rng,
            [ExcelArgument(Description = "Màu được chọn để tính", AllowReference = true)] object colorCell)
        {
            try
            {
                object app = ExcelDnaUtil.Application;

                double sum = 0;
                // rng is a reference or an address as text, like COUNTCOLOR's; the sizes come from the range it names.
                object target = GetComProperty(app, "Range", AsAddress(rng));
                object[,] values = GetComProperty(target, "Value2") as object[,] ?? new object[1, 1];

                // Lấy màu của ô được chọn
                object colorRange = GetComProperty(app, "Range", AsAddress(colorCell));
                int color = Conversions.ToInteger(GetComProperty(GetComProperty(colorRange, "Interior"), "Color"));

                // Duyệt vùng tính tổng
                int rowCount = values.GetLength(0);
                int colCount = values.GetLength(1);

                // Cells(r, c) counts from 1 at the range's top-left cell, so r and c run from 1 up
                // to the range's size.
                for (int r = 1; r <= rowCount; r++)
                {
                    for (int c = 1; c <= colCount; c++)
                    {
                        object cell = GetComProperty(target, "Cells", r, c);
                        object cellColor = GetComProperty(GetComProperty(cell, "Interior"), "Color");

                        if (Operators.ConditionalCompareObjectEqual(cellColor, color, false))
                        {
                            object val = GetComProperty(cell, "Value");

                            // IsNumeric also accepts text that parses as a number, so a cell
                            // holding the text "12" adds 12.
                            if (Information.IsNumeric(val))
                                sum += Conversions.ToDouble(val);
                        }
                    }
                }

                return sum;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Counts every cell of rng, empty or not, whose fill colour equals colorCell's, by
        /// enumerating the range's Cells collection.
        /// </summary>
        [ExcelFunction(Description = "Đếm số ô theo màu nền")]
        public static int COUNTCOLOR(
            [ExcelArgument(Description = "Vùng cần đếm", AllowReference = true)] object rng,
            [ExcelArgument(Description = "Màu được chọn để tính", AllowReference = true)] object colorCell)
        {
            try
            {
                object app = ExcelDnaUtil.Application;

                int count = 0;

                object rngTarget = GetComProperty(app, "Range", AsAddress(rng));
                object colorRange = GetComProperty(app, "Range", AsAddress(colorCell));
                object color = GetComProperty(GetComProperty(colorRange, "Interior"), "Color");

                // Duyệt toàn bộ ô trong vùng
                foreach (object c in (System.Collections.IEnumerable)GetComProperty(rngTarget, "Cells"))
                {
                    if (Operators.ConditionalCompareObjectEqual(GetComProperty(GetComProperty(c, "Interior"), "Color"), color, false))
                        count++;
                }

                return count;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// A reference's address with its book and sheet ("[Book1.xlsx]Data!$A$1:$A$6"), which
        /// Application.Range takes; an address given as text is returned as it is.
        /// </summary>
        private static object AsAddress(object arg)
        {
            // The true argument asks REFTEXT for the A1 style.
            return arg is ExcelReference reference ? XlCall.Excel(XlCall.xlfReftext, reference, true) : arg;
        }

        /// <summary>
        /// Reads a property by name through reflection, with args passed as indexer arguments, as
        /// in Cells(r, c). A null target throws here, and each caller's catch block turns that into
        /// its fallback value.
        /// </summary>
        private static object GetComProperty(object target, string name, params object[] args)
        {
            return target.GetType().InvokeMember(name,
                System.Reflection.BindingFlags.GetProperty,
                null, target, args);
        }

    }
}

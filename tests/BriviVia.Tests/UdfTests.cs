/*
 * Runs each worksheet function end to end: the constructor starts an Application, registers the
 * built add-in with RegisterXLL and adds a workbook, then each fact writes cells and a formula and
 * checks the value Excel computed. R and Calc both work on the one sheet made in the constructor,
 * so every fact sets up its own cells before calling Calc. ParseSheetName is private and is
 * reached through reflection. The last two facts call Quit: one to check that IntelliSense is
 * removed, the other to reopen a saved workbook in a second Application.
 */
using System;
using System.IO;
using System.Reflection;
using ExcelDna.IntelliSense;
using Microsoft.Office.Interop.Excel;
using Xunit;

namespace BriviVia.Tests
{
    // The worksheet functions, each computed from a cell formula after RegisterXLL of the built add-in.
    public class UdfTests
    {
        /// <summary>
        /// The add-in is looked up beside the test assembly's own file, so BriviVia.dll has to be
        /// in the same output folder.
        /// </summary>
        static readonly string Xll = Path.Combine(Path.GetDirectoryName(new Uri(typeof(UdfTests).Assembly.CodeBase).LocalPath), "BriviVia.dll");
        readonly Application app = new Application();
        readonly Worksheet ws;

        public UdfTests()
        {
            // Registration must succeed, or no formula below can find the add-in's functions.
            Assert.True(app.RegisterXLL(Xll));
            ws = (Worksheet)app.Workbooks.Add().ActiveSheet;
        }

        Range R(string a) => ws.get_Range(a);

        /// <summary>
        /// Setting Formula computes the cell, and Value reads the result back; numbers come back as
        /// double, which is why the asserts use 42.0 and 0.0.
        /// </summary>
        object Calc(string cell, string formula)
        {
            R(cell).Formula = formula;
            return R(cell).Value;
        }

        [Fact]
        public void Vnd_SpellsACellNumber()
        {
            R("A1").Value = 1234.0;
            Assert.Equal("Một nghìn, hai trăm ba mươi bốn đồng", Calc("B1", "=VND(A1)"));
            Assert.Equal("Một nghìn, hai trăm ba mươi bốn đồng x", Calc("B2", "=VND(1234)&\" x\""));
        }

        [Fact]
        public void Vnd_Groups()
        {
            // For example, 1005 splits into groups 5 and 1; the lower group is not the leading
            // one, so it is read "không trăm, lẻ năm". 5000.7 still ends in "chẵn" because only
            // the whole part is tested.
            var cases = new (double, string)[]
            {
                (0, "Không đồng"), (0.5, "Không đồng"), (105, "Một trăm lẻ năm đồng"), (21, "Hai mươi mốt đồng"), (25, "Hai mươi lăm đồng"),
                (15, "Mười lăm đồng"), (11, "Mười một đồng"), (1005, "Một nghìn, không trăm, lẻ năm đồng"),
                (5000.7, "Năm nghìn đồng chẵn"), (1002000, "Một triệu, không trăm, lẻ hai nghìn đồng chẵn"),
                (2300000000, "Hai tỷ, ba trăm triệu đồng chẵn"),
            };
            // InvariantCulture puts 0.5 into the formula as "0.5", whatever the machine's decimal
            // separator.
            foreach (var (n, words) in cases)
                Assert.Equal(words, Calc("B1", "=VND(" + n.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")"));
        }

        [Fact]
        public void MyCurrentSheet_NamesTheCallersSheet()
        {
            ws.Name = "Data";
            Assert.Equal("Data", Calc("A1", "=MyCurrentSheet()"));
        }

        [Fact]
        public void ParseSheetName_Forms()
        {
            var parse = typeof(MyUDFs).GetMethod("ParseSheetName", BindingFlags.NonPublic | BindingFlags.Static);
            foreach (var s in new[] { "[Book1.xlsx]Data", "Data!A1", "[Book1.xlsx]Data!A1", "Data" })
                Assert.Equal("Data", parse.Invoke(null, new object[] { s }));
        }

        /// <summary>
        /// Row labels x, p and m sit in the first column: row x has 42 right of y, row p has a
        /// blank right of q, and row m has z in the last column.
        /// </summary>
        void Table(string at = "A1:C3")
        {
            R(at).Value = new object[,] { { "x", "y", 42.0 }, { "p", "q", null }, { "m", "n", "z" } };
        }

        [Fact]
        public void FindColumnValue_ReadsRightOfTheMatch()
        {
            Table();
            // " X " still matches x, because both sides are trimmed and compared without regard to
            // case.
            Assert.Equal(42.0, Calc("E1", "=FindColumnValue(A1:C3,\" X \",\"y\")"));
        }

        [Fact]
        public void FindColumnValue_GivesZeroWhenNothingIsFound()
        {
            Table();
            Assert.Equal(0.0, Calc("E1", "=FindColumnValue(A1:C3,\"none\",\"y\")")); // label missing
            Assert.Equal(0.0, Calc("E2", "=FindColumnValue(A1:C3,\"x\",\"none\")")); // value missing
            Assert.Equal(0.0, Calc("E3", "=FindColumnValue(A1:C3,\"m\",\"z\")")); // nothing to the right
            Assert.Equal(0.0, Calc("E4", "=FindColumnValue(A1:C3,\"p\",\"q\")")); // blank result
        }

        [Fact]
        public void GetNamerange_ReadsANamedRange()
        {
            R("A1").Value = "first";
            ws.Parent.Names.Add("myName", "=Sheet1!$A$1:$B$2");
            Assert.Equal("first", Calc("D1", "=GetNamerange(\"myName\")"));
            Assert.Equal("Name range không tồn tại", Calc("D2", "=GetNamerange(\"noSuchName\")"));
        }

        void Colours()
        {
            R("A1:A5").Value = new object[,] { { 1.0 }, { 2.0 }, { 4.0 }, { "t" }, { 16.0 } };
            // A4 has the colour but holds text, so SUMCOLOR gives 1 + 4 = 5 while COUNTCOLOR
            // counts A1, A3 and A4 as 3.
            foreach (var a in new[] { "A1", "A3", "A4", "C1" })
                R(a).Interior.Color = 255;
        }

        [Fact]
        public void SumColor_AddsNumbersOfTheColour()
        {
            Colours();
            Assert.Equal(5.0, Calc("D1", "=SUMCOLOR(\"A1:A5\",\"C1\")"));
            // The address given as text and the reference form must give the same sum.
            Assert.Equal(5.0, Calc("D2", "=SUMCOLOR(A1:A5,C1)"));
        }

        [Fact]
        public void CountColor_CountsCellsOfTheColour()
        {
            Colours();
            // COUNTCOLOR returns an int, but the cell's value is read back as a double.
            Assert.Equal(3.0, Calc("D1", "=COUNTCOLOR(\"A1:A5\",\"C1\")"));
            Assert.Equal(3.0, Calc("D2", "=COUNTCOLOR(A1:A5,C1)"));
        }

        [Fact]
        public void IntelliSense_InstalledWithTheAddInAndRemovedOnQuit()
        {
            Assert.True(IntelliSenseServer.IsInstalled);
            app.Quit();
            Assert.False(IntelliSenseServer.IsInstalled);
        }

        [Fact]
        public void SavedWorkbook_ShowsComputedValuesWhenOpened()
        {
            Table("H1:J3");
            Colours();
            R("E1").Value = 21.0;
            ws.Parent.Names.Add("myName", "=Sheet1!$E$1");
            R("F1:F6").Value = new object[,] { { "=VND(E1)" }, { "=MyCurrentSheet()" }, { "=FindColumnValue(H1:J3,\"x\",\"y\")" },
                { "=GetNamerange(\"myName\")" }, { "=SUMCOLOR(\"A1:A5\",\"C1\")" }, { "=COUNTCOLOR(\"A1:A5\",\"C1\")" } };
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
            ws.Parent.SaveAs(path);
            app.Quit();

            var app2 = new Application();
            app2.RegisterXLL(Xll);
            // Value of a multi-cell range is indexed from 1, hence got[1, 1] through got[6, 1].
            var got = (object[,])((Worksheet)app2.Workbooks.Open(path).Worksheets[1]).get_Range("F1:F6").Value;
            Assert.Equal(new object[] { "Hai mươi mốt đồng", "Sheet1", 42.0, 21.0, 5.0, 3.0 }, new[] { got[1, 1], got[2, 1], got[3, 1], got[4, 1], got[5, 1], got[6, 1] });
            app2.Quit();
            File.Delete(path);
        }
    }
}

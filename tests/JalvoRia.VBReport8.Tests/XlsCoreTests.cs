/*
 * Round-trips xls books through XlsCore. Each test builds a book, or opens one from a template, in
 * a fresh temporary folder. It then writes cells, formulas, attributes, sheets or page setup, and
 * closes with saving. Finally it reopens the file with ReadBook, OpenBook or NPOI's HSSFWorkbook
 * to check what was stored. Every XlsCore here is made with the same component key. A return code
 * of 0 and ErrorNo.NoError after a batch of calls are the success checks, and ErrorNo is read
 * again after CloseBook(true) because writing the file can set its own error.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Xls;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// The book jobs of the xls engine through XlsCore, made as the library's facade makes it.
    /// </summary>
    public class XlsCoreTests : IDisposable
    {
        /// <summary>
        /// The key is passed to every XlsCore constructor in this class.
        /// </summary>
        private const int ComponentKey = 800912677;
        /// <summary>
        /// A new GUID per instance gives each test its own folder, since xUnit builds a fresh
        /// instance for every test.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "xlscore-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The template is looked up beside the test assembly, so it has to be copied into the
        /// output Templates folder.
        /// </summary>
        private static readonly string Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "template.xls");

        public XlsCoreTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            // Deleting recursively removes the folder together with every book the test wrote into
            // it.
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// All output paths go through here, so Dispose cleans up everything a test saved.
        /// </summary>
        private string Out(string name)
        {
            return Path.Combine(dir, name);
        }

        /// <summary>
        /// Fails the test at once unless ReadBook returns 0, so callers can go straight to checking
        /// cells.
        /// </summary>
        private static XlsCore Read(string file)
        {
            XlsCore core = new XlsCore(ComponentKey);
            Assert.Equal(0, core.ReadBook(file));
            return core;
        }

        /// <summary>Opens a saved book for editing, where formulas read back as text.</summary>
        private static XlsCore Open(string file)
        {
            XlsCore core = new XlsCore(ComponentKey);
            Assert.Equal(0, core.OpenBook(file, null));
            return core;
        }

        [Fact]
        public void NewBookKeepsValuesAndFormulas()
        {
            XlsCore core = new XlsCore(ComponentKey);
            // Two sheets are asked for, which the writes to SheetNo 1 and the Sheet2 reference
            // below depend on.
            Assert.Equal(0, core.CreateBook(Out("new.xls"), 2, (xlsVersion)0));
            core.Cell("A1").Str = "日本語テキスト";
            core.Cell("B1").Double = 12.5;
            core.Cell("B2").Long = 42;
            // A DateTime is stored as a number, and it only shows as a date through the format set
            // on the next line.
            core.Cell("C1").Value = new DateTime(2024, 3, 15);
            core.Cell("C1").Format = "yyyy/mm/dd";
            // B3 sums 12.5 + 42 = 54.5, and C3 compares it with 50 and returns text, so number and
            // string operands are both parsed.
            core.Cell("B3").Func = "SUM(B1:B2)";
            core.Cell("C3").Func = "IF(B3>50,\"big\",\"small\")";
            // Switching SheetNo sends Cell writes to the second sheet; it is set back to 0 so the
            // later formulas land on the first sheet.
            core.SheetNo = 1;
            core.Cell("A1").Long = 7;
            core.SheetNo = 0;
            core.RefSheet = "Sheet2";
            core.Cell("C4").Func = "Sheet2!A1*2";
            // C5 to C9 hold forms the writer must encode: a whole column, an error literal, an
            // array constant with text, number, boolean and non-ASCII entries, and whole-row
            // ranges, one of them far down the sheet.
            core.Cell("C5").Func = "SUM(A:A)";
            core.Cell("C6").Func = "B2+#REF!";
            // Func2 is given 6.0 beside the formula, while C8 writes the same formula through
            // Func, so both paths can be compared in the saved file.
            core.Cell("C7").Func2("B2+COUNTA({\"ab\",1;TRUE,\"日本\"})", 6.0);
            core.Cell("C8").Func = "B2+COUNTA({\"ab\",1;TRUE,\"日本\"})";
            core.Cell("C9").Func = "SUM(2:3)+SUM(20000:20001)";
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            // NPOI shows whole rows as it writes them itself, $A2:$IV3 for 2:3.
            using (FileStream stream = File.OpenRead(Out("new.xls")))
            {
                // Reading with NPOI instead of XlsCore checks the saved records with a second
                // parser.
                ISheet sheet = new HSSFWorkbook(stream).GetSheetAt(0);
                // Row indexes 4 to 8 and column 2 are zero-based, so these are the formulas of C5
                // to C9 in order.
                Assert.Equal(new[] { "SUM(A:A)", "B2+#REF!", "B2+COUNTA({\"ab\",1;TRUE,\"日本\"})", "B2+COUNTA({\"ab\",1;TRUE,\"日本\"})", "SUM($A2:$IV3)+SUM($A20000:$IV20001)" },
                    Array.ConvertAll(new[] { 4, 5, 6, 7, 8 }, row => sheet.GetRow(row).GetCell(2).CellFormula));
            }

            XlsCore book = Open(Out("new.xls"));
            Assert.Equal("日本語テキスト", book.Cell("A1").Str);
            Assert.Equal(12.5, book.Cell("B1").Value);
            // Value is an object, so this passes only if B2 comes back as a boxed int 42, because
            // a boxed double 42.0 would not be Equal; B1 with 12.5 comes back as a double.
            Assert.Equal(42, book.Cell("B2").Value);
            // The date cell reads back as its OLE Automation serial number, not as a DateTime.
            Assert.Equal(new DateTime(2024, 3, 15).ToOADate(), book.Cell("C1").Value);
            Assert.Equal("yyyy/mm/dd", book.Cell("C1").Format);
            Assert.Equal("SUM(B1:B2)", book.Cell("B3").Formula);
            // The reference comes back with the sheet name quoted, so the text differs from what
            // was written.
            Assert.Equal("'Sheet2'!A1*2", book.Cell("C4").Formula);
            book.CloseBook(false);
        }

        [Fact]
        public void TemplateFillsPlaceholdersAndKeepsTheRest()
        {
            XlsCore core = new XlsCore(ComponentKey);
            // The output path comes first and the template second; the filled book is saved to the
            // output path.
            Assert.Equal(0, core.OpenBook(Out("filled.xls"), Template));
            // The placeholders come back in template order; **note is found but never written in
            // this test.
            CellPosition[] vars = core.GetVarNames();
            Assert.Equal(new[] { "**name", "**amount", "**note" }, Array.ConvertAll(vars, v => v.VarName));
            // Cells are addressed by placeholder name, and the read-back shows **name sits at B2
            // and **amount at B3.
            core.Cell("**name").Str = "山田太郎";
            core.Cell("**amount").Double = 250;
            // A plain address outside the placeholders shows the filled template also accepts new
            // cells.
            core.Cell("A6").Str = "added";
            core.CloseBook(true);
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);

            XlsCore book = Read(Out("filled.xls"));
            // A1 and C2 were never written, so their text can only come from the template.
            Assert.Equal("Monthly report", book.Cell("A1").Str);
            Assert.Equal("山田太郎", book.Cell("B2").Str);
            Assert.Equal(250.0, book.Cell("B3").Value);
            Assert.Equal("fixed text", book.Cell("C2").Str);
            Assert.Equal("added", book.Cell("A6").Str);
            // The rectangle holds first column, first row, last column and last row, zero-based,
            // so (0, 0, 2, 0) is A1:C1.
            Assert.Equal(new Rectangle(0, 0, 2, 0), book.GetMergeCellScope()[0]);
            Assert.Equal(new[] { "AmountCell" }, book.RangeNames());
            book.CloseBook(false);
        }

        [Fact]
        public void CellAttributesAreStored()
        {
            XlsCore core = new XlsCore(ComponentKey);
            core.CreateBook(Out("attr.xls"), 1, (xlsVersion)0);
            // The XlsCore returned for B2 is kept and used for every attribute set below.
            XlsCore cell = core.Cell("B2");
            cell.Str = "text";
            cell.FontName = "IPAGothic";
            cell.FontPoint = 16;
            cell.FontStyle = FontStyle.Bold;
            cell.FontColor = (xlColor)10;
            cell.Box(BorderStyle.Thick, (BoxType)0);
            cell.Pattern = (Pattern)(1 << 24);
            cell.BackColor = (xlColor)13;
            cell.HorizontalAlignment = HorizontalAlignment.Center;
            cell.VerticalAlignment = VerticalAlignment.Top;
            cell.WrapText = true;
            core.Cell("C2").Double = 0.25;
            core.Cell("C2").Format = "0.0%";
            // Merging B4:D4 reads back as (1, 3, 3, 3): columns 1 to 3 on row 3.
            core.Cell("B4:D4").MergeCells = true;
            // C1 stands for column index 2 and A2 for row index 1; the width is only checked as
            // wider than column A.
            core.Cell("C1").ColWidth = 30;
            core.Cell("A2").RowHeight = 40;
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);

            XlsCore book = Read(Out("attr.xls"));
            CellAttrInfo attr = new CellAttrInfo();
            // AttrNo gives the cell's attribute number, GetAttr fills attr, and its font index
            // ifnt then feeds GetFont.
            book.GetAttr(book.Cell("B2").AttrNo, ref attr);
            string fontName = null;
            double fontPoint = 0;
            int fontColor = 0, fontStyle = 0, fontULine = 0;
            book.GetFont(attr.ifnt, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
            // Colour and style come back as ints, so the expected style is cast to int for object
            // equality.
            Assert.Equal(new object[] { "IPAGothic", 16.0, 10, (int)FontStyle.Bold }, new object[] { fontName, fontPoint, fontColor, fontStyle });
            // The fields hold xls record codes: 5 on each side for the thick box, 2 for centred
            // and 0 for top alignment, and 1 for wrap; 13 is the back colour as set.
            Assert.Equal(new short[] { 5, 5, 5, 5, 1, 13, 2, 0, 1 }, new[] { attr.dgTop, attr.dgBottom, attr.dgLeft, attr.dgRight, attr.fls, attr.icvBack, attr.alc, attr.alcV, attr.fWrap });
            book.GetAttr(book.Cell("C2").AttrNo, ref attr);
            // The same attr is reused, and GetFormat turns C2's format index back into its format
            // text.
            Assert.Equal("0.0%", book.GetFormat(attr.ifmt));
            Assert.Equal(new Rectangle(1, 3, 3, 3), book.GetMergeCellScope()[0]);
            Assert.True(book.GetColWidth(2) > book.GetColWidth(0));
            Assert.Equal(40.0, book.GetRowHeight(1));
            book.CloseBook(false);
        }

        [Fact]
        public void RowsColumnsAndBlocksMoveWithTheirFormulas()
        {
            XlsCore core = new XlsCore(ComponentKey);
            core.CreateBook(Out("rows.xls"), 1, (xlsVersion)0);
            // Rows 1 to 3 hold 1, 2, 3 in column A and row1 to row3 in column B, and A5 sums
            // column A.
            for (int i = 1; i <= 3; i++)
            {
                core.Cell("A" + i).Long = i;
                core.Cell("B" + i).Str = "row" + i;
            }
            core.Cell("A5").Func = "SUM(A1:A3)";
            // Inserting one row at index 1 pushes rows 2 onward down: the sum moves from A5 to A6
            // and widens to A1:A4, because the insert falls inside its range.
            core.RowInsert(1, 1);
            Assert.Equal("SUM(A1:A4)", core.Cell("A6").Formula);
            core.Cell("A2").Long = 10;
            // A new column A shifts everything right, so the sum is now B6 over B1:B4.
            core.ColumnInsert(0, 1);
            Assert.Equal("SUM(B1:B4)", core.Cell("B6").Formula);
            // Copying B1:C2 to E1 puts 1 and row1 in E1 and F1, and 10 in E2.
            core.Cell("B1:C2").Copy("E1");
            // Deleting row index 3 removes the 3 and row3 that had moved to row 4, so the sum
            // moves to B5 and shrinks to B1:B3.
            core.RowDelete(3, 1);
            // This clears row1 from C1, which is why B1 is empty in the end.
            core.Cell("C1").Clear();
            // Removing the empty column A moves everything back left: the sum to A5 over A1:A3 and
            // the copy to D1, E1 and D2.
            core.ColumnDelete(0, 1);
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);

            XlsCore book = Open(Out("rows.xls"));
            Assert.Equal("SUM(A1:A3)", book.Cell("A5").Formula);
            // These values follow from the trace above, and whole numbers are int literals because
            // they read back as boxed ints.
            Assert.Equal(new object[] { 1, null, 10, 2, "row2" },
                new[] { book.Cell("A1").Value, book.Cell("B1").Value, book.Cell("A2").Value, book.Cell("A3").Value, book.Cell("B3").Value });
            Assert.Equal(new object[] { 1, "row1", 10 }, new[] { book.Cell("D1").Value, book.Cell("E1").Value, book.Cell("D2").Value });
            book.CloseBook(false);
        }

        [Fact]
        public void SheetsNamesAndPageSetupAreSaved()
        {
            XlsCore core = new XlsCore(ComponentKey);
            // The template's first sheet is named Report.
            core.OpenBook(Out("sheets.xls"), Template);
            core.AddSheet(1);
            // Sheet 0 is copied to index 1 under the name Copy.
            core.CopySheet(0, 1, "Copy");
            // The expected names show that after DeleteSheet removes index 2, the sheet renamed
            // here moves down to index 2.
            core.SheetNo = 3;
            core.SheetName = "Renamed";
            core.DeleteSheet(2, 1);
            core.ActiveSheet = 1;
            core.SheetNo = 0;
            // The arguments follow the same first column, first row, last column, last row order
            // as the rectangle read back.
            core.PrintArea(0, 0, 2, 3);
            core.PrintTitle(0, 0, -1, -1);
            // The paper size passed here is replaced by SetPaperSize below; the read-back gives 8
            // for A3, set by its 297 by 420 millimetres, and scale 80.
            core.SetPageMode2(0, 80, 11, 1);
            core.SetMargin2(30, 30, 40, 40, 15, 15);
            // The three texts are joined into one header string with the &L, &C and &R section
            // codes.
            core.Header("left", "center", "right");
            core.SetPaperSize(297, 420, "A3", null);
            // A break on A3 is a horizontal page break, so it is counted in hCount.
            core.Cell("A3").Break = true;
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);

            XlsCore book = Read(Out("sheets.xls"));
            Assert.Equal(new[] { "Report", "Copy", "Renamed" }, new[] { book.SheetName2(0), book.SheetName2(1), book.SheetName2(2) });
            Assert.Equal(1, book.ActiveSheet);
            Assert.Equal(new Rectangle(0, 0, 2, 3), book.GetPrintArea()[0]);
            int paperSize = 0, scale = 0, orientation = 0, resolution = 0;
            book.GetPageMode2(ref paperSize, ref scale, ref orientation, ref resolution);
            Assert.Equal(new[] { 8, 80, 0 }, new[] { paperSize, scale, orientation });
            Rectangle margin = new Rectangle();
            short header = 0, footer = 0;
            book.GetMargin(ref margin, ref header, ref footer);
            // The margins come back in another order than SetMargin2 took them: the two 30s and
            // two 40s interleave as (30, 40, 30, 40).
            Assert.Equal(new Rectangle(30, 40, 30, 40), margin);
            string headerText = null, footerText = null;
            book.GetHeaderFooter(ref headerText, ref footerText);
            Assert.Equal("&Lleft&Ccenter&Rright", headerText);
            int vCount = 0, hCount = 0;
            book.GetBreakCount(ref vCount, ref hCount);
            Assert.Equal(1, hCount);
            book.CloseBook(false);
        }

        [Fact]
        public void DataSourceIsWrittenFromTheCurrentCell()
        {
            DataTable table = new DataTable();
            table.Columns.Add("Name", typeof(string));
            table.Columns.Add("Count", typeof(int));
            table.Rows.Add("apple", 3);
            table.Rows.Add("pear", 5);
            DataSet data = new DataSet();
            data.Tables.Add(table);
            XlsCore core = new XlsCore(ComponentKey);
            core.CreateBook(Out("data.xls"), 1, (xlsVersion)0);
            // C3 is the top-left corner of the written block.
            core.Cell("C3").SetDataSource(data);
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);

            XlsCore book = Read(Out("data.xls"));
            // Values run across from C3 and one row down per data row, with no header row of
            // column names; A1 staying null shows nothing is written above or left of the start
            // cell.
            Assert.Equal(new object[] { "apple", 3, "pear", 5, null },
                new[] { book.Cell("C3").Value, book.Cell("D3").Value, book.Cell("C4").Value, book.Cell("D4").Value, book.Cell("A1").Value });
            book.CloseBook(false);
        }

        [Fact]
        public void MergingARowWithDataKeepsEachEmptyCellsColumnStyle()
        {
            string template = Out("columns.xls");
            HSSFWorkbook xls = new HSSFWorkbook();
            ISheet sheet = xls.CreateSheet("Sheet1");
            // Columns B, D and E get a default style whose fill is 10 plus the column index,
            // giving 11, 13 and 14; column C gets none.
            foreach (int col in new[] { 1, 3, 4 })
            {
                ICellStyle style = xls.CreateCellStyle();
                style.FillForegroundColor = (short)(10 + col);
                style.FillPattern = FillPattern.SolidForeground;
                sheet.SetDefaultColumnStyle(col, style);
            }
            // NPOI writes this template, so the test covers a book from another writer.
            using (FileStream stream = File.Create(template)) { xls.Write(stream); }
            XlsCore core = new XlsCore(ComponentKey);
            Assert.Equal(0, core.OpenBook(Out("merged.xls"), template));
            // Only A1 and C1 get values, so B1, D1 and E1 do not exist as cells before the merge.
            core.Cell("A1").Str = "a";
            core.Cell("C1").Str = "c";
            // The merge has to create the missing cells of the row, and each one must take its
            // column's style.
            core.Cell("A1:E1").MergeCells = true;
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);
            core.CloseBook(true);

            XlsCore book = Read(Out("merged.xls"));
            CellAttrInfo attr = new CellAttrInfo();
            short[] colors = Array.ConvertAll(new[] { "B1", "D1", "E1" }, cell =>
            {
                book.GetAttr(book.Cell(cell).AttrNo, ref attr);
                return attr.icvBack;
            });
            Assert.Equal(new short[] { 11, 13, 14 }, colors);
            book.CloseBook(false);
        }

        [Fact]
        public void FormulaTextReadsBackAsWritten()
        {
            XlsCore core = new XlsCore(ComponentKey);
            core.CreateBook(Out("formula.xls"), 1, (xlsVersion)0);
            // The list covers unary minus after an operator, a percent, whole-row and whole-column
            // ranges, an error literal, a volatile function and redundant parentheses.
            foreach (string formula in new[] { "B1*-A1", "SUM(A1:A3)*100%", "SUM(1:3)", "IF(A1=0,#DIV/0!,1)", "SUM(A:A)", "A1+NOW()", "IF((A1>0),1,SUM(B1:B3))", "ABS((A1)+(B1))" })
            {
                core.Cell("D1").Func = formula;
                Assert.Equal(ErrorNo.NoError, core.ErrorNo);
                // Formulas with # are written and must not set an error, but their text is not
                // compared.
                if (!formula.Contains("#")) Assert.Equal(formula, core.Cell("D1").Formula);
            }
            // Closing without saving leaves no file, so CreateBook alone does not create one on
            // disk.
            core.CloseBook(false);
            Assert.False(File.Exists(Out("formula.xls")));
        }

        [Fact]
        public void ConditionalFormatAndFormulaOfAnotherWriterReadBack()
        {
            // A rule "equal to 5" with only a fill makes a CF record shorter than a FORMULA record.
            string template = Out("cf.xls");
            HSSFWorkbook xls = new HSSFWorkbook();
            ISheet npoiSheet = xls.CreateSheet("Sheet1");
            // NOW is stored as a fixed-argument call.
            npoiSheet.CreateRow(0).CreateCell(1).CellFormula = "A1+NOW()";
            ISheetConditionalFormatting formats = npoiSheet.SheetConditionalFormatting;
            IConditionalFormattingRule rule = formats.CreateConditionalFormattingRule(ComparisonOperator.Equal, "5");
            rule.CreatePatternFormatting().FillBackgroundColor = 10;
            formats.AddConditionalFormatting(new[] { NPOI.SS.Util.CellRangeAddress.ValueOf("A1:A3") }, rule);
            using (FileStream stream = File.Create(template)) { xls.Write(stream); }
            XlsCore core = new XlsCore(ComponentKey);
            Assert.Equal(0, core.OpenBook(Out("cf-out.xls"), template));
            // The rule's first formula reads back as the text 5 of the "equal to 5" condition.
            Assert.Equal("5", core.GetConditionalFormatting(0).cfRules[0].formula[0]);
            Assert.Equal("A1+NOW()", core.Cell("B1").Formula);
            core.CloseBook(false);
        }
    }
}

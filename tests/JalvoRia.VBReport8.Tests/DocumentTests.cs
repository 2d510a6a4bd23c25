/*
 * Builds reports cell by cell on the List sheet of the template book and checks the laid-out pages
 * that GetDocument returns for the name given to Report.Start. Each test makes its calls in this
 * order: Start, File, Page.Start, cell writes, Page.End, Report.End, then GetDocument. The
 * assertions read where each page starts (pageRect), cell rectangles and widths in hundredths of a
 * millimetre, and cell texts as displayed, including computed formulas. One test saves the pages
 * as a book and checks that Dispose removes that file.
 */
using System;
using System.IO;
using System.Linq;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Xls;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// The report's pages (Document) made when a report from Templates/report.xls ends.
    /// </summary>
    public class DocumentTests : IDisposable
    {
        /// <summary>
        /// The template is looked up under the test assembly's base directory; the theories swap in
        /// the .xlsx book that sits beside it.
        /// </summary>
        private static readonly string Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "report.xls");
        private readonly CellReport report = new CellReport();

        public void Dispose()
        {
            report.Dispose();
        }

        /// <summary>
        /// Finds the one cell laid out starting at column x, row y (zero-based) and returns its
        /// single text line, or "" when it has none. Single and SingleOrDefault throw if the cell
        /// or its text line is not unique.
        /// </summary>
        private static string Text(ViewData page, int x, int y)
        {
            CellData cell = page.cellData.Single(c => c.start.X == x && c.start.Y == y);
            return page.cellTextInfoList[(int)cell.pos].textInfoList.Select(t => t.text).SingleOrDefault() ?? "";
        }

        [Fact]
        public void NumberedFileNameOfABareBaseNameHasNoFolder()
        {
            // The expected name shows the number padded to five digits after the base name of
            // "sales.xls", with the extension taken from "r.xlsx".
            Assert.Equal("sales00007.xlsx", new FormatFileName().GetFileName("r.xlsx", "sales.xls", 7, ".xls"));
        }

        [Fact]
        public void ReportEndMakesOnePagePerPrintedPage()
        {
            report.FileName = Template;
            report.Report.Start("doc");
            report.Report.File();
            report.Page.Start("List", "1");
            for (int i = 0; i < 120; i++)
            {
                // Column A gets "行" + i and column B gets i × 1.5, so row 53 shows 79.5.
                report.Pos(0, i).Value = "行" + i;
                report.Pos(1, i).Value = i * 1.5;
            }
            // The sum of i × 1.5 for i = 0 to 119 is 1.5 × 7140 = 10710, which the format shows as
            // 10,710.00.
            report.Cell("C1").Func("SUM(B1:B120)", null);
            report.Cell("C1").Attr.Format = "#,##0.00";
            report.Page.End();
            report.Report.End();
            Assert.Equal(ErrorNo.OK, report.ErrorNo);

            Document document = report.GetDocument("doc");
            // 120 rows of 4.52 mm on A4 with 27 mm margins: 53 rows a page, as LibreOffice prints it.
            Assert.Equal(3, document.AllPage);
            // Pages start at rows 0, 53 and 106, so the last page holds the remaining 14 rows.
            Assert.Equal(new[] { 0, 53, 106 }, document.Pages.Select(p => p.pageRect[0].Y).ToArray());
            ViewData second = document.Pages[1];
            Assert.Equal(new object[] { "行53", "79.5", "10,710.00" },
                new object[] { Text(second, 0, 53), Text(second, 1, 53), Text(document.Pages[0], 2, 0) });
            // Column B is 23 characters of Arial 10 (7 px): 161 px = 42.57 mm; the first row of a
            // page sits at the top margin.
            Assert.Equal(4257, second.cellWidth[1]);
            // Column B's rectangle starts 2000 plus column A's width from the left, 2700 from the
            // top, and is as tall as row 53.
            Assert.Equal(new System.Drawing.Rectangle(2000 + second.cellWidth[0], 2700, 4257, second.cellHeight[53]),
                second.cellData.Single(c => c.start.X == 1 && c.start.Y == 53).end);

            ReportInfo info = document.ReportInfo.Single();
            // fileName is still empty before Save. After Save(0) it names a book with the List
            // sheet, and Document.Dispose deletes that book.
            Assert.Equal(new object[] { "List", 3, "" }, new object[] { info.sheetName, info.realPageCount, info.fileName });
            document.Save(0);
            XlsCore book = new XlsCore(800912677);
            Assert.Equal(0, book.ReadBook(info.fileName));
            Assert.Equal("List", book.SheetName2(0));
            book.CloseBook(false);
            document.Dispose();
            Assert.False(File.Exists(info.fileName));
        }

        [Theory]
        [InlineData("report.xls")]
        [InlineData("report.xlsx")]
        public void PrintTitleRowsRepeatAtTheTopOfLaterPages(string template)
        {
            report.FileName = Path.Combine(Path.GetDirectoryName(Template), template);
            report.Report.Start("doc");
            report.Report.File();
            report.Page.Start("List", "1");
            report.Page.Attr.PrintTitle(0, 0, -1, -1);
            report.Cell("A1").Value = "title";
            for (int i = 1; i < 120; i++)
            {
                report.Pos(0, i).Value = "行" + i;
            }
            report.Page.End();
            report.Report.End();

            // Pages 2 and 3 print row 1 at the top margin and their own rows below it, one row
            // fewer a page, as LibreOffice prints the saved book.
            Document document = report.GetDocument("doc");
            // With the title row repeated, page 2 holds rows 53 to 104 (52 of its own), so page 3
            // starts at row 105 instead of 106.
            Assert.Equal(new[] { 0, 53, 105 }, document.Pages.Select(p => p.pageRect[0].Y).ToArray());
            ViewData second = document.Pages[1];
            Assert.Equal("title", Text(second, 0, 0));
            // Row 0 is drawn at the top of page 2, and row 53 directly below it.
            Assert.Equal(new[] { 2700, 2700 + second.cellHeight[0] },
                new[] { 0, 53 }.Select(y => second.cellData.Single(c => c.start.X == 0 && c.start.Y == y).end.Y).ToArray());
        }

        [Fact]
        public void PageBreakAndLandscapeScaleSplitThePages()
        {
            report.FileName = Template;
            report.Report.Start("doc");
            report.Report.File();
            report.Page.Start("List", "1");
            // Landscape A4 at scale 50.
            report.Page.Attr.Size(PageOrientation.Landscape, 50, System.Drawing.Printing.PaperKind.A4);
            for (int i = 0; i < 60; i++)
            {
                report.Pos(0, i).Value = i;
            }
            // A break on A21 starts a new page at row index 20.
            report.Cell("A21").Break = true;
            report.Page.End();
            report.Report.End();

            // A break before row 21, then 40 rows that fit one half-scale landscape page.
            Document document = report.GetDocument("doc");
            Assert.Equal(new[] { 0, 20 }, document.Pages.Select(p => p.pageRect[0].Y).ToArray());
            // Landscape gives a paper of 297 × 210 mm, in hundredths of a millimetre.
            Assert.Equal(new[] { 29700, 21000, 0 }, new[] { document.Pages[0].paperWidth, document.Pages[0].paperHeight, document.Pages[0].orientation });
            // At scale 50, each drawn column width is half of the sheet's own width.
            Assert.Equal(document.Pages[0].widthOrg[1] / 2, document.Pages[0].cellWidth[1]);
        }

        [Theory]
        [InlineData("report.xls", "7")]
        [InlineData("report.xlsx", "0")]
        public void FormulasAreComputedByNpoiOrKeepTheBooksValue(string template, string circle)
        {
            report.FileName = Path.Combine(Path.GetDirectoryName(Template), template);
            report.Report.Start("doc");
            report.Report.File();
            report.Page.Start("List", "1");
            report.Cell("A1").Value = 3;
            report.Cell("A2").Value = 4;
            report.Cell("B1").Value = 5;
            report.Cell("B2").Value = 6;
            // SUMPRODUCT gives 3 × 5 + 4 × 6 = 39, and SUBSTITUTE puts A1's 3 in place of the
            // dash, giving "a3b".
            report.Cell("C1").Func("SUMPRODUCT(A1:A2,B1:B2)", null);
            report.Cell("C2").Func("SUBSTITUTE(\"a-b\",\"-\",A1)", null);
            report.Cell("C3").Func("ISERROR(1/0)", null);
            report.Cell("C4").Func("A1/0", null);
            // The cell that closes a circle of references keeps the result the book holds (Func's
            // answer in an .xls book; an .xlsx book holds none).
            report.Cell("D1").Func("D2+1", 7.0);
            report.Cell("D2").Func("D1+1", 8.0);
            report.Page.End();
            report.Report.End();

            ViewData page = report.GetDocument("doc").Pages[0];
            Assert.Equal(new[] { "39", "a3b", "TRUE", "#DIV/0!", circle },
                new[] { Text(page, 2, 0), Text(page, 2, 1), Text(page, 2, 2), Text(page, 2, 3), Text(page, 3, 0) });
        }
    }
}

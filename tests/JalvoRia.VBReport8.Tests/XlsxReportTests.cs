/*
 * Runs the CellReport facade against xlsx books: templates loaded from a file, a stream or a byte
 * array, and new Ver2007 books. Tests drive Report, Page, Section and Cell calls, then Save ends
 * the report, writes it as Ver2010 and reads it back with NPOI's XSSFWorkbook. Other tests build a
 * Document from the report or give it to a ViewerControl. The CellReport field carries the state
 * of every call in a test and is disposed with the temporary folder. Several tests expect a given
 * error code from a failing call instead of OK.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using JalvoRia.VBReport8;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// The report jobs on an .xlsx book (Templates/report.xlsx, LibreOffice's copy of report.xls, and
    /// new Ver2007 books); the saved reports are read back through NPOI.
    /// </summary>
    public class XlsxReportTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "xlsxreport-" + Guid.NewGuid().ToString("N"));
        private static readonly string Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "report.xlsx");
        /// <summary>
        /// One CellReport per test instance; Open and Save both work on it, and Dispose releases it
        /// before the folder is deleted.
        /// </summary>
        private readonly CellReport report = new CellReport();

        public XlsxReportTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            report.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// Save calls Report.End itself, so tests end only their pages, and it fails the test
        /// unless ErrorNo is OK after SaveAs.
        /// </summary>
        private XSSFWorkbook Save(string name)
        {
            string file = Path.Combine(dir, name);
            report.Report.End();
            report.Report.SaveAs(file, ExcelVersion.Ver2010);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            using (FileStream stream = File.OpenRead(file))
            {
                return new XSSFWorkbook(stream);
            }
        }

        private void Open()
        {
            // The template is set through FileName and opened by Report.File after Start; the
            // checks fail the test unless it is recognised as xlsx with no error.
            report.FileName = Template;
            report.Report.Start("test");
            report.Report.File();
            Assert.Equal(ExcelFileType.Xlsx, report.ExcelFileType);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
        }

        private static string Text(ISheet sheet, int row, int column)
        {
            // A missing row or cell gives an empty string instead of a null reference.
            ICell cell = sheet.GetRow(row)?.GetCell(column);
            // Passing an evaluator makes formula cells format as their computed values.
            return cell == null ? "" : new DataFormatter().FormatCellValue(cell, new XSSFFormulaEvaluator((XSSFWorkbook)sheet.Workbook));
        }

        [Fact]
        public void XlsxTemplateGivesPagesWithVariablesFormulasAttributesAndDrawings()
        {
            string picture = Path.Combine(dir, "pic.png");
            // A 40 by 20 pixel bitmap is saved as the image to place on the page.
            using (Bitmap bitmap = new Bitmap(40, 20)) { bitmap.Save(picture); }
            Open();
            // The page comes from the template sheet Invoice and is renamed First, while the next
            // page keeps the sheet's own name.
            report.Page.Start("Invoice", "1");
            report.Page.Name = "First";
            report.Cell("**customer").Value = "山田商店";
            report.Cell("**date").Value = new DateTime(2024, 4, 1);
            report.Cell("**date").Attr.Format = "yyyy/mm/dd";
            // D7 multiplies B7 by C7, 3 × 2.5, and the saved cell must carry 7.5 as its value.
            report.Cell("B7").Value = 3;
            report.Cell("C7").Value = 2.5;
            report.Cell("D7").Func("B7*C7", null);
            // The box is checked only through its right border being Double.
            report.Cell("D7").Attr.Box(BoxType.Ltc, BorderStyle.Double, xlColor.xlColorIndexAutomatic + 12);
            report.Page.Attr.Size(PageOrientation.Landscape, 90, System.Drawing.Printing.PaperKind.A4);
            report.Cell("A12").Drawing.AddImage(picture, 40, 20);
            report.Cell("C12").Drawing.AddShape(ShapeType.Ellipse, 30, 15);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            // A second copy of Invoice starts, and only **customer is filled there, so **date
            // keeps its placeholder text.
            report.Page.Next();
            report.Cell("**customer").Value = "Smith";
            report.Page.End();
            XSSFWorkbook book = Save("template.xlsx");

            Assert.Equal(new[] { "First", "Invoice" }, Enumerable.Range(0, book.NumberOfSheets).Select(book.GetSheetName));
            ISheet first = book.GetSheetAt(0);
            Assert.Equal("山田商店", Text(first, 2, 1));
            Assert.Equal("2024/04/01", Text(first, 3, 1));
            Assert.Equal("B7*C7", first.GetRow(6).GetCell(3).CellFormula);
            Assert.Equal(7.5, first.GetRow(6).GetCell(3).NumericCellValue);
            Assert.Equal(NPOI.SS.UserModel.BorderStyle.Double, first.GetRow(6).GetCell(3).CellStyle.BorderRight);
            Assert.True(first.PrintSetup.Landscape);
            Assert.Equal(90, first.PrintSetup.Scale);
            // On a sheet that already has a drawing, CreateDrawingPatriarch returns it, so its
            // shapes are the picture and the ellipse added above.
            var shapes = ((XSSFDrawing)first.CreateDrawingPatriarch()).GetShapes();
            Assert.Single(shapes.OfType<XSSFPicture>());
            Assert.Equal((int)ShapeTypes.Ellipse, shapes.OfType<XSSFSimpleShape>().Single().ShapeType);
            Assert.Equal("Smith", Text(book.GetSheetAt(1), 2, 1));
            Assert.Equal("**date", Text(book.GetSheetAt(1), 3, 1));
        }

        [Fact]
        public void NewVer2007BookAndTheXlsErrorNumbers()
        {
            // With no template, Create makes a new Ver2007 book, which counts as xlsx.
            report.Report.Start("new");
            report.Report.Create(ExcelVersion.Ver2007);
            Assert.Equal(ExcelFileType.Xlsx, report.ExcelFileType);
            report.Page.Start("売上", "1");
            // Pos takes column then row, zero-based, so (1, 1) is B2 and B3 then holds B2*2 =
            // 2000.
            report.Pos(1, 1).Value = 1000;
            report.Cell("B3").Func("B2*2", null);
            // Each bad call sets its own ErrorNo: an address with row 0, an unknown placeholder,
            // and a formula with nothing after the equals sign.
            report.Cell("ZZZ0").Value = 1;
            Assert.Equal(ErrorNo.InvalidCell, report.ErrorNo);
            report.Cell("**nothing").Value = 1;
            Assert.Equal(ErrorNo.VarNameNotFound, report.ErrorNo);
            report.Cell("B4").Func("=", null);
            Assert.Equal(ErrorNo.InvalidFormula, report.ErrorNo);
            report.Page.End();
            // Saving this xlsx report as Ver2003 .xls is refused with InvalidParameter, and the
            // Save below still writes it as xlsx.
            report.Report.SaveAs(Path.Combine(dir, "new.xls"), ExcelVersion.Ver2003);
            Assert.Equal(ErrorNo.InvalidParameter, report.ErrorNo);
            XSSFWorkbook book = Save("new.xlsx");
            Assert.Equal("売上", book.GetSheetName(0));
            Assert.Equal(2000, book.GetSheetAt(0).GetRow(2).GetCell(1).NumericCellValue);

            // The same report object is reused, first for a template report with a missing sheet
            // and then for a missing template.
            Open();
            report.Page.Start("NoSuchSheet", "1");
            Assert.Equal(ErrorNo.SheetNotFound, report.ErrorNo);
            report.FileName = Template + ".missing.xlsx";
            report.Report.Start("test");
            report.Report.File();
            Assert.Equal(ErrorNo.TemplateNotFound, report.ErrorNo);
        }

        [Fact]
        public void StreamAndEmbedTakeXlsxBytes()
        {
            byte[] bytes = File.ReadAllBytes(Template);
            report.Report.Start("stream");
            using (MemoryStream stream = new MemoryStream(bytes))
            {
                // The stream is disposed right after File, yet the page and save that follow still
                // work from its contents.
                report.Report.File(stream);
            }
            Assert.Equal(ExcelFileType.Xlsx, report.ExcelFileType);
            report.Page.Start("Label", "1");
            report.Cell("**name").Value = "stream";
            Assert.Equal("stream", Text(Save("stream.xlsx").GetSheetAt(0), 0, 0));

            // A second report on the same object, this time from the template bytes through Embed.
            report.Report.Start("embed");
            report.Report.Embed(bytes);
            report.Page.Start("Label", "1");
            report.Cell("**name").Value = "embed";
            XSSFWorkbook book = Save("embed.xlsx");
            Assert.Equal("Label", book.GetSheetName(0));
            Assert.Equal("embed", Text(book.GetSheetAt(0), 0, 0));
        }

        [Fact]
        public void XlsxSectionGrowsAboveTheFooterAndRepeatStacksLabels()
        {
            Open();
            // The List sheet holds at most three detail rows per page, with the footer A5:C5 kept
            // below them.
            report.Section.Start("List", false);
            report.Section.MaxDetailCount = 3;
            report.Section.Footer("A5:C5");
            for (int i = 1; i <= 4; i++)
            {
                // Each pass takes a detail block from the template row A4:C4, writes its number
                // into the block's A4 and moves on with Next.
                SectionDetail detail = report.Section.Detail("A4:C4");
                detail.Start();
                detail.Cell("A4").Value = i;
                detail.Next();
            }
            // Four details with a maximum of three give two List pages: 1 to 3 in rows 4 to 6 with
            // the footer pushed from row 5 to row 7, and 4 alone on the second page.
            report.Section.End();
            report.Page.Start("Label", "1");
            // The read-back shows the second label four rows below the first and the third label
            // starting a new sheet.
            report.Page.Repeat(4, 2);
            for (int i = 1; i <= 3; i++)
            {
                // The first label fills the page started above, so Next(false) is called only from
                // the second label on.
                if (i > 1) { report.Page.Next(false); }
                report.Cell("**name").Value = "name " + i;
            }
            report.Page.End();
            XSSFWorkbook book = Save("list.xlsx");

            // Two section pages plus two label pages.
            Assert.Equal(4, book.NumberOfSheets);
            ISheet first = book.GetSheetAt(0);
            Assert.Equal(new[] { "1", "2", "3" }, new[] { 3, 4, 5 }.Select(row => Text(first, row, 0)));
            Assert.Equal("小計", Text(first, 6, 1));
            Assert.Equal("4", Text(book.GetSheetAt(1), 3, 0));
            Assert.Equal("name 1", Text(book.GetSheetAt(2), 0, 0));
            Assert.Equal("name 2", Text(book.GetSheetAt(2), 4, 0));
            Assert.Equal("name 3", Text(book.GetSheetAt(3), 0, 0));
        }
        [Fact]
        public void DocumentReadsTheXlsxReportsPages()
        {
            Open();
            report.Page.Start("List", "1");
            // Rows 1 to 120 get text in column A and i × 1.5 in column B.
            for (int i = 0; i < 120; i++)
            {
                report.Pos(0, i).Value = "行" + i;
                report.Pos(1, i).Value = i * 1.5;
            }
            // The sum is 1.5 × (0 + 1 + … + 119) = 1.5 × 7140 = 10710, which the format shows as
            // 10,710.00.
            report.Cell("C1").Func("SUM(B1:B120)", null);
            report.Cell("C1").Attr.Format = "#,##0.00";
            report.Cell("C1").Attr.FontColor2 = xlColor.xlColorIndexAutomatic + 10;
            report.Cell("C3").Drawing.AddShape(ShapeType.Ellipse, 30, 15);
            report.Page.End();
            report.Report.End();
            Assert.Equal(ErrorNo.OK, report.ErrorNo);

            Document document = report.GetDocument("test");
            // The 120 rows split into three document pages starting at rows 0, 53 and 106, so each
            // page holds 53 rows.
            Assert.Equal(3, document.AllPage);
            Assert.Equal(new[] { 0, 53, 106 }, document.Pages.Select(p => p.pageRect[0].Y).ToArray());
            ViewData first = document.Pages[0];
            // Finds the cell starting at column x and row y; a negative pos means the cell has no
            // text entry.
            Func<ViewData, int, int, string> text = (page, x, y) =>
            {
                CellData cell = page.cellData.Single(c => c.start.X == x && c.start.Y == y);
                return cell.pos < 0 ? "" : page.cellTextInfoList[(int)cell.pos].textInfoList[0].text;
            };
            // Row 53 is the first row of page 2, holding 行53 and 53 × 1.5 = 79.5.
            Assert.Equal(new[] { "行53", "79.5", "10,710.00" }, new[] { text(document.Pages[1], 0, 53), text(document.Pages[1], 1, 53), text(first, 2, 0) });
            CellData sum = first.cellData.Single(c => c.start.X == 2 && c.start.Y == 0);
            // The colour is reached through a chain of indexes, from text info to attribute to
            // font to palette entry, and index 10 must give red.
            Assert.Equal(Color.Red.ToArgb(), first.palette[first.fontInfo[first.attrInfo[first.cellTextInfoList[(int)sum.pos].xfno].ifnt].fontColor].ToArgb());
            // The ellipse appears as shape type 3 in the view data.
            Assert.Equal(3, first.shapeInfo.Single().shapeType);
        }
        [Fact]
        public void TheViewerSavesAnXlsxReportAsXlsx()
        {
            Open();
            report.Page.Start("Invoice", "1");
            report.Cell("**customer").Value = "山田商店";
            report.Page.Next();
            report.Cell("**customer").Value = "Smith";
            report.Page.End();
            report.Report.End();

            using (System.Windows.Forms.Form form = new System.Windows.Forms.Form())
            {
                ViewerControl viewer = new ViewerControl();
                form.Controls.Add(viewer);
                viewer.Document = report.GetDocument("test");
                Assert.Equal(2, viewer.PageCount);
                // The viewer refuses to save this xlsx report as Ver2003 .xls, returning
                // SaveAbort, but saves it as xlsx with Success.
                viewer.SaveAs(Path.Combine(dir, "all.xls"), ExcelVersion.Ver2003);
                Assert.Equal(ExceptionErrorCode.SaveAbort, viewer.ErrorNo);
                string xlsx = Path.Combine(dir, "all.xlsx");
                viewer.SaveAs(xlsx, ExcelVersion.Ver2010);
                Assert.Equal(ExceptionErrorCode.Success, viewer.ErrorNo);
                using (FileStream stream = File.OpenRead(xlsx))
                {
                    XSSFWorkbook book = new XSSFWorkbook(stream);
                    // The second copy of the Invoice sheet is saved as Invoice (2).
                    Assert.Equal(new[] { "Invoice", "Invoice (2)" }, Enumerable.Range(0, book.NumberOfSheets).Select(book.GetSheetName));
                    Assert.Equal("Smith", Text(book.GetSheetAt(1), 2, 1));
                }
            }
        }
    }
}

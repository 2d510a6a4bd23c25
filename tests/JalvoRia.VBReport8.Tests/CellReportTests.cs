/*
 * Runs report jobs through CellReport on report.xls, saves them, and reads the saved books back
 * through XlsCore, or through NPOI for xlsx, to check sheet names, cell values, page setup, shapes
 * and error codes. A job starts with Report.Start, then opens its book with File after FileName is
 * set, or with Create or Embed, and then fills pages or sections. The Save helper ends the report
 * before SaveAs. Read opens a saved book with XlsCore and fails the test unless ReadBook returns
 * 0. Section tests follow how detail rows overflow into new pages and what events that raises, and
 * the error tests check codes and messages.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Xls;
using JalvoRia.Xls;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// The report jobs through CellReport and its facades, on the template Templates/report.xls
    /// (sheets Invoice, Label and List); the saved reports are read back through XlsCore.
    /// </summary>
    public class CellReportTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "cellreport-" + Guid.NewGuid().ToString("N"));
        private static readonly string Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "report.xls");
        /// <summary>
        /// A new CellReport for each test. Dispose releases it and then deletes the folder.
        /// </summary>
        private readonly CellReport report = new CellReport();

        public CellReportTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            report.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// A name ending in x is saved in the 2010 format and any other name in 2003. The assert
        /// turns any save error into a test failure.
        /// </summary>
        private string Save(string name)
        {
            string file = Path.Combine(dir, name);
            report.Report.End();
            report.Report.SaveAs(file, name.EndsWith("x") ? ExcelVersion.Ver2010 : ExcelVersion.Ver2003);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            return file;
        }

        /// <summary>
        /// FileName must be set before Start and File open the template.
        /// </summary>
        private void Open()
        {
            report.FileName = Template;
            report.Report.Start("test");
            report.Report.File();
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
        }

        private static XlsCore Read(string file)
        {
            XlsCore book = new XlsCore(800912677);
            Assert.Equal(0, book.ReadBook(file));
            return book;
        }

        private static string[] SheetNames(XlsCore book)
        {
            // Sheet names by zero-based index.
            return Enumerable.Range(0, book.SheetCount).Select(book.SheetName2).ToArray();
        }

        [Fact]
        public void TemplateReportHasOnePageSheetPerPage()
        {
            Open();
            report.Page.Start("Invoice", "1");
            // Renames only the first page; the second page keeps the template's sheet name,
            // Invoice.
            report.Page.Name = "First";
            report.Cell("**customer").Value = "山田商店";
            report.Cell("B7").Value = 3;
            report.Cell("C7").Value = 2.5;
            report.Cell("D7").Func("B7*C7", null);
            // The automatic index plus 10 reads back from the saved font as color 10.
            report.Cell("D7").Attr.FontColor2 = xlColor.xlColorIndexAutomatic + 10;
            report.Page.Next();
            report.Cell("**customer").Value = "Smith";
            report.Page.End();
            XlsCore book = Read(Save("template.xls"));

            Assert.Equal(new[] { "First", "Invoice" }, SheetNames(book));
            // A1 is never written, so the template's own text is still there.
            Assert.Equal(new object[] { "山田商店", 3, 2.5, "請求書" },
                new[] { book.Cell("B3").Value, book.Cell("B7").Value, book.Cell("C7").Value, book.Cell("A1").Value });
            CellAttrInfo attr = new CellAttrInfo();
            book.GetAttr(book.Cell("D7").AttrNo, ref attr);
            string fontName = null;
            double fontPoint = 0;
            int fontColor = 0, fontStyle = 0, fontULine = 0;
            book.GetFont(attr.ifnt, ref fontName, ref fontPoint, ref fontColor, ref fontStyle, ref fontULine);
            Assert.Equal(10, fontColor);
            // SheetNo points later Cell calls at the second page.
            book.SheetNo = 1;
            Assert.Equal("Smith", book.Cell("B3").Value);
            Assert.Equal(2, report.Page.TotalCount);
            book.CloseBook(false);
        }

        [Theory]
        [InlineData("print-template.xls")]
        [InlineData("print-template.xlsx")]
        public void PagesKeepTheTemplatesPrintAreaAndTitles(string name)
        {
            string template = Path.Combine(dir, name);
            // Each branch builds the template in its own format: a value in A10 outside a print
            // area of A1:D6, and row 1 repeated as the title.
            if (name.EndsWith("x"))
            {
                XSSFWorkbook xlsx = new XSSFWorkbook();
                xlsx.CreateSheet("Sheet1").CreateRow(9).CreateCell(0).SetCellValue("outside");
                xlsx.SetPrintArea(0, 0, 3, 0, 5);
                xlsx.GetSheetAt(0).RepeatingRows = new CellRangeAddress(0, 0, -1, -1);
                using (FileStream stream = File.Create(template)) { xlsx.Write(stream); }
            }
            else
            {
                XlsCore core = new XlsCore(800912677);
                Assert.Equal(0, core.CreateBook(template, 1, (xlsVersion)0));
                core.Cell("A10").Str = "outside";
                core.PrintArea(0, 0, 3, 5);
                core.PrintTitle(0, 0, -1, -1);
                core.CloseBook(true);
            }
            report.FileName = template;
            report.Report.Start("print");
            report.Report.File();
            // Page.Next makes a second page from the template sheet, and the checks below expect
            // both pages to keep the area and the titles.
            report.Page.Start("Sheet1", "1");
            report.Page.Next();
            report.Page.End();
            if (name.EndsWith("x"))
            {
                XSSFWorkbook saved = new XSSFWorkbook(Save("print.xlsx"));
                Assert.Equal(2, saved.NumberOfSheets);
                for (int i = 0; i < 2; i++)
                {
                    // NPOI puts the sheet name in front of the range, so only the end is compared.
                    Assert.EndsWith("!$A$1:$D$6", saved.GetPrintArea(i));
                    Assert.Equal(0, saved.GetSheetAt(i).RepeatingRows.LastRow);
                }
                return;
            }
            XlsCore book = Read(Save("print.xls"));

            Assert.Equal(2, book.SheetCount);
            for (int i = 0; i < 2; i++)
            {
                book.SheetNo = i;
                Assert.Equal(new[] { new Rectangle(0, 0, 3, 5) }, book.GetPrintArea());
                // Excel stores the print area and the print titles as these two defined names.
                Assert.Equal(new[] { "Print_Area", "Print_Titles" }, book.RangeNames());
            }
            book.CloseBook(false);
        }

        [Fact]
        public void NewBookGetsThePagesNamedAtStart()
        {
            report.Report.Start("new");
            // Create starts an empty book in place of a template. Page.Start names the first
            // sheet, and each further page gets that name plus (2), (3) and so on.
            report.Report.Create(ExcelVersion.Ver2003);
            report.Page.Start("売上", "1");
            // Pos is zero-based, so (1, 1) is B2, as the read-back shows.
            report.Pos(1, 1).Value = 1000;
            report.Page.Next();
            report.Cell("A1").Value = "next";
            report.Page.End();
            XlsCore book = Read(Save("new.xls"));

            Assert.Equal(new[] { "売上", "売上 (2)" }, SheetNames(book));
            Assert.Equal(1000, book.Cell("B2").Value);
            book.CloseBook(false);
        }

        [Fact]
        public void PageAttributesAndShapesAreSaved()
        {
            string image = Path.Combine(dir, "image.png");
            // A blank 40 x 30 bitmap is enough for AddImage.
            using (Bitmap bitmap = new Bitmap(40, 30))
            {
                bitmap.Save(image);
            }
            Open();
            report.Page.Start("Invoice", "1");
            report.Page.Attr.Size(PageOrientation.Landscape, 90, PaperKind.A4);
            report.Page.Attr.Margin(15, 15, 20, 20, 8, 8);
            report.Page.Attr.Header("", "&A", "");
            Drawing drawing = report.Cell("A12").Drawing;
            drawing.AddImage(image);
            // This line color is set after the image, so it reaches the three shapes added later,
            // which read back 0000FF, but not the image, which reads back 000000.
            drawing.LineColor = Color.Red;
            report.Cell("B12").Drawing.AddLine(ShapeType.Line, 50, 20);
            report.Cell("A20").Drawing.AddShape(ShapeType.Ellipse, 40, 30);
            report.Cell("C20").Drawing.AddTextBox(ShapeType.TextBox, "テキスト", 80, 30);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            report.Page.End();
            XlsCore book = Read(Save("drawing.xls"));

            int paperSize = 0, scale = 0, orientation = -1, resolution = 0;
            book.GetPageMode2(ref paperSize, ref scale, ref orientation, ref resolution);
            Rectangle margin = new Rectangle();
            short header = 0, footer = 0;
            book.GetMargin(ref margin, ref header, ref footer);
            string headerText = null, footerText = null;
            book.GetHeaderFooter(ref headerText, ref footerText);
            // The centre header comes back with its &C section code, and the margins come back in
            // a different order from the Margin arguments.
            Assert.Equal(new object[] { (int)PaperKind.A4, 90, 0, new Rectangle(15, 20, 15, 20), "&C&A" },
                new object[] { paperSize, scale, orientation, margin, headerText });
            List<string> shapes = new List<string>();
            for (int i = 0; i < 4; i++)
            {
                int type = 0;
                SHAPEDATA shape = new SHAPEDATA();
                SHAPEPOSITION position = new SHAPEPOSITION();
                TEXTBOXINFO text = new TEXTBOXINFO();
                book.GetShapeInfo(ref type, ref shape, ref position, ref text, i == 0);
                // Each shape is summarised as its figure number shifted right by 4, picture
                // number, line color, zero-based anchor column and row (A12 reads 0,11), and text.
                // The last argument is true only on the first call.
                shapes.Add(string.Format("{0} {1} {2:X6} {3},{4} {5}", shape.figureNo >> 4, shape.blipNo, shape.lineColor, position.sx, position.sy, text.textData == null ? "" : text.textData.s));
            }
            Assert.Equal(new[] { "75 1 000000 0,11 ", "20 0 0000FF 1,11 ", "3 0 0000FF 0,19 ", "202 0 0000FF 2,19 テキスト" }, shapes);
            book.CloseBook(false);
        }

        [Fact]
        public void SectionOverflowMakesPagesAndRaisesTheEvents()
        {
            List<string> events = new List<string>();
            // SectionNewPage fires for each page after the first and SectionEndPage for every
            // page. The footer set in the handler gives page n the value n x 100.
            report.SectionNewPage += (s, e) => events.Add("new " + e.SheetName + " " + e.PageNo);
            report.SectionEndPage += (s, e) =>
            {
                events.Add("end " + e.PageNo);
                e.Footer.Cell("C5").Value = e.PageNo * 100;
            };
            Open();
            report.Section.Start("List", true);
            // At five details per page, 12 details fill pages of 5, 5 and 2.
            report.Section.MaxDetailCount = 5;
            report.Section.Header("A1:C3");
            report.Section.Footer("A5:C5");
            for (int i = 1; i <= 12; i++)
            {
                SectionDetail detail = report.Section.Detail("A4:C4");
                detail.Start();
                detail.Cell("A4").Value = i;
                detail.Next();
            }
            report.Section.End();
            XlsCore book = Read(Save("section.xls"));

            // Trace: page 2 holds details 6 to 10 in A4:A8 and its footer in row 9, with C9 = 2 x
            // 100. Page 3 holds details 11 and 12 in A4:A5 and its footer in row 6, with C6 = 300.
            Assert.Equal(new[] { "end 1", "new List 2", "end 2", "new List 3", "end 3" }, events);
            Assert.Equal(new[] { "List", "List (2)", "List (3)" }, SheetNames(book));
            book.SheetNo = 1;
            Assert.Equal(new object[] { 6, 10, "小計", 200 },
                new[] { book.Cell("A4").Value, book.Cell("A8").Value, book.Cell("B9").Value, book.Cell("C9").Value });
            book.SheetNo = 2;
            Assert.Equal(new object[] { 12, "小計", 300 }, new[] { book.Cell("A5").Value, book.Cell("B6").Value, book.Cell("C6").Value });
            book.CloseBook(false);
        }

        [Fact]
        public void RepeatStacksPagesOnASheetAndFillsTheVariables()
        {
            Open();
            report.Page.Start("Label", "1");
            // The Label sheet's variables, in the order the page lists them.
            Assert.Equal(new[] { "**name", "**address", "**zip" }, report.Page.VarNames.Select(v => v.VarName));
            // The asserts expect each label 4 rows below the one before (names in A1 and A5, zips
            // in A3 and A7) and a new sheet after two labels, so the third label starts the second
            // sheet.
            report.Page.Repeat(4, 2);
            for (int i = 1; i <= 3; i++)
            {
                if (i > 1) { report.Page.Next(false); }
                report.Cell("**name").Value = "name" + i;
                report.Cell("**zip").Value = "zip" + i;
            }
            report.Page.End();
            XlsCore book = Read(Save("repeat.xls"));

            Assert.Equal(2, book.SheetCount);
            Assert.Equal(new object[] { "name1", "zip1", "name2", "zip2" },
                new[] { book.Cell("A1").Value, book.Cell("A3").Value, book.Cell("A5").Value, book.Cell("A7").Value });
            book.SheetNo = 1;
            Assert.Equal("name3", book.Cell("A1").Value);
            book.CloseBook(false);
        }

        [Fact]
        public void ErrorsGiveTheCodesNumberAndMessage()
        {
            // A missing template sets TemplateNotFound and its message. Open then succeeds on the
            // same report.
            report.FileName = Template + ".missing";
            report.Report.Start("");
            report.Report.File();
            Assert.Equal(ErrorNo.TemplateNotFound, report.ErrorNo);
            Assert.Equal("テンプレートファイルが見つかりません。", report.ErrorMessage);
            Open();
            report.Page.Start("NoSuchSheet", "1");
            // This time the sheet error is checked by its number.
            Assert.Equal(205, (int)report.ErrorNo);
            Assert.Equal("シートが見つかりません。", report.ErrorMessage);
            report.Page.Start("Invoice", "1");
            report.Cell("ZZZ0").Value = 1;
            Assert.Equal(ErrorNo.InvalidCell, report.ErrorNo);
            Assert.Equal("セルの位置が正しくありません。", report.ErrorMessage);
        }

        [Fact]
        public void BrokenXlsxAndAnXlsBookSavedAsXlsxAreRefused()
        {
            report.Report.Start("");
            // These eight bytes are typed as Xlsx, yet opening them fails with OpenFailed.
            report.Report.Embed(new byte[] { 0x50, 0x4B, 3, 4, 0, 0, 0, 0 });
            Assert.Equal(ExcelFileType.Xlsx, report.ExcelFileType);
            Assert.Equal(ErrorNo.OpenFailed, report.ErrorNo);
            Open();
            report.Page.Start("Invoice", "1");
            // The open book comes from an .xls template, so saving it in the 2007 format is
            // refused and no file is written.
            report.Report.SaveAs(Path.Combine(dir, "x.xlsx"), ExcelVersion.Ver2007);
            Assert.Equal(ErrorNo.InvalidParameter, report.ErrorNo);
            Assert.False(File.Exists(Path.Combine(dir, "x.xlsx")));
        }

        [Fact]
        public void DisposeDeletesTheDocumentsBookOfAnEmbeddedTemplate()
        {
            report.Report.Start("embed");
            report.Report.Embed(File.ReadAllBytes(Template));
            report.Page.Start("Invoice", "1");
            report.Page.End();
            report.Report.End();
            // The embedded template lives in a book file of the document's own, and report.Dispose
            // deletes it.
            string book = report.GetDocument("embed").FileName;
            Assert.True(File.Exists(book));
            report.Dispose();
            Assert.False(File.Exists(book));
        }

        [Fact]
        public void SectionRefusesCopyAndFillsThePageWhenAsked()
        {
            Open();
            report.Section.Start("List", false);
            report.Section.MaxDetailCount = 4;
            report.Section.ReportToFill = true;
            // Inside a section a cell copy is refused with SectionCopyError, and the job goes on.
            report.Cell("A4").Copy();
            Assert.Equal(ErrorNo.SectionCopyError, report.ErrorNo);
            SectionDetail detail = report.Section.Detail("A4:C4");
            detail.Start();
            detail.Cell("B4").Value = "one";
            detail.Next();
            report.Section.End();
            // With ReportToFill and four details per page, the single detail in row 4 leaves rows
            // 5 to 7 filled and the footer in row 8. The filled row B7 keeps the detail row's
            // bottom border.
            XlsCore book = Read(Save("fill.xls"));

            Assert.Equal(1, book.SheetCount);
            Assert.Equal(new object[] { "one", "小計" }, new[] { book.Cell("B4").Value, book.Cell("B8").Value });
            CellAttrInfo detailRow = new CellAttrInfo(), filledRow = new CellAttrInfo();
            book.GetAttr(book.Cell("B4").AttrNo, ref detailRow);
            book.GetAttr(book.Cell("B7").AttrNo, ref filledRow);
            Assert.NotEqual(0, filledRow.dgBottom);
            Assert.Equal(detailRow.dgBottom, filledRow.dgBottom);
            book.CloseBook(false);
        }
    }
}

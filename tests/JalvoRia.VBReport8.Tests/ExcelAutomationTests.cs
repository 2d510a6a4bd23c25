/*
 * Builds a two-sheet invoice report from excel.xls with CellReport, takes its Document and runs
 * ExcelAutomation over it. The results are checked three ways: the written books are read back
 * with NPOI, they are converted with headless LibreOffice, and the record files that the printing
 * Excel writes beside each page's book are read. Each test gets its own temporary folder and
 * CellReport; the constructor creates them and Dispose removes them. The last test loads the
 * library into a second AppDomain whose folder lacks the Excel assembly, to see how
 * ExcelAutomation answers when Excel can't be loaded.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using JalvoRia.VBReport8;
using NPOI.SS.UserModel;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// The jobs done through Excel (ExcelAutomation) on a report's Document. Excel is the stand-in stubs/Excel, which
    /// this project references, so it sits in the test folder where ExcelAutomation looks for it.
    /// </summary>
    public class ExcelAutomationTests : IDisposable
    {
        /// <summary>
        /// xUnit builds one instance per test, so each test gets a GUID-named folder of its own;
        /// Dispose deletes it with everything written into it.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "excel-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The templates sit beside the test assembly, so they are found from BaseDirectory and not
        /// from the working directory.
        /// </summary>
        private static readonly string Templates = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates");
        private readonly CellReport report = new CellReport();

        public ExcelAutomationTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            // The report is disposed before the folder and its files are deleted recursively.
            report.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>Two invoices (sheets "A" and "B", B's total a formula) from excel.xls, whose template holds names, &amp;F and &amp;N.</summary>
        private Document Invoices()
        {
            // The name passed to Start is the key that GetDocument("test") uses at the end of this
            // method.
            report.FileName = Path.Combine(Templates, "excel.xls");
            report.Report.Start("test");
            report.Report.File();
            // Pages come from the template's Invoice sheet, and each Next starts another one. Name
            // sets the sheet name the page gets, which the merged book's sheet names are checked
            // against.
            report.Page.Start("Invoice", "1");
            report.Page.Name = "A";
            // "**customer" addresses a cell through a marker in the template rather than by its
            // address.
            report.Cell("**customer").Value = "A";
            report.Page.Next();
            report.Page.Name = "B";
            report.Cell("**customer").Value = "B";
            // D7 = 1000 and D8 = 1010, and D10 sums D7:D9. A recalculated D10 therefore holds
            // 2010, while a book written without recalculation still holds 0.
            report.Cell("D7").Value = 1000;
            report.Cell("D8").Value = 1010;
            report.Cell("D10").Func("SUM(D7:D9)", null);
            report.Page.End();
            report.Report.End();
            // A failed build stops the test here, before any Excel work is tried.
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            return report.GetDocument("test");
        }

        /// <summary>
        /// The bytes are parsed from memory. WorkbookFactory chooses the .xls or .xlsx reader from
        /// the content, which is how the merge test tells the two formats apart.
        /// </summary>
        private static IWorkbook Read(string file)
        {
            return WorkbookFactory.Create(new MemoryStream(File.ReadAllBytes(file)));
        }

        [Fact]
        public void SaveAsMergesEveryPageIntoOneBook()
        {
            Document document = Invoices();
            // DefaultSheet 2 comes back as NPOI's zero-based ActiveSheetIndex 1, so DefaultSheet
            // counts sheets from 1. DefaultCell D10 is expected as that sheet's active cell.
            document.DefaultSheet = 2;
            document.DefaultCell = "D10";
            string xls = Path.Combine(dir, "merged.xls");
            string xlsx = Path.Combine(dir, "merged.xlsx");
            using (ExcelAutomation automation = new ExcelAutomation(document))
            {
                // The 2003 save writes .xls. Before the 2007 save, the Document's ExcelFileType is
                // switched, and the book read back must then be an XSSFWorkbook.
                Assert.Equal(ErrorNo.OK, automation.SaveAs(xls, 2003));
                document.ExcelFileType = ExcelFileType.Excel2007;
                Assert.Equal(ErrorNo.OK, automation.SaveAs(xlsx, 2007));
            }
            // One LibreOffice run converts both books to flat ODS. -env:UserInstallation gives it
            // a profile of its own inside the test folder, which Dispose removes.
            Process office = Process.Start(new ProcessStartInfo("libreoffice", "-env:UserInstallation=file://" + dir + "/lo --headless --convert-to fods --outdir " + dir + " " + xls + " " + xlsx) { UseShellExecute = false });
            // The conversion gets up to three minutes; going past that fails the test instead of
            // hanging it.
            Assert.True(office.WaitForExit(180000));
            foreach (string file in new[] { xls, xlsx })
            {
                string fods = File.ReadAllText(Path.ChangeExtension(file, ".fods"));
                // The sheet names are read from the table:table elements of the flat ODS, so both
                // pages must be sheets of one book, in the order A, B.
                Assert.Equal(new[] { "A", "B" }, Regex.Matches(fods, "<table:table table:name=\"([^\"]*)\"").Cast<Match>().Select(m => m.Groups[1].Value));
                IWorkbook book = Read(file);
                // The template's defined names must not be carried into the merged book.
                Assert.Equal(0, book.NumberOfNames);
                Assert.Equal(file == xlsx, book is NPOI.XSSF.UserModel.XSSFWorkbook);
                Assert.Equal(1, book.ActiveSheetIndex);
                Assert.Equal("D10", book.GetSheetAt(1).ActiveCell.FormatAsString());
            }
        }

        [Fact]
        public void PrintOutPrintsTheAskedPagesWithTheirNumbersAndHeaders()
        {
            Document document = Invoices();
            document.PrinterName = "PDF";
            using (ExcelAutomation automation = new ExcelAutomation(document))
            {
                // Range "2" asks for the second page only, in 3 copies, on the printer named by
                // the Document.
                Assert.Equal(ErrorNo.OK, automation.PrintOut("2", 3));
            }
            // Each page has its own book in ReportInfo, and a .printout.txt appears beside a book
            // only when that book is printed. The first page's book must have none.
            Assert.False(File.Exists(document.ReportInfo[0].fileName + ".printout.txt"));
            string record = File.ReadAllText(document.ReportInfo[1].fileName + ".printout.txt");
            // The record is deleted before the comparison, so it is gone even when the assertion
            // fails.
            File.Delete(document.ReportInfo[1].fileName + ".printout.txt");
            // pages=1-1 is the single page of the printed book, and first page number=2 carries on
            // the report's numbering. In the footer the template's total pages appear as 2, while
            // &A and &P are left for Excel to fill in.
            Assert.Equal("book=" + document.ReportInfo[1].fileName + "\tsheet=B\tpages=1-1\tfirst page number=2\tcopies=3\tprinter=PDF"
                + "\theader=(FileName)|&\"Times New Roman,Regular\"&12&A|\tfooter=|&P / 2|" + Environment.NewLine, record);
        }

        [Fact]
        public void SaveRecalculatesAndTakesChartPictures()
        {
            // Invoices is called only to fill report. Report.SaveAs writes the book without
            // recalculation, so D10 (row index 9, column index 3) reads 0.
            Invoices();
            string invoices = Path.Combine(dir, "invoices.xls");
            report.Report.SaveAs(invoices, ExcelVersion.Ver2003);
            Assert.Equal(0, Read(invoices).GetSheet("B").GetRow(9).GetCell(3).NumericCellValue);
            using (CellReport charts = new CellReport())
            {
                // chart.xls: sheet Sales, a chart over D2:J16, active cell B3
                charts.FileName = Path.Combine(Templates, "chart.xls");
                charts.Report.Start("chart");
                charts.Report.File();
                charts.Page.Start("Sales", "1");
                charts.Page.End();
                charts.Report.End();
                Document document = charts.GetDocument("chart");
                // Page 0 of the chart document is saved before Excel works on it.
                document.Save(0);
                ViewData page = document.Pages[0];
                // The shape count is taken before Excel's save, to show afterwards that no shape
                // was added.
                int shapes = page.shapeInfo.Count;
                using (ExcelAutomation automation = new ExcelAutomation(document))
                {
                    // Excel opens and saves the invoices book, which recalculates D10 to 1000 +
                    // 1010 = 2010; the last line of the test checks this.
                    automation.Save(invoices);
                    // Saving with a page also takes the chart's picture into that page's shapes.
                    automation.Save(document.ReportInfo[0].fileName, page);
                }
                // the page's chart (drawType 5, its cells in rect) takes the picture: none is appended
                ShapeInfo chart = page.shapeInfo.Single(shape => shape.drawType == 5);
                Assert.Equal(shapes, page.shapeInfo.Count);
                // rect holds the first and last zero-based column and row, not a width and height.
                // For D2:J16 that gives column D = 3, row 2 = 1, column J = 9 and row 16 = 15.
                Assert.Equal(new Rectangle(3, 1, 9, 15), chart.rect);
                // the page drawn shows the picture where the chart sits on the paper (a red one: the stand-in's is blank)
                using (Bitmap red = new Bitmap(4, 4))
                using (MemoryStream png = new MemoryStream())
                {
                    using (Graphics graphics = Graphics.FromImage(red)) { graphics.Clear(Color.Red); }
                    red.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                    // The chart gets a known colour, so the drawn page can be checked at one
                    // pixel.
                    chart.graphImage = png.ToArray();
                }
                // The bitmap is a tenth of the paper size. The centre of rectRelative is divided
                // by 10 the same way, which puts it on the chart's place in the drawn page.
                using (Bitmap bitmap = new Bitmap(page.paperWidth / 10, page.paperHeight / 10))
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    Draw.DrawPage(graphics, page, new RectangleF(0, 0, bitmap.Width, bitmap.Height), 1, 1, "chart.xls");
                    Point middle = new Point((chart.rectRelative.X + chart.rectRelative.Width / 2) / 10, (chart.rectRelative.Y + chart.rectRelative.Height / 2) / 10);
                    Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(middle.X, middle.Y).ToArgb());
                }
                // After Excel's save, the chart book keeps the template's active cell B3.
                Assert.Equal("B3", Read(document.ReportInfo[0].fileName).GetSheet("Sales").ActiveCell.FormatAsString());
            }
            // The same file that read 0 before Excel's Save now holds the recalculated 2010.
            Assert.Equal(2010, Read(invoices).GetSheet("B").GetRow(9).GetCell(3).NumericCellValue);
        }

        [Fact]
        public void WithoutExcelNothingIsDoneThroughIt()
        {
            string bin = Path.Combine(dir, "bin");
            Directory.CreateDirectory(bin);
            // Every DLL except Excel.StandIn.dll is copied into bin, so a domain that loads from
            // there finds no Excel.
            foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Where(f => Path.GetFileName(f) != "Excel.StandIn.dll"))
            {
                File.Copy(file, Path.Combine(bin, Path.GetFileName(file)));
            }
            // With ApplicationBase set to bin, the new domain resolves the library and its
            // dependencies from the copied files.
            AppDomain domain = AppDomain.CreateDomain("no Excel", null, new AppDomainSetup { ApplicationBase = bin });
            try
            {
                // DoCallBack runs the static method inside the other domain. Its result comes back
                // as a string through SetData and GetData.
                domain.DoCallBack(WithoutExcel);
                // IsInstalled must be False, and SaveAs must answer ExcelNotInstalled instead of
                // trying Excel.
                Assert.Equal("False ExcelNotInstalled", domain.GetData("result"));
            }
            finally
            {
                // The domain is unloaded in finally, so it doesn't outlive the test even when the
                // check fails.
                AppDomain.Unload(domain);
            }
        }

        private static void WithoutExcel()
        {
            // An empty Document is used; the expected result shows that SaveAs stops on Excel's
            // absence.
            using (ExcelAutomation automation = new ExcelAutomation(new Document()))
            {
                AppDomain.CurrentDomain.SetData("result", ExcelAutomation.IsInstalled + " " + automation.SaveAs("out.xls", 2003));
            }
        }
    }
}

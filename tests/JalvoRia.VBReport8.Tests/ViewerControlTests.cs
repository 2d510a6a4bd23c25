/*
 * Drives a ViewerControl inside a real Form over a three-page invoice report. Toolbar items are
 * found by their Japanese texts, modal dialogs are answered from a timer, and the preview is
 * checked by counting dark pixels. Printing goes to the CUPS queue "PDF": new files in ~/PDF are
 * found by comparing the folder before and after, and are read with pdftotext. Saving writes xls,
 * pdf and bmp files into a per-test temporary folder. The constructor builds the form, report and
 * document each test starts from, and Dispose removes the form, then the report, then the folder.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Xls;
using Xunit;

// The windows of these tests and the designer's share Mono's one X connection and Application.OpenForms: one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// The viewer's jobs on a three-page report (invoices of Templates/report.xls): preview, print to the
    /// CUPS queue "PDF" (cups-pdf writes each job to ~/PDF, read back with pdftotext) and save.
    /// </summary>
    public class ViewerControlTests : IDisposable
    {
        /// <summary>
        /// Each print test looks for these names to pick out its own job among others on the shared
        /// queue.
        /// </summary>
        private static readonly string[] Customers = { "Alpha Trading", "Beta Works", "Gamma Store" };
        /// <summary>
        /// The folder cups-pdf writes each job to.
        /// </summary>
        private static readonly string PdfDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF");
        private readonly string dir = Path.Combine(Path.GetTempPath(), "viewer-" + Guid.NewGuid().ToString("N"));
        private readonly CellReport report = new CellReport();
        private readonly Form form = new Form { Size = new Size(800, 700) };
        private readonly ViewerControl viewer = new ViewerControl { Dock = DockStyle.Fill };

        public ViewerControlTests()
        {
            Directory.CreateDirectory(dir);
            report.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "report.xls");
            form.Controls.Add(viewer);
            // The document is the report named "viewer"; PrintOut("viewer", ...) later refers to
            // it by that name.
            viewer.Document = Invoices("viewer");
            form.Show();
            // DoEvents lets the shown form lay out and paint before the tests read sizes, states
            // or pixels.
            Application.DoEvents();
        }

        /// <summary>The report named name: an invoice page for each customer.</summary>
        private Document Invoices(string name)
        {
            report.Report.Start(name);
            report.Report.File();
            report.Page.Start("Invoice", "1");
            for (int i = 0; i < Customers.Length; i++)
            {
                if (i > 0) { report.Page.Next(); }
                report.Cell("**customer").Value = Customers[i];
            }
            report.Page.End();
            report.Report.End();
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            return report.GetDocument(name);
        }

        public void Dispose()
        {
            // Disposing the form also disposes the viewer inside it.
            form.Dispose();
            report.Dispose();
            Directory.Delete(dir, true);
        }

        private ToolStripItem Item(string text)
        {
            // A StatusStrip is also a ToolStrip, so the toolbar is the first ToolStrip that isn't
            // one.
            ToolStrip bar = viewer.Controls.OfType<ToolStrip>().First(s => !(s is StatusStrip));
            return bar.Items.Cast<ToolStripItem>().First(i => i.Text == text);
        }

        private void Click(string text)
        {
            // DoEvents after the click runs the queued messages, so the viewer's state and drawing
            // are up to date for the next check.
            Item(text).PerformClick();
            Application.DoEvents();
        }

        /// <summary>Runs action on the dialog named name (or with that title) once it is open (it is modal: a timer finds it).</summary>
        private static void OnDialog(string name, Action<Form> action)
        {
            // A Windows Forms timer ticks on the UI thread. It keeps ticking inside the modal
            // dialog's message loop while the click that opened the dialog is blocked.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += delegate
            {
                // A match by Text lets the file dialog be found by its title "Save As".
                Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => (f.Name == name || f.Text == name) && f.Visible);
                if (dialog != null)
                {
                    // The timer is disposed before the action runs, so the action runs once even
                    // while the dialog stays open.
                    timer.Dispose();
                    action(dialog);
                }
            };
            timer.Start();
        }

        /// <summary>The dark pixels of the preview area as drawn now: the page's text and borders.</summary>
        private int DarkPixels()
        {
            // The preview is the only child control that isn't a ToolStrip.
            Control preview = viewer.Controls.Cast<Control>().Single(c => !(c is ToolStrip));
            using (Bitmap shot = new Bitmap(preview.Width, preview.Height))
            {
                preview.DrawToBitmap(shot, new Rectangle(Point.Empty, preview.Size));
                int dark = 0;
                // A pixel counts as dark when its brightness is below 0.3; a 20-pixel band at the
                // right and at the bottom is left out of the count.
                for (int y = 0; y < shot.Height - 20; y++)
                {
                    for (int x = 0; x < shot.Width - 20; x++)
                    {
                        dark += shot.GetPixel(x, y).GetBrightness() < 0.3f ? 1 : 0;
                    }
                }
                return dark;
            }
        }

        private static T Find<T>(Form dialog, string name) where T : Control
        {
            // Controls.Find with true searches nested containers too. Indexing [0] throws when no
            // control has that name.
            return (T)dialog.Controls.Find(name, true)[0];
        }

        private static string[] PdfFiles()
        {
            // Gives an empty list while cups-pdf hasn't made the folder yet.
            return Directory.Exists(PdfDir) ? Directory.GetFiles(PdfDir, "*.pdf") : new string[0];
        }

        /// <summary>Waits for cups-pdf to write this test's next job (other test projects print to the same queue)
        /// and returns its text (pages split by form feeds).</summary>
        private static string NextPrintedPdf(string[] before)
        {
            // 300 rounds of at least 100 ms, plus the reads, before the TimeoutException.
            for (int i = 0; i < 300; i++)
            {
                foreach (string file in PdfFiles().Except(before))
                {
                    // The pause gives cups-pdf time to finish the file before pdftotext reads it.
                    Thread.Sleep(500);
                    string text = PdfText(file);
                    // A new file with none of the customers belongs to another job. It is added to
                    // before, so it isn't read again.
                    if (Customers.Any(text.Contains)) { return text; }
                    before = before.Concat(new[] { file }).ToArray();
                }
                Thread.Sleep(100);
            }
            throw new TimeoutException("no PDF from the printer in " + PdfDir);
        }

        private static string PdfText(string file)
        {
            // Standard output is read to the end before WaitForExit, so a full pipe can't block
            // pdftotext.
            Process process = Process.Start(new ProcessStartInfo("pdftotext", "\"" + file + "\" -") { UseShellExecute = false, RedirectStandardOutput = true });
            string text = process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            return text;
        }

        private static string[] Pages(string text)
        {
            // Splitting on form feeds leaves an empty piece after the last page. Blank pieces are
            // dropped, so the array's length is the page count.
            return text.Split('\f').Where(p => p.Trim().Length > 0).ToArray();
        }

        [Fact]
        public void PreviewMovesThroughPagesZoomsAndDrawsThePage()
        {
            Assert.Equal(1, viewer.ViewPage);
            Assert.Equal(3, viewer.PageCount);
            Click("次のページ");
            Assert.Equal(2, viewer.ViewPage);
            Click("最後のページ");
            Assert.Equal(3, viewer.ViewPage);
            // On the last page the next-page button is disabled.
            Assert.False(Item("次のページ").Enabled);
            Click("前のページ");
            Assert.Equal(2, viewer.ViewPage);
            Click("最初のページ");
            Assert.Equal(1, viewer.ViewPage);

            // The viewer opens fitted to the whole page, with OverFit true. Zoom moves in steps of
            // 10: one zoom-in and two zoom-outs leave whole - 10, and OverFit is then false.
            Assert.True(viewer.OverFit);
            int whole = viewer.ViewZoom;
            Click("拡大");
            Assert.Equal(whole + 10, viewer.ViewZoom);
            Click("縮小");
            Click("縮小");
            Assert.Equal(whole - 10, viewer.ViewZoom);
            Assert.False(viewer.OverFit);
            Click("横幅に合わせる");
            // Fitting the width of a portrait page zooms in further than fitting the whole page.
            Assert.True(viewer.ViewZoom > whole);
            Click("ページ全体");
            Assert.Equal(whole, viewer.ViewZoom);

            // With the frame off, the dark pixels come only from the page's text and borders.
            viewer.ShowReportFrame = ReportFrame.None;
            Assert.True(DarkPixels() > 500);
            // Clear empties the viewer: no pages and nothing dark in the preview.
            viewer.Clear();
            Assert.Equal(0, viewer.PageCount);
            Assert.Equal(0, DarkPixels());

            viewer.ToolBarIcon = ToolBarIcon.Large;
            // The save button's icon is 32 pixels wide with Large icons and 16 with Small.
            Assert.Equal(32, Item("保存").Image.Width);
            viewer.ToolBarIcon = ToolBarIcon.Small;
            Assert.Equal(16, Item("保存").Image.Width);
        }

        [Fact]
        public void PrintsRangesCopiesAndCurrentPageToThePrinter()
        {
            string[] before = PdfFiles();
            // "1,3-" means page 1 and page 3 onward, that is pages 1 and 3, in 2 copies: 4 pages.
            // pages[0] and pages[1] hold customers 0 and 2, so each copy has the whole range.
            report.Report.PrintOut("PDF", "1,3-", 2);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            string[] pages = Pages(NextPrintedPdf(before));
            Assert.Equal(4, pages.Length);
            Assert.Contains(Customers[0], pages[0]);
            Assert.Contains(Customers[2], pages[1]);
            Assert.DoesNotContain(Customers[1], string.Join("", pages));

            // the print button's dialog: the page being viewed
            viewer.ViewPage = 2;
            // The handler is set up before the click, because the click blocks until the modal
            // dialog closes.
            OnDialog("PrintSetDialog", dialog =>
            {
                Find<RadioButton>(dialog, "radioViewPage").Checked = true;
                Find<Button>(dialog, "buttonPrint").PerformClick();
            });
            before = PdfFiles();
            ((ToolStripSplitButton)Item("印刷")).PerformButtonClick();
            pages = Pages(NextPrintedPdf(before));
            Assert.Single(pages);
            Assert.Contains(Customers[1], pages[0]);

            Assert.True(viewer.SetPrinter(false, "PDF"));
            before = PdfFiles();
            // Pages "2-" of the report named viewer are pages 2 and 3, so 2 pages, with Gamma on
            // the second.
            viewer.PrintOut("viewer", "2-");
            Assert.Equal(ExceptionErrorCode.Success, viewer.ErrorNo);
            pages = Pages(NextPrintedPdf(before));
            Assert.Equal(2, pages.Length);
            Assert.Contains(Customers[2], pages[1]);

            // An unknown queue makes SetPrinter return false with InvalidPrinter, and the PrintOut
            // after it also reports InvalidPrinter.
            Assert.False(viewer.SetPrinter(false, "NoSuchPrinter"));
            Assert.Equal(ExceptionErrorCode.InvalidPrinter, viewer.ErrorNo);
            viewer.PrintOut();
            Assert.Equal(ExceptionErrorCode.InvalidPrinter, viewer.ErrorNo);
            // Through CellReport the same unknown printer gives PrintFailed.
            report.Report.PrintOut("NoSuchPrinter", "1", 1);
            Assert.Equal(ErrorNo.PrintFailed, report.ErrorNo);
        }

        [Fact]
        public void PrintButtonWithNoCopiesKeepsTheDialogOpen()
        {
            // Abort is only a starting value; the check against None then shows the dialog's
            // result was really read after the click.
            DialogResult result = DialogResult.Abort;
            OnDialog("PrintSetDialog", dialog =>
            {
                Find<TextBox>(dialog, "textCopies").Text = "";
                Find<Button>(dialog, "buttonPrint").PerformClick();
                // The result is read right after the print click, while the dialog is still open.
                // Cancel then closes it, so the blocked click in the test can return.
                result = dialog.DialogResult;
                Find<Button>(dialog, "buttonCancel").PerformClick();
            });
            ((ToolStripSplitButton)Item("印刷")).PerformButtonClick();
            Assert.Equal(DialogResult.None, result);
        }

        [Fact]
        public void PrintsThroughExcelInExcelMode()
        {
            // ExcelMode is set before Invoices builds the document the viewer then shows.
            report.ExcelMode = true;
            Document document = Invoices("excel");
            viewer.Document = document;
            viewer.ViewPage = 2;
            bool offered = false;
            OnDialog("PrintSetDialog", dialog =>
            {
                CheckBox excel = Find<CheckBox>(dialog, "checkExcelMode");
                // The Excel option must be shown and already ticked.
                offered = excel.Visible && excel.Checked;
                Find<RadioButton>(dialog, "radioViewPage").Checked = true;
                Find<TextBox>(dialog, "textCopies").Text = "2";
                Find<Button>(dialog, "buttonPrint").PerformClick();
            });
            ((ToolStripSplitButton)Item("印刷")).PerformButtonClick();
            Assert.True(offered);
            Assert.Equal(ExceptionErrorCode.Success, viewer.ErrorNo);
            // Excel (the stand-in beside the tests) records the page it printed beside the page's book
            Assert.Contains("\tpages=1-1\tfirst page number=2\tcopies=2\tprinter=" + viewer.PrinterName + "\t",
                File.ReadAllText(document.ReportInfo[1].fileName + ".printout.txt"));
            File.Delete(document.ReportInfo[1].fileName + ".printout.txt");
        }

        [Fact]
        public void SavesTheReportAsOneBookAndPdfAndAbortsOnAnUnwritableFile()
        {
            string xls = Path.Combine(dir, "all.xls");
            viewer.SaveAs(xls, ExcelVersion.Ver2003);
            Assert.Equal(ExceptionErrorCode.Success, viewer.ErrorNo);
            // IsSaved is set by the successful save.
            Assert.True(viewer.IsSaved);
            XlsCore book = new XlsCore(800912677);
            // ReadBook's 0 is the success the test needs. SheetCount 3 shows that the three pages
            // were merged into one book.
            Assert.Equal(0, book.ReadBook(xls));
            Assert.Equal(3, book.SheetCount);
            book.CloseBook(false);

            string pdf = Path.Combine(dir, "all.pdf");
            Assert.Equal(ExceptionErrorCode.Success, viewer.SavePDF(pdf));
            string[] pages = Pages(PdfText(pdf));
            Assert.Equal(3, pages.Length);
            Assert.Contains(Customers[2], pages[2]);

            // the save button with SaveKind BMP: one bitmap a page, through the file dialog (Mono's "Save As")
            viewer.SaveKind = SaveKind.BMP;
            OnDialog("Save As", dialog =>
            {
                Control[] all = dialog.Controls.Cast<Control>().ToArray();
                // The file name box is taken as the editable combo box whose type is exactly
                // ComboBox.
                all.OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = Path.Combine(dir, "page.bmp");
                all.OfType<Button>().First(b => b.Text == "Save").PerformClick();
            });
            Click("保存");
            string[] bitmaps = Directory.GetFiles(dir, "page*.bmp").OrderBy(f => f).ToArray();
            // From "page.bmp" the viewer writes one file per page, numbered with five digits:
            // page00001.bmp to page00003.bmp.
            Assert.Equal(new[] { "page00001.bmp", "page00002.bmp", "page00003.bmp" }, bitmaps.Select(Path.GetFileName));
            using (Bitmap page = new Bitmap(bitmaps[0]))
            {
                // The first bitmap is a portrait page: taller than it is wide.
                Assert.True(page.Height > page.Width);
            }

            viewer.SaveAs(Path.Combine(dir, "no", "such", "dir.xls"), ExcelVersion.Ver2003);
            // A folder that doesn't exist gives SaveAbort, while IsSaved stays true from the
            // earlier save.
            Assert.Equal(ExceptionErrorCode.SaveAbort, viewer.ErrorNo);
            Assert.True(viewer.IsSaved);
            // SavePDF also returns its error code, here SaveAbort.
            Assert.Equal(ExceptionErrorCode.SaveAbort, viewer.SavePDF(Path.Combine(dir, "no", "such", "dir.pdf")));
        }
    }
}

/*
 * Drives XlsReportForm end to end: Build calls the form's methods in report order to fill two
 * invoice pages and two label pages, and each test then shows the viewer, prints, saves, or checks
 * error codes. Results are read back with outside tools: pdftotext and pdfimages for PDFs, and
 * headless LibreOffice, which turns saved books into CSV. Each test gets its own form and
 * temporary folder, and both are disposed afterwards. A printed job is found by taking a snapshot
 * of the PDF folder before printing and searching new files for a marker text.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using BeXlsReport8;
using JalvoRia.VBReport8;
using Xunit;

namespace BeXlsReport8.Tests
{
    /// <summary>
    /// XlsReportForm driven as its caller drives it: two invoices of Templates/invoice.xls and their labels (4 pages).
    /// Printing goes to the CUPS queue "PDF" (cups-pdf writes each job to ~/PDF).
    /// </summary>
    public class XlsReportFormTests : IDisposable
    {
        /// <summary>
        /// Templates are looked for beside the test assembly.
        /// </summary>
        private static readonly string Templates = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates");
        private static readonly string PdfDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF");
        private readonly string dir = Path.Combine(Path.GetTempPath(), "forms-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// xUnit builds a new instance for each test, so no test sees another test's report.
        /// </summary>
        private readonly XlsReportForm form = new XlsReportForm();

        public XlsReportFormTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            form.Dispose();
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// The order matters: template path and scale mode come first, then ReportStart, then
        /// PageBegin before any page attribute or cell call. PageNext adds the second invoice page,
        /// and a second PageBegin starts the labels, which gives the 4 pages the viewer test
        /// counts.
        /// </summary>
        private void Build()
        {
            form.SetExcelPath(Path.Combine(Templates, "invoice.xls"));
            form.SetScaleMode(6);
            form.ReportStart("invoice");
            form.PageBegin("Invoice", "1");
            form.PageAttrSize(1, 100, 9);
            form.PageAttrMargin(20, 20, 25, 25, 10, 10);
            form.PageAttrHeader("", "&A", "");
            form.PageAttrFooter("", "&P / &N", "");
            form.PageAttrCenter(true, false);
            string[] customers = { "Kappa Forms", "Lambda Forms" };
            for (int i = 0; i < customers.Length; i++)
            {
                // Each customer after the first starts a new Invoice page.
                if (i > 0) { form.PageNext(); }
                form.SetSheetName(customers[i]);
                // Template rows (0-based): 4 and 5 blank, 5 header, 6 item, 7 total; column 4 memo.
                form.RowInsert(1);
                // The fixed addresses A6 to D8 below depend on the layout these row and column
                // edits leave. Reordering or dropping one of them moves those cells.
                form.RowDelete(4, 2);
                form.ColumnDelete(4);
                form.ColumnCopy(3);
                form.ColumnInsertCopied(4);
                form.RowCopy(5);
                form.RowInsertCopied(6, 1);
                form.SetCellValue("**customer", 0, 0, customers[i]);
                // With the format below, the viewer shows this date as 2026/12/15.
                form.SetCellValue("**date", 0, 0, new DateTime(2026, 12, 15));
                form.CellAttrFormat("**date", 0, 0, "yyyy/mm/dd");
                form.SetCellValue("A6", 0, 0, "apple");
                // The first customer orders 3 apples and the second 4. With 2 pears at 1000.0 the
                // totals are 3 x 120.5 + 2000 = 2,361.5 and 4 x 120.5 + 2000 = 2,482.0, which
                // later asserts look for.
                form.SetCellValue("B6", 0, 0, 3 + i);
                form.SetCellValue("C6", 0, 0, 120.5);
                form.SetCellValue("A7", 0, 0, "pear");
                form.SetCellValue("B7", 0, 0, 2);
                form.SetCellValue("C7", 0, 0, 1000.0);
                form.SetCellFunc("D6", 0, 0, "B6*C6");
                // The offset of one row from D6 puts B7*C7 in D7, so SUM(D6:D7) in D8 adds both
                // item lines.
                form.SetCellFunc("D6", 0, 1, "B7*C7");
                form.SetCellFunc("D8", 0, 0, "SUM(D6:D7)");
                form.CellAttrFormat("C6:D8", 0, 0, "#,##0.0");
                form.CellAttrLineBottom("A8:D8", 0, 0, 6, 1);
                form.CellPosHorz("A5:D5", 0, 0, 2);
                form.CellAttrJoint("A1:C1", 0, 0, true);
                form.CellAttrBackColor("D8", 0, 0, 6);
                // The logo is what the viewer test finds as an image shape and the PDF test as an
                // image.
                form.CellDraw("D1", 0, 0, Path.Combine(Templates, "logo.png"), 0, 0, 40, 20);
            }
            form.PageBegin("Label", "1");
            // With the PageNext below, the labels become pages 3 and 4, and page 4 carries the
            // second name that the print test asks for.
            form.PageRepeat(3);
            form.SetCellValue("**name", 0, 0, "Kappa Forms");
            form.PageNext();
            form.SetCellValue("**name", 0, 0, "Lambda Forms");
        }

        /// <summary>
        /// Standard output is read to the end before WaitForExit, so a child that writes more than
        /// the pipe holds cannot block both processes.
        /// </summary>
        private static string Run(string file, string arguments)
        {
            Process process = Process.Start(new ProcessStartInfo(file, arguments) { UseShellExecute = false, RedirectStandardOutput = true });
            string text = process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            return text;
        }

        private static string[] PdfFiles()
        {
            // A missing folder counts as no files, so the snapshot also works before cups-pdf has
            // made ~/PDF.
            return Directory.Exists(PdfDir) ? Directory.GetFiles(PdfDir, "*.pdf") : new string[0];
        }

        private static string[] PdfPages(string file)
        {
            // With "-" as its output, pdftotext writes to standard output and ends each page with
            // a form feed. Splitting on the form feed and dropping blank pieces removes the empty
            // piece after the last page.
            return Run("pdftotext", "\"" + file + "\" -").Split('\f').Where(p => p.Trim().Length > 0).ToArray();
        }

        /// <summary>The pages of the next job cups-pdf writes with marker in it (other jobs may print at the same time).</summary>
        private static string[] NextPrintedPdf(string[] before, string marker)
        {
            // 300 rounds of 100 ms give about 30 seconds plus the time spent reading files.
            for (int i = 0; i < 300; i++)
            {
                Thread.Sleep(100);
                foreach (string file in PdfFiles().Except(before))
                {
                    // Gives cups-pdf time to finish writing a new file before it is read.
                    Thread.Sleep(500);
                    string[] pages = PdfPages(file);
                    if (pages.Any(p => p.Contains(marker))) { return pages; }
                    // A new file without the marker belongs to another job. Adding it to before
                    // stops it from being read again.
                    before = before.Concat(new[] { file }).ToArray();
                }
            }
            throw new TimeoutException("no PDF with " + marker + " from the printer in " + PdfDir);
        }

        [Fact]
        public void FormOpensOnTheReportItsMethodsBuilt()
        {
            Build();
            Assert.Equal(0, form.GetErrorNo());
            // With these two settings the viewer shows a disabled print button and no save button,
            // as the asserts below expect.
            form.PrintStatus = 1;
            form.OutputStatus = 2;
            form.SetOptionViewCaption("Invoices");
            form.Show();
            // Runs the pending window messages so that Show's work is done before the controls are
            // read.
            Application.DoEvents();

            ViewerControl viewer = (ViewerControl)form.Controls.Find("viewerControl1", true)[0];
            Assert.Equal("Invoices", form.Text);
            Assert.Equal(4, viewer.PageCount);
            Assert.True(viewer.Enabled);
            Assert.True(viewer.OverFit);
            Assert.False(viewer.EnablePrintButton);
            Assert.True(viewer.ShowPrintButton);
            Assert.False(viewer.ShowSaveButton);
            // Pages is zero-based, so index 1 is the second invoice.
            ViewData second = viewer.Document.Pages[1];
            string[] texts = second.cellTextInfoList.SelectMany(t => t.textInfoList).Select(t => t.text).ToArray();
            Assert.Contains("Lambda Forms", texts);
            Assert.Contains("2026/12/15", texts);
            // 4 x 120.5 + 2 x 1000, through the inserted copy of the item row.
            Assert.Contains("2,482.0", texts);
            Assert.Contains(second.shapeInfo, s => s.image != null);
        }

        [Fact]
        public void OutputPrintsTheAskedPagesOnThePdfPrinter()
        {
            Build();
            string[] before = PdfFiles();
            // Pages 2 and 4 are the second invoice and the second label, both for the second
            // customer. The job's first page must hold no text of the first customer.
            form.Output("2,4");
            Assert.Equal(0, form.GetErrorNo());
            string[] pages = NextPrintedPdf(before, "Lambda Forms");
            Assert.Equal(2, pages.Length);
            Assert.Contains("Lambda Forms", pages[0]);
            Assert.DoesNotContain("Kappa", pages[0]);
            Assert.Contains("Lambda Forms", pages[1]);
        }

        [Fact]
        public void SaveAsWritesBooksLibreOfficeOpensAndWritePdfThePdf()
        {
            Build();
            // Each year value writes one .xls through SaveAs, and the same three names feed
            // LibreOffice below.
            foreach (int year in new[] { 2000, 2002, 2003 })
            {
                form.SaveAs(Path.Combine(dir, "out" + year + ".xls"), year);
            }
            // WritePDF returns 0 when it succeeds.
            Assert.Equal(0, form.WritePDF(Path.Combine(dir, "out.pdf"), 2, 90));
            // A LibreOffice profile inside the temporary folder keeps the conversion away from the
            // user's own profile, and the profile is deleted with the folder.
            Run("libreoffice", "-env:UserInstallation=file://" + dir + "/lo --headless --convert-to csv --outdir \"" + dir + "\" "
                + string.Join(" ", new[] { 2000, 2002, 2003 }.Select(y => "\"" + Path.Combine(dir, "out" + y + ".xls") + "\"")));
            foreach (int year in new[] { 2000, 2002, 2003 })
            {
                // The first sheet, as LibreOffice reads it: Kappa Forms' invoice with the total of its items.
                string csv = File.ReadAllText(Path.Combine(dir, "out" + year + ".csv"));
                Assert.Contains("Kappa Forms", csv);
                // The thousands separator may appear or not; 3 x 120.5 + 2 x 1000 = 2361.5.
                Assert.Matches(@"2,?361\.5", csv);
            }
            string[] pdf = PdfPages(Path.Combine(dir, "out.pdf"));
            Assert.Equal(4, pdf.Length);
            Assert.Contains("Kappa Forms", pdf[0]);
            // The picture as the PNG asked for (Flate, "image" in pdfimages' list), not the viewer's JPEG.
            Assert.Contains(" image  yes", Run("pdfimages", "-list \"" + Path.Combine(dir, "out.pdf") + "\""));
        }

        [Fact]
        public void BadStepsGiveTheirErrorCodes()
        {
            form.SetExcelPath(Path.Combine(Templates, "invoice.xls"));
            form.ReportStart("invoice");
            form.PageBegin("NoSuchSheet", "1");
            // The failed PageBegin leaves its code readable through GetErrorNo.
            Assert.Equal((int)ErrorNo.SheetNotFound, form.GetErrorNo());
            Assert.NotEqual("", form.GetErrorMessage());
            form.PageBegin("Invoice", "1");
            // A1-style addresses start at row 1, so row 0 gives InvalidCell.
            form.SetCellValue("ZZZ0", 0, 0, 1);
            Assert.Equal((int)ErrorNo.InvalidCell, form.GetErrorNo());
        }

        private class Caller : Form
        {
            /// <summary>
            /// Counts each message with id 0x8001 that reaches this window, and passes every
            /// message on to the base handler.
            /// </summary>
            public int Received;

            protected override void WndProc(ref Message m)
            {
                if (m.Msg == 0x8001) { Received++; }
                base.WndProc(ref m);
            }
        }

        [Fact]
        public void CustomSaveButtonAndMenuSendTheMessageToTheCallerWindow()
        {
            using (Caller caller = new Caller())
            {
                // The window, message id and custom-save flag are set before Build and Show. The
                // id is the same one Caller counts.
                form.SendWnd = caller.Handle;
                form.SaveMessageID = 0x8001;
                form.SaveCustom = true;
                Build();
                form.Show();
                Application.DoEvents();
                ((Button)form.Controls.Find("buttonSave", true)[0]).PerformClick();
                // One message arrives per click: first the save button, then the first item of the
                // first top-level menu.
                Assert.Equal(1, caller.Received);
                ((MenuStrip)form.Controls.Find("menuStrip1", true)[0]).Items.OfType<ToolStripMenuItem>().First().DropDownItems[0].PerformClick();
                Assert.Equal(2, caller.Received);
            }
        }
    }
}

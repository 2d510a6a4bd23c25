/*
 * Builds invoice reports from report.xls or report.xlsx with CellReport and saves them through
 * Report.SavePDF, either to a temporary file or to a MemoryStream. The output is checked two ways:
 * page counts and metadata through PDFsharp, and page text through the pdftotext command. Each
 * test instance has its own file name and report, and Dispose disposes the report and deletes the
 * file. The tests cover Japanese text and formatted numbers, page numbering across sheets, a
 * date's width under a chosen font, encryption and metadata options, a save stopped from the
 * PDFPageSaved event, and a save to a missing folder.
 */
using System;
using System.Diagnostics;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using JalvoRia.VBReport8;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// A report from Templates/report.xls saved as PDF (Report.SavePDF); the PDFs are read back with
    /// PDFsharp and poppler's pdftotext.
    /// </summary>
    public class PdfTests : IDisposable
    {
        private static readonly string Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "report.xls");
        /// <summary>
        /// The GUID keeps the PDF file of each test instance apart.
        /// </summary>
        private readonly string file = Path.Combine(Path.GetTempPath(), "pdftest-" + Guid.NewGuid().ToString("N") + ".pdf");
        private readonly CellReport report = new CellReport();

        public void Dispose()
        {
            report.Dispose();
            // File.Delete does nothing for a missing file, so tests that only write to a stream
            // still end cleanly.
            File.Delete(file);
        }

        /// <summary>Two invoices: a Japanese name, numbers in their format and a SUM (and a picture file, if given).</summary>
        private void Invoices(string picture = null)
        {
            report.FileName = Template;
            report.Report.Start("pdf");
            report.Report.File();
            // The Japanese name needs a CJK font in the PDF, and "&" must come through as plain
            // text.
            string[] customers = { "山田商店", "Smith & Co." };
            report.Page.Start("Invoice", "1");
            for (int i = 0; i < customers.Length; i++)
            {
                // The first customer uses the page Start made; each further customer gets a new
                // page from Next.
                if (i > 0) { report.Page.Next(); }
                report.Cell("**customer").Value = customers[i];
                // C7 gets 1200.5 and then 2401. The SUM in D10 with format "#,##0.00" shows
                // "1,200.50" and "2,401.00", the texts the first test looks for.
                report.Cell("C7").Value = 1200.5 * (i + 1);
                report.Cell("D10").Func("SUM(C7:C9)", null);
                report.Cell("D10").Attr.Format = "#,##0.00";
                // When a picture path is given, each invoice gets the picture at A12.
                if (picture != null) { report.Cell("A12").Drawing.AddImage(picture); }
            }
            report.Page.End();
            report.Report.End();
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
        }

        [Fact]
        public void SavePdfWritesAPageAReportPageWithTheCellTexts()
        {
            Invoices();
            report.Report.SavePDF(file);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            // Import mode is enough to count pages: 2, one for each invoice.
            Assert.Equal(2, PdfReader.Open(file, PdfDocumentOpenMode.Import).PageCount);
            // -layout keeps the cells' columns, and "-" sends the text to standard output. The
            // output is read to the end before WaitForExit, so a full pipe can't block pdftotext.
            Process pdftotext = Process.Start(new ProcessStartInfo("pdftotext", "-layout \"" + file + "\" -") { RedirectStandardOutput = true, UseShellExecute = false });
            string text = pdftotext.StandardOutput.ReadToEnd();
            pdftotext.WaitForExit();
            Assert.Contains("山田商店", text);
            Assert.Contains("Smith & Co.", text);
            Assert.Contains("1,200.50", text);
            Assert.Contains("2,401.00", text);
            // "Page 1" comes from the template's page numbering.
            Assert.Contains("Page 1", text);
        }

        [Theory]
        [InlineData("report.xls")]
        [InlineData("report.xlsx")]
        public void PageNumbersStartAtTheSheetsFirstPageNumber(string template)
        {
            // Invoice sets first page number 1: each invoice sheet counts from 1 (the first one
            // runs to two pages); List sets none and goes on from the page before it.
            report.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", template);
            report.Report.Start("pdf");
            report.Report.File();
            report.Page.Start("Invoice", "1");
            // A value as low as A70 makes the first invoice run over two pages.
            report.Cell("A70").Value = "end";
            report.Page.Next();
            report.Page.Attr.Size(PaperKind.A4);  // leaves the first page number as it is
            report.Page.Start("List", "1");
            report.Report.End();
            report.Report.SavePDF(file);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            Process pdftotext = Process.Start(new ProcessStartInfo("pdftotext", "\"" + file + "\" -") { RedirectStandardOutput = true, UseShellExecute = false });
            // pdftotext separates pages with form feeds. Expected: the first invoice gives Page 1
            // and Page 2, the second invoice restarts at Page 1, and List goes on from it with
            // Page 2.
            string[] pages = pdftotext.StandardOutput.ReadToEnd().Split('\f');
            pdftotext.WaitForExit();
            // Regex.Match gives an empty string for a page with no "Page n", which makes the
            // comparison fail.
            Assert.Equal(new[] { "Page 1", "Page 2", "Page 1", "Page 2" },
                pages.Take(4).Select(page => System.Text.RegularExpressions.Regex.Match(page, @"Page \d+").Value).ToArray());
        }

        /// <summary>An Arial date that fits its column in Excel fits in the PDF (Liberation Sans, not the wider IPA Gothic).</summary>
        [Fact]
        public void ADateThatFitsItsArialCellIsNotShownAsSharps()
        {
            report.FileName = Template;
            report.Report.Start("pdf");
            report.Report.File();
            report.Page.Start("Invoice", "1");
            // The date goes in through its marker, and that cell is then styled through its
            // address B4.
            report.Cell("**date").Value = new DateTime(2024, 12, 31);
            report.Cell("B4").Attr.Format = "yyyy/mm/dd";
            report.Cell("B4").Attr.FontName = "Arial";
            // The column is 10.5 wide; the text check shows that "2024/12/31" fits it in the PDF,
            // instead of the cell being filled with # marks.
            report.Cell("B4").ColWidth = 10.5;
            report.Page.End();
            report.Report.End();
            report.Report.SavePDF(file);
            Process pdftotext = Process.Start(new ProcessStartInfo("pdftotext", "\"" + file + "\" -") { RedirectStandardOutput = true, UseShellExecute = false });
            string text = pdftotext.StandardOutput.ReadToEnd();
            pdftotext.WaitForExit();
            Assert.Contains("2024/12/31", text);
        }

        [Fact]
        public void PdfOptionsGiveMetadataAndAUserPassword()
        {
            // a 16-bit PNG, which PDFsharp doesn't read: it goes into the PDF as an 8-bit picture
            string picture = Path.ChangeExtension(file, ".png");
            File.WriteAllBytes(picture, Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABEAIAAADA54+dAAAADUlEQVR4nGP4/58BCAAK/AH/E8mFCQAAAABJRU5ErkJggg=="));
            Invoices(picture);
            // The picture file is removed before SavePDF, so the report must already hold the
            // picture's contents.
            File.Delete(picture);
            report.PDF.Title = "請求書";
            report.PDF.Author = "Tester";
            report.PDF.Subject = "Invoices";
            report.PDF.Application = "PdfTests";
            report.PDF.ImageType = ImageType.PNG;
            // RC4 128-bit encryption with a user password; Permit allows printing only.
            report.PDF.EncryptionType = PDFEncryptionType.RC4_128;
            report.PDF.UserPassword = "secret";
            report.PDF.Permit = PDFPermit.Print;
            MemoryStream stream = new MemoryStream();
            report.Report.SavePDF(stream);
            Assert.Equal(ErrorNo.OK, report.ErrorNo);
            // Opened without the password the PDF throws PdfReaderException, which shows the user
            // password took effect.
            Assert.Throws<PdfReaderException>(() => PdfReader.Open(new MemoryStream(stream.ToArray()), PdfDocumentOpenMode.Import));
            // Each open gets its own MemoryStream over the saved bytes, starting at position 0.
            PdfDocument pdf = PdfReader.Open(new MemoryStream(stream.ToArray()), "secret", PdfDocumentOpenMode.Import);
            Assert.Equal("請求書", pdf.Info.Title);
            Assert.Equal("Tester", pdf.Info.Author);
            Assert.Equal("Invoices", pdf.Info.Subject);
            // The Application option comes back as the PDF's Creator entry.
            Assert.Equal("PdfTests", pdf.Info.Creator);
        }

        [Fact]
        public void AStoppedSaveAndABadPathEndWithTheirErrors()
        {
            Invoices();
            int pages = 0;
            // The handler records the page number and asks to stop, so the save ends after the
            // first page.
            PDFPageSavedEventHandler stop = (s, e) => { pages = e.PageNumber; e.Stop = true; };
            report.PDFPageSaved += stop;
            MemoryStream stream = new MemoryStream();
            report.Report.SavePDF(stream);
            Assert.Equal(ErrorNo.UserStopped, report.ErrorNo);
            Assert.Equal(1, pages);
            // The stopped save wrote nothing to the stream.
            Assert.Equal(0, stream.Length);

            report.PDFPageSaved -= stop;
            // With the handler removed, the save runs as far as writing, and a folder that doesn't
            // exist gives WriteFailed.
            report.Report.SavePDF(Path.Combine(Path.GetTempPath(), "no-such-folder-" + Guid.NewGuid().ToString("N"), "x.pdf"));
            Assert.Equal(ErrorNo.WriteFailed, report.ErrorNo);
        }
    }
}

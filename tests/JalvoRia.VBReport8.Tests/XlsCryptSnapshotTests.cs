/*
 * Runs three XlsCore jobs. The first opens password-protected xls templates and saves them without
 * protection. The second writes several filled copies of one template page into a snapshot stream
 * and then saves a single copy as a book. The third formats numbers with FormatCellData and
 * reports the chosen colour and whether the result is a date. Each test gets its own temporary
 * folder, made by the constructor and removed by Dispose.
 */
using System;
using System.IO;
using JalvoRia.VBReport8;
using JalvoRia.VBReport8.Xls;
using Xunit;

namespace JalvoRia.VBReport8.Tests
{
    /// <summary>
    /// Password-protected templates, report snapshots and number formats through XlsCore.
    /// </summary>
    public class XlsCryptSnapshotTests : IDisposable
    {
        private const int ComponentKey = 800912677;
        private readonly string dir = Path.Combine(Path.GetTempPath(), "xlscrypt-" + Guid.NewGuid().ToString("N"));

        public XlsCryptSnapshotTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private string Out(string name)
        {
            return Path.Combine(dir, name);
        }

        /// <summary>
        /// The three files are named after xls encryption schemes, and each opens with the password
        /// secret.
        /// </summary>
        [Theory]
        [InlineData("crypt-xor.xls")]
        [InlineData("crypt-rc4.xls")]
        [InlineData("crypt-cryptoapi.xls")]
        public void ProtectedTemplateOpensWithItsPasswordAndSavesPlain(string file)
        {
            string template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", file);
            XlsCore wrong = new XlsCore(ComponentKey);
            // Secret with a capital letter fails: OpenBook returns the negated OpenFailed code and
            // ErrorNo holds OpenFailed.
            Assert.Equal(-(int)ErrorNo.OpenFailed, wrong.OpenBook(Out("wrong.xls"), template, "Secret"));
            Assert.Equal(ErrorNo.OpenFailed, wrong.ErrorNo);

            XlsCore core = new XlsCore(ComponentKey);
            // The third argument is the template's password; ReadBook below opens the saved file
            // with none, so it is written plain.
            Assert.Equal(0, core.OpenBook(Out("plain.xls"), template, "secret"));
            Assert.Equal(new object[] { "Hello secret", 12345.5 }, new[] { core.Cell("A1").Value, core.Cell("B1").Value });
            // Only the end of A2's text is checked.
            Assert.EndsWith("line59 ", core.Cell("A2").Str);
            // Sheet 1 has a non-ASCII name and text, which must survive both the decryption and
            // the save.
            core.SheetNo = 1;
            Assert.Equal("日本語テキスト", core.Cell("C3").Str);
            core.Cell("D4").Str = "filled";
            core.CloseBook(true);
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);

            XlsCore book = new XlsCore(ComponentKey);
            Assert.Equal(0, book.ReadBook(Out("plain.xls")));
            Assert.Equal("Hello secret", book.Cell("A1").Str);
            book.SheetNo = 1;
            Assert.Equal(new[] { "Beta日本", "日本語テキスト", "filled" }, new[] { book.SheetName, book.Cell("C3").Str, book.Cell("D4").Str });
            book.CloseBook(false);
        }

        [Fact]
        public void EachSnapshotOfATemplatePageSavesAsItsOwnSheet()
        {
            XlsCore page = new XlsCore(ComponentKey);
            // A one-sheet page with a Japanese sheet name, a heading and the placeholder **no in
            // B2 serves as the template.
            page.CreateBook(Out("page.xls"), 1, (xlsVersion)0);
            page.SheetName = "帳票ページ";
            page.Cell("A1").Str = "見出し";
            page.Cell("B2").Str = "**no";
            page.CloseBook(true);

            XlsCore core = new XlsCore(ComponentKey);
            Assert.Equal(0, core.OpenBook(Out("report.xls"), Out("page.xls")));
            // The stream file that receives the snapshots is opened before SetSourceReport.
            Assert.True(core.OpenStream(Out("snapshots.bin")));
            core.SetSourceReport();
            // One offset and one size per snapshot, so any single snapshot can be saved later.
            long[] offsets = new long[3];
            int[] sizes = new int[3];
            for (int i = 0; i < 3; i++)
            {
                // Each pass loads a fresh copy of the source page, fills it, saves it into the
                // stream and releases it; LoadSourceReport returns where the snapshot starts and
                // SaveReport its size.
                offsets[i] = core.LoadSourceReport();
                // Pass i writes i + 1 into the placeholder and ページ followed by that number into
                // C3.
                core.Cell("**no").Long = i + 1;
                core.Cell("C3").Str = "ページ" + (i + 1);
                sizes[i] = core.SaveReport();
                core.ReleaseReport();
            }
            // Only the second snapshot is saved, so report.xls has one sheet holding 2 and ページ2
            // beside the template's name and heading.
            core.SaveReportFile(offsets[1], sizes[1]);
            core.CloseStream();
            Assert.Equal(ErrorNo.NoError, core.ErrorNo);

            XlsCore book = new XlsCore(ComponentKey);
            Assert.Equal(0, book.ReadBook(Out("report.xls")));
            Assert.Equal(new object[] { 1, "帳票ページ", "見出し", 2, "ページ2" },
                new[] { book.SheetCount, book.SheetName, book.Cell("A1").Value, book.Cell("B2").Value, book.Cell("C3").Value });
            book.CloseBook(false);
        }

        [Fact]
        public void NumberFormatsPickTheSectionItsColourAndDateKind()
        {
            XlsCore core = new XlsCore(ComponentKey);
            core.CreateBook(Out("format.xls"), 1, (xlsVersion)0);
            // Each row traces one choice: -1234 takes the second section and [Red] gives 10; 0
            // takes the third section, zero; 150 meets [>=100] and [Blue] gives 12; an empty
            // format falls back to built-in 9 for 25% or 14 for a date; era and literal forms give
            // dates as text; text data takes the fourth section around @.
            object[][] cases = {
                // dataType, value, format, format number, text, colour, date/time
                new object[] { 2, -1234.0, "#,##0;[Red]-#,##0", 0, "-1,234", 10, false },
                new object[] { 2, 0.0, "0.0;-0.0;\"zero\"", 0, "zero", -1, false },
                new object[] { 2, 150.0, "[>=100][Blue]\"big\";\"small\"", 0, "big", 12, false },
                new object[] { 2, 0.25, "", 9, "25%", -1, false },
                new object[] { 2, 45366.0, "", 14, "2024/3/15", -1, true },
                new object[] { 2, 45366.0, "ggge\"年\"m\"月\"d\"日\"", 0, "令和6年3月15日", -1, true },
                new object[] { 2, 45366.0, "[$-1030411]ge\\年m\\月d\\日", 0, "R6年3月15日", -1, true },
                new object[] { 2, 45366.0, "yyyy年m月d日", 0, "2024年3月15日", -1, true },
                new object[] { 1, 0.0, "0;-0;0;\"<\"@\">\"", 0, "<abc>", -1, false },
            };
            foreach (object[] c in cases)
            {
                // Colour starts at -1, which is also the expected result where the section names
                // no colour.
                int color = -1;
                bool isDateTime = false;
                // Only text data, type 1, passes the string abc; numbers pass null with the
                // double.
                string text = core.FormatCellData((int)c[0], (int)c[0] == 1 ? "abc" : null, (double)c[1], (string)c[2], (int)c[3], true, ref color, ref isDateTime);
                Assert.Equal(new object[] { c[4], c[5], c[6] }, new object[] { text, color, isDateTime });
            }
            core.CloseBook(false);
        }
    }
}

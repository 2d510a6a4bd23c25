using System;
using System.IO;
using System.Drawing.Printing;


namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Class  Report/Excel document
    /// </summary>
    public class Report
    {
        /// <summary>
        /// This is a thin facade. The underscore-prefixed members repeat their plain-named
        /// counterparts exactly.
        /// </summary>
        private CellReport parentComponent;

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="parent">container object(= CellReport class object)</param>
        public Report(CellReport parent)
        {
            parentComponent = parent;
        }

        private static byte[] ReadAllFromStream(Stream stream)
        {
            byte[] bytes = new byte[stream.Length - stream.Position];
            int total = 0, read;
            while (total < bytes.Length && (read = stream.Read(bytes, total, bytes.Length - total)) > 0)
                total += read;
            if (total < bytes.Length)
                Array.Resize(ref bytes, total);
            return bytes;
        }

        /// <summary>
        /// Report document open
        /// </summary>
        public void Start()
        {
            // Same as Start(name) with an empty name.
            parentComponent.ReportStart("");
        }

        /// <summary>
        /// Report document open
        /// </summary>
        /// <param name="name">Report file name</param>
        /// <example>
        /// <code>
        /// Report.Start()
        /// Report.Start("ReportFileName")
        /// </code>
        /// </example>
        /// <seealso cref="End"/>
        public void Start(string name)
        {
            // A null name is turned into an empty string, so ReportStart never receives null from
            // this class.
            if (name == null)
            {
                parentComponent.ReportStart("");
            }
            else
            {
                parentComponent.ReportStart(name);
            }
        }

        /// <summary>
        /// The EXCEL format woraest this report is done in written file. The file type of the generation saving which the Excle book file of pass / file name is specified is decided by the GetDefaultSheetBookType method of the Shared class on behalf of the extension. 
        /// </summary>
        public void File()
        {
            parentComponent.ReportFile();
        }

        /// <summary>
        /// A EXCEL format worksheet is written to the stream object that was passed.
        /// </summary>
        public void _File()
        {
            parentComponent.ReportFile();
        }

        /// <summary>
        /// A EXCEL format worksheet is written to the stream object that was passed.
        /// The file content passed is identified either xls file or xlsx file.
        /// </summary>
        /// <param name="stream">Object which is Stream(Sytem.IO)</param>
        public void File(Stream stream)
        {
            // Reads from the stream's current position up to Length bytes. The stream must support
            // Length, and an empty stream fails on bookBytes[0] below.
            byte[] bookBytes = ReadAllFromStream(stream);
            // D0 CF are the first bytes of an OLE compound file, which is the container of the old
            // .xls format. Anything else is treated as .xlsx, with no further check.
            if (bookBytes[0] == 0xD0 && bookBytes[1] == 0xCF)
                parentComponent.ExcelFileType = ExcelFileType.xls;
            else
                parentComponent.ExcelFileType = ExcelFileType.xlsx;
            // The file type must be set before the bytes are handed over, which is why detection
            // comes first.
            parentComponent.ReportStream(bookBytes);
        }

        /// <summary>
        /// A EXCEL format worksheet is written to the stream object that was passed.
        /// The file content passed is identified either xls file or xlsx file.
        /// </summary>
        /// <param name="stream">Object which is Stream(Sytem.IO)</param>
        public void _File(Stream stream)
        {
            // Same as File(Stream): it reads the whole stream, detects the format, then passes on
            // the bytes.
            byte[] bookBytes = ReadAllFromStream(stream);
            // The D0 CF prefix means xls; any other start means xlsx.
            if (bookBytes[0] == 0xD0 && bookBytes[1] == 0xCF)
                parentComponent.ExcelFileType = ExcelFileType.xls;
            else
                parentComponent.ExcelFileType = ExcelFileType.xlsx;
            parentComponent.ReportStream(bookBytes);
        }


        /// <summary>
        /// Report Create for XLS/XLSX
        /// </summary>
        /// <param name="version"></param>
        public void Create(ExcelVersion version)
        {
            parentComponent.ReportCreate(version);
        }


        /// <summary>
        /// Report Create for XLS/XLSX
        /// </summary>
        /// <param name="version"></param>
        public void _Create(ExcelVersion version)
        {
            parentComponent.ReportCreate(version);
        }


        /// <summary>
        /// Embeds XLS/XLSX into CELLREPORT.
        /// 
        /// em) CellReport1.Embed(File.ReadAllBytes("XSample1.xlsx"))
        /// </summary>
        /// <param name="bytes"></param>
        public void Embed(byte[] bytes)
        {
            // A null or empty array throws here, before ReportEmbed is reached. Format detection
            // uses the same two-byte check as File(Stream).
            if (bytes[0] == 0xD0 && bytes[1] == 0xCF)
                parentComponent.ExcelFileType = ExcelFileType.xls;
            else
                parentComponent.ExcelFileType = ExcelFileType.xlsx;
            // Called only after ExcelFileType is set from the bytes.
            parentComponent.ReportEmbed(bytes);
        }


        /// <summary>
        /// Embeds XLS/XLSX into CELLREPORT.
        /// 
        /// em) CellReport1.Embed(File.ReadAllBytes("XSample1.xlsx"))
        /// </summary>
        /// <param name="stream"></param>
        public void Embed(Stream stream)
        {
            // Buffers the whole stream from its current position, then reuses the byte-array
            // detection logic.
            byte[] bookBytes = ReadAllFromStream(stream);
            if (bookBytes[0] == 0xD0 && bookBytes[1] == 0xCF)
                parentComponent.ExcelFileType = ExcelFileType.xls;
            else
                parentComponent.ExcelFileType = ExcelFileType.xlsx;
            // Called after the file type is chosen.
            parentComponent.ReportEmbed(bookBytes);
        }


        /// <summary>
        /// Report document save / close
        /// </summary>
        /// <seealso cref="Start(String)"/>
        public void End()
        {
            // The same as _End.
            parentComponent.ReportEnd();
        }

        /// <summary>
        /// Report document save / close
        /// </summary>
        /// <seealso cref="Start(String)"/>
        public void _End()
        {
            parentComponent.ReportEnd();
        }

        /// <summary>
        /// File
        /// </summary>
        /// <param name="fileName">File Name</param>
        /// <param name="version"></param>
        public void SaveAs(string fileName, ExcelVersion version)
        {
            parentComponent.ReportSaveAs(fileName, version);
        }

        /// <summary>
        /// Print 1 part for the report document concerned to the same default printer.
        /// </summary>
        public void PrintOut()
        {
            // An empty printer name and the range 1-99999999 stand for "default printer, all
            // pages", as the parameter notes describe.
            PrintOut("", "1-99999999");
        }

        /// <summary>
        /// Print to the printer specified for the report document concerned
        /// </summary>
        /// <param name="printerName">Printer Name</param>
        /// <param name="printPageInfo">Report page print setting (Null is equivalent to 1 - 99999999.In other cases 1-20, Example specifying "1,3,5,15-") of Printing range</param>
        public void PrintOut(string printerName, string printPageInfo)
        {
            // One copy by default.
            PrintOut(printerName, printPageInfo, 1);
        }

        /// <summary>
        /// Print to the printer specified for the report document concerned
        /// </summary>
        /// <param name="printerName">Printer Name</param>
        /// <param name="printPageInfo">Report page print setting (Null is equivalent to 1 - 99999999.In other cases 1-20, Example specifying "1,3,5,15-") of Printing range</param>
        /// <param name="copies">Copies</param>
        public void PrintOut(string printerName, string printPageInfo, int copies)
        {
            parentComponent.ReportPrintOut(printerName, printPageInfo, copies);
        }

        /// <summary>
        /// Print to the printer specified for the report document concerned
        /// </summary>
        /// <param name="printerName">Printer Name</param>
        /// <param name="printPageInfo">Report page print setting (Null is equivalent to 1 - 99999999.In other cases 1-20, Example specifying "1,3,5,15-") of Printing range</param>
        /// <param name="copies">Copies</param>
        /// <param name="forceCollate">set on to Collate</param>
        public void PrintOut(string printerName, string printPageInfo, int copies, bool forceCollate)
        {
            if (forceCollate)
            {
                // Each copy is a separate print job of one copy, so every set comes out complete.
                // A copies value of zero or less prints nothing.
                for (int i = 0; i < copies; i++)
                    this.PrintOut(printerName, printPageInfo, 1);
            }
            else
            {
                // Without forced collation, the whole count goes in one job, and any grouping is
                // left to the printer.
                this.PrintOut(printerName, printPageInfo, copies);
            }
        }

        /// <summary>
        /// Report document PDF file output.
        /// </summary>
        /// <param name="stream">System.IO.Stream class object.</param>
        public void SavePDF(Stream stream)
        {
            parentComponent.ReportSavePDF(stream);
        }


        /// <summary>
        /// Excel document PDF file save.Because binary data of the finished PDF always becomes the stream object specified by this method, save processing must be performed.
        /// </summary>
        /// <param name="fileName">Path and file name as PDF file of the final target of saving, for example"C:\PDF.PDF"</param>
        public void SavePDF(string fileName)
        {
            // Writes to the named path. The Stream overload writes to the caller's stream instead.
            parentComponent.ReportSavePDF(fileName);
        }
    }

    /// <summary>
    /// Class  Section area
    /// </summary>
    public class Section
    {
        /// <summary>
        /// Section calls are meant to sit between Start and End. Header, Footer and Detail only
        /// declare cells within the open section.
        /// </summary>
        private CellReport parentComponent;

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="parent">container object(= CellReport class object)</param>
        public Section(CellReport parent)
        {
            parentComponent = parent;
        }

        /// <summary>
        /// Section area declation[DetailCell()] and to newly create and open in the section body area is there.
        /// Even if the section area becomes the page combination to the continuous section area, [OverFlowHeader()] and [OverFlowFooter()] act as the page combination of the body area continuously which continue the next section area when the end at the excess bottom which fits in the present page.
        /// Usually , Report1.Section1.Header("B3") code and use in combination with the OverFlowHeader[SectionHeader()] and OverFlowFooter[SectionFooter()] method , Section header, footer and page combination output is done. 
        /// </summary>
        /// <param name="isPageRepeat">Whether to repeat the header and the footer in overflow when the header and the footer carry out a complete page combination by the section body row excess hunger.</param>
        /// <seealso cref="End"/>
        /// <seealso cref="Header(String)"/>
        /// <seealso cref="Footer(String)"/>
        public void Start(bool isPageRepeat)
        {
            // isPageRepeat decides whether the header and footer repeat when the detail rows
            // overflow onto a new page.
            parentComponent.SectionStart(isPageRepeat);
        }

        /// <summary>
        /// Section section designation
        /// </summary>
        /// <param name="sheetName">It becomes a sheet including the section when there is a work sheet with the same name as the name that allocations it it declares it in the sheet with the same name as the name that allocations it when it does not exist by cheating in the final page after having done when working sheet duplication prevention function of Office optional in the case of Excel sheet file when it specifies the blank character in the case of other files with And.When it do not repeat in the case of Excel file(However, the contents of S turned on of initial value.)</param>
        /// <param name="isPageRepeat">Whether to repeat the header and the footer in overflow when the header and the footer carry out a complete page combination by the section body row excess hunger.</param>
        /// <seealso cref="End"/>
        /// <seealso cref="Header(String)"/>
        /// <seealso cref="Footer(String)"/>
        public void Start(string sheetName, bool isPageRepeat)
        {
            // This overload also names the sheet that holds the section.
            parentComponent.SectionStart(sheetName, isPageRepeat);
        }

        /// <summary>
        /// Section section ending
        /// </summary>
        /// <seealso cref="Start"/>
        /// <seealso cref="Header(String)"/>
        /// <seealso cref="Footer(String)"/>
        public void End()
        {
            parentComponent.SectionEnd();
        }
    

        // Describe section header methods

        /// <summary>
        /// Declaration of beginning cell of section header
        /// </summary>
        /// <param name="cell"> Section Header Starting Cell Address</param>
        /// <seealso cref="Start"/>
        /// <seealso cref="End"/>
        public void Header(string cell)
        {
            parentComponent.SectionHeader(cell);
        }


        // Describe section footer methods

        /// <summary>
        /// Declaration of beginning cell of section footer
        /// </summary>
        /// <param name="cell">Section Footer Starting Cell Address</param>
        /// <seealso cref="Start"/>
        /// <seealso cref="End"/>
        public void Footer(string cell)
        {
            parentComponent.SectionFooter(cell);
        }


        /// <summary>
        ///  Declaration of beginning cell of section detail
        /// </summary>
        /// <param name="cell">Section detail Starting Cell Address. NULL in the case of to put in current</param>
        /// <returns>SectionDetail Object</returns>
        public SectionDetail Detail(string cell)
        {
            // The detail object is created by the parent. Per the parameter note, a null cell
            // means the current position.
            return parentComponent.SectionDetail(cell);
        }

        /// <summary>
        /// Hide the cell which isn't used
        /// </summary>
        public bool ReportToFill
        {
            // Unlike MaxDetailCount, this one can be read back as well as set.
            get { return parentComponent.SectionReportToFill; }
            set { parentComponent.SectionReportToFill = value; }
        }

        /// <summary>
        /// Set the Maximum Limitation of repeated rows of detail.
        /// </summary>
        public int MaxDetailCount
        {
            // Write-only; the limit is stored on the parent.
            set { parentComponent.SectionMaxDetailCount = value; }
        }
    }

    /// <summary>
    /// Section Header 
    /// </summary>
    public class SectionHeader
    {
        private CellReport parentComponent;
        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="parent">container object(= CellReport class object)</param>
        public SectionHeader(CellReport parent)
        {
            parentComponent = parent;
        }


        /// <summary>
        /// Cell method
        /// </summary>
        /// <param name="cell">Cell address or range address. In the case of a range it is concerned that only the start cell is an object like the skeleton.</param>
        /// <returns></returns>
        public Cell Cell(string cell)
        {
            // Goes to the parent's general Cell. SectionFooter.Cell uses FooterCell instead.
            return parentComponent.Cell(cell);

        }

        /// <summary>
        /// Cell method
        /// </summary>
        /// <param name="sx">Start column number</param>
        /// <param name="sy">Start row number</param>
        /// <returns></returns>
        public Cell Pos(int sx, int sy)
        {
            // Pos is the same parent call used by SectionFooter, so header and footer positions
            // share one coordinate path.
            return parentComponent.Pos(sx, sy);
        }

        /// <summary>
        /// Cell method
        /// </summary>
        /// <param name="sx">Start column number</param>
        /// <param name="sy">Start row number</param>
        /// <param name="ex">End column number</param>
        /// <param name="ey">End row number</param>
        /// <returns></returns>
        public Cell Pos(int sx, int sy, int ex, int ey)
        {
            return parentComponent.Pos(sx, sy, ex, ey);
        }
    }


    /// <summary>
    /// Section Footer 
    /// </summary>
    public class SectionFooter
    {
        private CellReport parentComponent;

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="parent">container object(= CellReport class object)</param>
        public SectionFooter(CellReport parent)
        {
            parentComponent = parent;
        }

        /// <summary>
        /// Cell method
        /// </summary>
        /// <param name="cell">Cell address or range address. In the case of a range it is concerned that only the start cell is an object like the skeleton method.</param>
        /// <returns></returns>
        public Cell Cell(string cell)
        {
            // Footer addresses go through FooterCell rather than Cell, so they are handled
            // separately from header cells.
            return parentComponent.FooterCell(cell);
        }

        /// <summary>
        /// Pos method
        /// </summary>
        /// <param name="sx">Start column number</param>
        /// <param name="sy">Start row number</param>
        /// <returns></returns>
        public Cell Pos(int sx, int sy)
        {
            // Unlike Cell, this uses the same parent Pos as SectionHeader, with no footer-specific
            // handling.
            return parentComponent.Pos(sx, sy);
        }

        /// <summary>
        /// Pos method
        /// </summary>
        /// <param name="sx">Start column number</param>
        /// <param name="sy">Start row number</param>
        /// <param name="ex">End column number</param>
        /// <param name="ey">End row number</param>
        /// <returns></returns>
        public Cell Pos(int sx, int sy, int ex, int ey)
        {
            return parentComponent.Pos(sx, sy, ex, ey);
        }
    }

}

using System.Drawing;
using System.Drawing.Printing;
using JalvoRia.VBReport8;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Class  active report page settings.
    /// </summary>
    public class PageAttr
    {
        /// <summary>
        /// Every member of this class forwards to the owning report's core component. It keeps no
        /// page state of its own.
        /// </summary>
        private CellReport parentComponent;

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="parent">container object(= CellReport class object)</param>
        public PageAttr(CellReport parent)
        {
            // The parent is stored without a null check, so a null parent only fails on the first
            // member call.
            parentComponent = parent;
        }

        /// <summary>
        /// Centering print page. PageCenterl Enumeration (PageCenter.None = 0, PageCenter.Horizontal = 1, PageCenter.Vertical = 2)
        /// </summary>
        public PageCenter Center
        {
            set
            {
                // The enum is passed as its int value, so the PageCenter numbering (None 0,
                // Horizontal 1, Vertical 2) must stay as the core expects.
                parentComponent.CoreComponent.SetPrintCenter((int)value);
                // The core records failure in ErrorNo rather than throwing. Each call copies it to
                // the parent straight away, because the next core call would overwrite it.
                parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
            }
        }

        /// <summary>
        /// Report sheet designation of page printing order of at the time of a plural page print. Normal / OderOfRow / OderOfColumn decide in the enumerated class OderOfPageType
        /// </summary>
        /// <example>
        /// <code>
        /// ' Default setting.
        /// PageAttr.PageOrder = PageOrder.Normal
        /// ' Print page order becomes 1,2,3,4,5,6 when the display area of , Excel of the print area of , Preview is paginated into 6 pages.
        /// ' Printing in the same procedure as Excel document.
        /// 
        /// ' Printing is begun from the upper left page.
        /// PageAttr.PageOrder = PageOrder.OderOfRow
        /// ' Print page order becomes 1,2,4,5,3,6 when the display area of , Excel of the print area of , Preview is paginated into 6 pages.
        /// ' The printing that passes through page 1 - 3 and begins left of the page 4 later who passes through page 1 in order is carried out.
        /// 
        /// ' Printing is begun from the upper left page.
        /// PageAttr.PageOrder = PageOrder.OderOfColumn
        /// ' Print page order becomes 1,4,2,5,3,6 when the display area of , Excel of the print area of , Preview is paginated into 6 pages.
        /// ' The printing that passes through pages 1, 4 and begins left of the page 2 later who passes through page 1 in order is carried out.
        /// </code>
        /// </example>
        public PageOrder PageOrder
        {
            // The property is write-only. The current order cannot be read back here.
            set
            {
                // Only the last argument carries the chosen order. The four true flags and the -2
                // are fixed and are sent the same way on every set.
                parentComponent.CoreComponent.SetSheetMode(true, true, true, true, -2, (int)value);
                // Copies the core status to the parent at once, like every setter in this class.
                parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
            }
        }

        /// <summary>
        /// page orientaion(Portrait),size(Letter),scale size(percent)
        /// </summary>
        /// <param name="orientation">PageOrientation</param>
        /// <param name="scale">page scale(%)</param>
        /// <param name="paperSize">System.Drawing.Printing.PaperKind</param>
        public void Size(PageOrientation orientation, int scale, PaperKind paperSize)
        {
            // The last slot is always -2 in all Size overloads. Only orientation, scale and paper
            // kind vary.
            parentComponent.CoreComponent.SetPageMode2(
        (int)orientation, scale, (int)paperSize, -2);
            // Copies the core status to the parent before another core call can replace it.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// page size(Letter)
        /// </summary>
        /// <param name="paperSize">System.Drawing.Printing.PaperKind</param>
        public void Size(PaperKind paperSize)
        {
            // -2 goes in every slot this overload does not take, here orientation and scale. Only
            // the paper kind is sent as a real value.
            parentComponent.CoreComponent.SetPageMode2(
            -2, -2, (int)paperSize, -2);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// page orientaion(Portrait),size(Letter)
        /// </summary>
        /// <param name="orientation">PageOrientation</param>
        /// <param name="paperSize">System.Drawing.Printing.PaperKind</param>
        public void Size(PageOrientation orientation, PaperKind paperSize)
        {
            // Scale is omitted in this overload and sent as -2.
            parentComponent.CoreComponent.SetPageMode2(
            (int)orientation, -2, (int)paperSize, -2);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// scale(%),size(Letter)
        /// </summary>
        /// <param name="scale">page scale(%)</param>
        /// <param name="paperSize">System.Drawing.Printing.PaperKind</param>
        public void Size(int scale, PaperKind paperSize)
        {
            // Orientation is omitted in this overload and sent as -2.
            parentComponent.CoreComponent.SetPageMode2(
        -2, scale, (int)paperSize, -2);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// page margin(.01mm)
        /// </summary>
        /// <param name="left">page left margin(.01mm)</param>
        /// <param name="right">page right margin(.01mm)</param>
        /// <param name="top">page top margin(.01mm)</param>
        /// <param name="bottom">page bottom margin(.01mm)</param>
        /// <param name="header">page header margin(.01mm)</param>
        /// <param name="footer">page footer margin(.01mm)</param>
        public void Margin(int left, int right, int top, int bottom, int header, int footer)
        {
            // All six margins are sent together in hundredths of a millimetre, so there is no way
            // to change one alone. For example, 2000 is 20 mm.
            parentComponent.CoreComponent.SetMargin2(left,
                right, top, bottom, header, footer);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// set page header
        /// </summary>
        /// <param name="left">page header left string</param>
        /// <param name="center">page header center string</param>
        /// <param name="right">page header right string</param>
        /// <example>
        /// <code>
        /// ' If it garbles in the report page header (&, &&, &P ...) it cannot be found to use the following method.
        /// ' It garbles if & is attached to print in the string variable to be used
        /// Report.Start("SampleReport.xls")
        /// Dim pageHeaderString As String = "Test & Test"
        /// PageAttr.Header(pageHeaderString, "", "")
        /// Report.End()
        /// 
        /// ' It garbles in this procedure though & is printed in 1 part of the page header
        /// Report.Start("Sample Report.xls")
        /// PageAttr.Header("Test & Test", "", "")
        /// Report.End()
        /// 
        /// ' There is not problem if PageAttr.Header is done after having converted to "& (Single border)" becoming the next two 1
        /// Function FormatPageHeaderFooter(ByVal aString As String) As String
        ///    FormatPageHeaderFooter =Replace(aString, "&", Chr(38) & Chr(38))
        /// End Function
        /// 
        /// Report.Start("Sample Report.xls")
        /// PageAttr.Header(FormatPageHeaderFooter("Test & Test"), "", "")
        /// Report.End()
        /// </code>
        /// </example>
        public void Header(string left, string center, string right)
        {
            // The strings go to the core unchanged, so any & in them is read as a header code. To
            // print a literal &, the caller must double it first.
            parentComponent.CoreComponent.Header(left, center, right);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// set page footer
        /// </summary>
        /// <param name="left">page footer left string</param>
        /// <param name="center">page footer center string</param>
        /// <param name="right">page footer right string</param>
        /// <example>
        /// <code>
        /// ' If it garbles in the report page footer, (&, &&, &P ...) it cannot be found to use the following method.
        /// ' It garbles if & is attached to print in the string variable to be used
        /// Report.Start("Sample Report.xls")
        /// Dim pageFooterString As String = "Test & Test"
        /// PageAttr.Footer(pageFooterString, "", "")
        /// Report.End()
        /// 
        /// ' It garbles in this procedure though & is printed in 1 part of the page footer
        /// Report.Start("Sample Report.xls")
        /// PageAttr.Footer("Test & Test", "", "")
        /// Report.End()
        /// 
        /// ' There is not problem if PageAttr.Footer is done after having converted to "& (Single border)" becoming the next two 1
        /// Function FormatPageHeaderFooter(ByVal aString As String) As String
        ///    FormatPageHeaderFooter =Replace(aString, "&", Chr(38) & Chr(38))
        /// End Function
        /// 
        /// Report.Start("Sample Report.xls")
        /// PageAttr.Footer(FormatPageHeaderFooter("Test & Test"), "", "")
        /// Report.End()
        /// </code>
        /// </example>
        public void Footer(string left, string center, string right)
        {
            // As with Header, the texts are passed through as given, so a literal & must be
            // doubled by the caller.
            parentComponent.CoreComponent.Footer(left, center, right);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// Change from width , height picture name paper size by millimeter paper size.
        /// </summary>
        /// <param name="width">PaperWidth</param>
        /// <param name="height">PaperHeight</param>
        /// <param name="paperName">Paper Name This name is displayed in print setting. It is a paper size that the printer cannot correspond at the time of the print while using this name is not restricted.
        /// <code>
        ///  PageAttr.SetPaperSize 150,150,"Any paper"
        /// </code>
        /// </param>
        public void SizeFree(double width, double height, string paperName)
        {
            // SetPaperSize takes height before width, so the two values are sent in reverse of
            // this method's parameter order. Keep that order if the call changes. An empty printer
            // name is sent when none is given.
            parentComponent.CoreComponent.SetPaperSize(height, width, paperName, "");
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// Change from width , height picture name paper size by millimeter paper size.
        /// </summary>
        /// <param name="width">PaperWidth</param>
        /// <param name="height">PaperHeight</param>
        /// <param name="paperName">Paper Name This name is displayed in print setting. It is a paper size that the printer cannot correspond at the time of the print while using this name is not restricted.</param>
        /// <param name="printerName">Printer Name.Define "SelectPrinter". Normal version ->  specifies input paer bin System version -> As there is no meaning , always write "" empty data
        /// <code>
        ///  PageAttr.SetPaperSize 150,150,"Any paper", "192.168.1.1" or "PrinterA"
        ///  </code>
        /// </param>
        public void SizeFree(double width, double height, string paperName, string printerName)
        {
            // Height comes first here too, matching the core's argument order.
            parentComponent.CoreComponent.SetPaperSize(height, width, paperName, printerName);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// Specify the Printing area
        /// </summary>
        /// <param name="sx">cell starting column</param>
        /// <param name="sy">cell starting row</param>
        /// <param name="ex">cell ending column</param>
        /// <param name="ey">cell ending row</param>
        /// <example>
        /// <code>
        /// ' It is default if this method isn't used
        /// PageAttr.PrintArea 0, 0, 0, 0 => (Print whole sheet)
        /// 
        /// ' If next range was passed-> A3-E4,G4-H5,O12-P25
        /// PageAttr.PrintArea 0, 3,4,11 => (Print range)
        /// </code>
        /// </example>
        public void PrintArea(int sx, int sy, int ex, int ey)
        {
            // Coordinates go through unchanged. Per the example, all zeros means the whole sheet.
            parentComponent.CoreComponent.PrintArea(sx, sy, ex, ey);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }

        /// <summary>
        /// Specify the row where it prints with all pages in the page print
        /// at the right end of left from the left end
        /// </summary>
        /// <param name="sy">cell starting row</param>
        /// <param name="ey">cell ending row</param>
        /// <param name="sx">cell starting column</param>
        /// <param name="ex">cell ending column</param>
        /// <example>
        /// <code>
        /// ' default setting
        /// PageAttr.PrintTitle 0,0,0,0 => (No print)
        /// 
        /// ' 1-3 rows printing of the sheet in every page(top part)
        /// PageAttr.PrintTitle 1,3,0,0
        /// 
        /// ' Printing A-C column of the sheet in every page(left part)
        /// PageAttr.PrintTitle 0,0,1,3
        /// 
        /// ' Printing 1-3 rows of the sheet in every page(top part) and A-C column of the sheet in every page(left part)
        /// PageAttr.PrintTitle 0,0,1,3
        /// </code>
        /// </example>
        public void PrintTitle(int sy, int ey, int sx, int ex)
        {
            // The argument order is rows (sy, ey) then columns (sx, ex), unlike PrintArea, which
            // takes columns first. All zeros means no title rows or columns.
            parentComponent.CoreComponent.PrintTitle(sy, ey, sx, ex);
            // Copies the core status to the parent.
            parentComponent.SetError(parentComponent.CoreComponent.ErrorNo);
        }
    }
}

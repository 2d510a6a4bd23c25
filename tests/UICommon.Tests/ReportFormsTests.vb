Imports System.Threading
Imports JalvoRia.VBReport8
Imports UICommon

' The windows of these tests and of UICommonTests share Mono's one Windows Forms driver: the classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' UICommon's report forms on a report that VBRepUtility fills from Templates/members.xls (sheets List and Card). Printing
' goes to the CUPS queue "PDF" (cups-pdf writes each job to ~/PDF).
Public Class ReportFormsTests
    Implements IDisposable

    ''' <summary>
    ''' The template is read from the Templates folder next to the test binaries.
    ''' </summary>
    Private Shared ReadOnly Template As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "members.xls")
    Private Shared ReadOnly PdfDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own folder and its own
    ''' CellReport.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "uicommon-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly rep As New CellReport()

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        rep.Dispose()
        ' Dispose removes the folder and everything the test wrote into it.
        Directory.Delete(dir, True)
    End Sub

    Private Function MakeReport(cardSheet As String) As Document
        ' The same call order as the example: ReportStart, PageStart, cells, PageNext, cells,
        ' ReportEnd, then GetDocument.
        ReportStart(rep, Template, "members")
        PageStart(rep, "List", "1", "会員一覧")
        rep.Cell("A4", 0, 0).Value = "001"
        rep.Cell("B4", 0, 0).Value = "Yamada"
        rep.Cell("A4", 0, 1).Value = "002"
        rep.Cell("B4", 0, 1).Value = "Sato"
        ' The last argument, "Sato", becomes the second page's sheet name, as the first test
        ' checks.
        PageNext(rep, cardSheet, "1", "Sato")
        rep.Cell("**name").Value = "Forms Hanako"
        ReportEnd(rep)
        Return rep.GetDocument("members")
    End Function

    Private Shared Function Texts(page As ViewData) As String()
        ' Flattens every cell's text pieces on a page into a single string array.
        Return page.cellTextInfoList.SelectMany(Function(t) t.textInfoList).Select(Function(t) t.text).ToArray()
    End Function

    ''' <summary>The pages of the next job cups-pdf writes with marker in it (other jobs may print at the same time).</summary>
    Private Shared Function PrintedPages(before As String(), marker As String) As String()
        ' Polls up to 300 times at 100 ms, about 30 seconds plus the pauses for each file, before
        ' giving up.
        For i As Integer = 1 To 300
            Thread.Sleep(100)
            ' Only files that were absent from before are read, so each new file is examined once.
            For Each file As String In Directory.GetFiles(PdfDir, "*.pdf").Except(before).ToArray()
                ' The pause before reading leaves time for the new file to be written completely.
                Thread.Sleep(500)
                Dim p As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & file & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                ' pdftotext separates pages with a form feed (character 12). Blank pieces, such as
                ' the one after the last page, are dropped.
                Dim pages As String() = p.StandardOutput.ReadToEnd().Split(ChrW(12)).Where(Function(s) s.Trim().Length > 0).ToArray()
                p.WaitForExit()
                If pages.Any(Function(page) page.Contains(marker)) Then Return pages
                ' A PDF without the marker is added to before so it is not read again.
                before = before.Concat({file}).ToArray()
            Next
        Next
        Throw New TimeoutException("no PDF with " & marker & " from the printer in " & PdfDir)
    End Function

    Private Shared Function PdfFiles() As String()
        ' The folder is created first so GetFiles does not throw before the first job arrives.
        Directory.CreateDirectory(PdfDir)
        Return Directory.GetFiles(PdfDir, "*.pdf")
    End Function

    <Fact>
    Public Sub VBRepUtilityFillsTheReportAndFrmPrintPreviewShowsIt()
        Dim doc As Document = MakeReport("Card")
        ' One list page plus one card page.
        Assert.Equal(2, doc.AllPage)
        Assert.Contains("Yamada", Texts(doc.Pages(0)))
        Assert.Contains("Forms Hanako", Texts(doc.Pages(1)))
        ' The sheet names come from the last argument of PageStart and of PageNext.
        Assert.Equal({"会員一覧", "Sato"}, doc.ReportInfo.Select(Function(r) r.sheetName).ToArray())

        Using preview As New FrmPrintPreview(doc) With {.ReportTitle = "Members", .SaveFileNm = "members"}
            preview.Show()
            ' DoEvents lets the form build and lay out its controls before they are queried.
            Application.DoEvents()
            Assert.Equal("Members", preview.Text)
            ' Passing True to Find searches nested controls too.
            Dim viewer As ViewerControl = CType(preview.Controls.Find("ViewerControl1", True)(0), ViewerControl)
            Assert.Equal(2, viewer.PageCount)
            Assert.True(viewer.Enabled)
            Assert.Equal("members", viewer.SaveFileName)
        End Using
    End Sub

    <Fact>
    Public Sub ASheetTheTemplateLacksThrowsNamingIt()
        ' Assert.Throws(Of Exception) requires the exact Exception type, not a subclass.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() MakeReport("NoSuchSheet"))
        Assert.Equal("指定したシートが帳票雛形ファイルに存在しません。 [NoSuchSheet]", ex.Message)
    End Sub

    <Fact>
    Public Sub RepPrintOutAndRepPrintOutForPrinterSelectPrintEveryPage()
        Dim doc As Document = MakeReport("Card")
        ' A snapshot of the existing PDFs, so only the new job's file is examined.
        Dim before As String() = PdfFiles()
        Assert.True(New FrmPrintPreview(doc).RepPrintOut())
        Dim pages As String() = PrintedPages(before, "Forms Hanako")
        Assert.Equal(2, pages.Length)
        ' The card is the second printed page.
        Assert.Contains("Forms Hanako", pages(1))

        before = PdfFiles()
        Assert.True(New FrmPrintPreview(doc).RepPrintOutForPrinterSelect("PDF"))
        Assert.Equal(2, PrintedPages(before, "Forms Hanako").Length)
    End Sub

    <Fact>
    Public Sub SaveExcelAndFrmPrintExcelSaveTheBook()
        Dim doc As Document = MakeReport("Card")
        Dim file As String = Path.Combine(dir, "members.xls")
        Assert.True(New FrmPrintPreview(doc).SaveExcel(file))
        Dim shown As String = Path.Combine(dir, "shown.xls")
        Dim form As New FrmPrintExcel(doc, shown)
        form.Show()
        Application.DoEvents()
        ' After showing, FrmPrintExcel saves and disposes itself.
        Assert.True(form.IsDisposed)
        ' A save that fails shows its error.
        Dim shownMessages As New List(Of String)
        ' Messages shown during the failing save are collected into shownMessages.
        UICommonTests.Answer(UICommonTests.Message(shownMessages))
        form = New FrmPrintExcel(doc, Path.Combine(dir, "no", "such", "dir.xls"))
        form.Show()
        Application.DoEvents()
        Assert.True(form.IsDisposed)
        ' Exactly one message must appear, and it must name the file that could not be saved.
        Assert.Contains("dir.xls", shownMessages.Single())

        ' A separate office profile under dir lets the headless conversion run beside other
        ' instances. Both saved books are turned into CSV to check their contents.
        Dim lo As Process = Process.Start(New ProcessStartInfo("libreoffice", "-env:UserInstallation=file://" & dir & "/lo --headless --convert-to csv --outdir """ & dir & """ """ & file & """ """ & shown & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The output is read before WaitForExit so the pipe cannot fill up.
        lo.StandardOutput.ReadToEnd()
        lo.WaitForExit()
        For Each csv In {"members.csv", "shown.csv"}
            Assert.Contains("Yamada", IO.File.ReadAllText(Path.Combine(dir, csv)))
        Next

        ' ThrowsAny accepts subclasses. Unlike FrmPrintExcel, SaveExcel throws rather than showing
        ' a message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New FrmPrintPreview(doc).SaveExcel(Path.Combine(dir, "no", "such", "dir.xls")))
        Assert.Contains("[SaveAbort]", ex.Message)
    End Sub
End Class

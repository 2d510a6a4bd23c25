Imports FarPoint.Win.Spread
Imports GrapeCity.Win.Spread.InputMan.CellType
Imports UICommon

' The caller's part for UICommon: one window with its input controls, a list sheet with the CSV and Excel buttons,
' the calendar, and the report buttons. Start it with: mono UICommon.Example.exe [members.xls [card sheet]] (under Xvfb:
' xvfb-run -a). The report buttons fill the template (sheets List and Card, as tests/UICommon.Tests/Templates/members.xls)
' through VBRepUtility and preview, print or save it; a card sheet the template lacks shows VBRepUtility's exception.
Public Module Program
    ''' <summary>
    ''' Taken from the first argument and passed to ReportStart as the template path.
    ''' </summary>
    Friend Template As String = ""
    ''' <summary>
    ''' Names the sheet for the report's second page. A name the template lacks makes MakeReport
    ''' throw, and RunReport shows the error.
    ''' </summary>
    Friend CardSheet As String = "Card"

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for dialogs such as SaveFileDialog.
    ''' </summary>
    <STAThread>
    Public Sub Main(args As String())
        If args.Length > 0 Then Template = args(0)
        If args.Length > 1 Then CardSheet = args(1)
        Application.Run(New MainForm())
    End Sub
End Module

Public Class MainForm
    Inherits Form

    Private ReadOnly txtName As New GcTextBoxEx(Nothing)
    Private ReadOnly numAmount As New GcNumberEx(Nothing)
    Private ReadOnly dateBirth As New GcDateEx(Nothing)
    Private ReadOnly dateTimeVisit As New GcDateTimeEx(Nothing)
    Private ReadOnly timeStart As New GcTimeEx(Nothing)
    Private ReadOnly cmbKind As New GcComboBoxEx(Nothing)
    ''' <summary>
    ''' Auto sizing is off so that the three lines ShowValues writes fit in a fixed box.
    ''' </summary>
    Private ReadOnly lblValues As New Label With {.AutoSize = False, .Size = New Size(300, 60)}
    Private ReadOnly spread As New FpSpread With {.Size = New Size(400, 230)}
    Private ReadOnly sheet As New SheetView()
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive Click from these controls.
    ''' </summary>
    Private WithEvents csv As New UcCsv()
    Private WithEvents excel As New UcExcel()
    Private ReadOnly txtSearch As New TextBox With {.Width = 90}
    Private WithEvents btnSearch As New Button With {.Text = "検索", .Width = 50}
    Private WithEvents btnPrev As New Button With {.Text = "◀", .Width = 30}
    Private WithEvents btnNext As New Button With {.Text = "▶", .Width = 30}
    Private WithEvents btnProgress As New Button With {.Text = "処理中…", .Width = 70}
    Private WithEvents calendar As New UcCalendar With {.Size = New Size(240, 230)}
    Private ReadOnly lblCalendar As New Label With {.AutoSize = False, .Size = New Size(240, 40)}
    Private WithEvents btnPreview As New Button With {.Text = "帳票", .Width = 60}
    Private WithEvents btnPrint As New Button With {.Text = "印刷", .Width = 60}
    Private ReadOnly txtPrinter As New TextBox With {.Text = "PDF", .Width = 80}
    Private WithEvents btnPrintTo As New Button With {.Text = "プリンタへ印刷", .Width = 110}
    Private WithEvents btnSaveExcel As New Button With {.Text = "Excel保存", .Width = 80}
    Private WithEvents btnPrintExcel As New Button With {.Text = "Excel保存(画面)", .Width = 120}
    Private ReadOnly lblReport As New Label With {.AutoSize = True}
    ''' <summary>
    ''' The report is held in a field so that the previous one can be disposed before a new one is
    ''' built, and the last one when the form closes.
    ''' </summary>
    Private report As JalvoRia.VBReport8.CellReport

    Public Sub New()
        Name = "FrmExample"
        Text = "会員一覧"
        ClientSize = New Size(1000, 400)
        Font = New Font("IPAGothic", 9)

        Dim y As Integer = 10
        ' Casting the first tuple's control to Control types the whole array, so the other input
        ' controls widen to Control.
        For Each pair In {("氏名", CType(txtName, Control)), ("金額", numAmount), ("生年月日", dateBirth), ("来店日時", dateTimeVisit),
                          ("開始時刻", timeStart), ("区分", cmbKind)}
            ' Each label sits 3 pixels lower than its control so the text lines up. Rows are 30
            ' pixels apart.
            Controls.Add(New Label With {.Text = pair.Item1, .Location = New Point(10, y + 3), .AutoSize = True})
            pair.Item2.Location = New Point(90, y)
            pair.Item2.Width = 150
            Controls.Add(pair.Item2)
            ' Each input's Validated event refreshes lblValues, so the summary changes once focus
            ' leaves the control.
            AddHandler pair.Item2.Validated, AddressOf ShowValues
            y += 30
        Next
        lblValues.Location = New Point(10, y)
        Controls.Add(lblValues)

        txtName.Text = "山田 太郎"
        numAmount.MinValue = 0
        numAmount.MaxValue = 100000
        numAmount.SetValueRange()
        numAmount.Value = 1200
        dateBirth.MinValue = #1900/01/01#
        dateBirth.MaxValue = Today
        dateBirth.SetValueRange()
        dateBirth.YMD = 19800401
        dateTimeVisit.Value = Now
        dateTimeVisit.MouseWheelSpin()
        timeStart.Hms = 93000
        cmbKind.InitListColumn()
        cmbKind.Add("01", "一般")
        cmbKind.Add("02", "会員")
        cmbKind.Add("09", "旧会員", 1)
        cmbKind.SelectedCode = "02"

        ' The list: a locked code column, a date column, an amount column, a hidden memo column and a hidden row; the CSV
        ' leaves the hidden ones out, the Excel file keeps them.
        sheet.ColumnCount = 5
        ' Seven rows, one for each entry in rows below.
        sheet.RowCount = 7
        Dim labels = {"コード", "氏名", "生年月日", "金額", "メモ"}
        For c As Integer = 0 To labels.Length - 1
            sheet.Columns(c).Label = labels(c)
        Next
        sheet.Columns(0).Locked = True
        sheet.Columns(2).CellType = New GcDateTimeCellType()
        sheet.Columns(3).CellType = CreateDisplayNumber("#,##0", 9999999)
        sheet.Columns(4).Visible = False
        ' The D suffix makes every amount a Decimal. The list includes a zero and one amount over
        ' a million.
        Dim rows = {("001", "山田 太郎", #1980/04/01#, 125000D), ("002", "佐藤 花子", #1975/12/24#, 98000D), ("003", "鈴木 一郎", #1990/07/07#, 0D),
                    ("004", "高橋 美咲", #1968/02/29#, 1500000D), ("005", "田中 健", #2001/10/10#, 35000D), ("006", "伊藤 直子", #1959/01/15#, 7000D),
                    ("007", "渡辺 翔", #1985/05/05#, 42000D)}
        For r As Integer = 0 To rows.Length - 1
            sheet.Cells(r, 0).Value = rows(r).Item1
            sheet.Cells(r, 1).Value = rows(r).Item2
            sheet.Cells(r, 2).Value = rows(r).Item3
            sheet.Cells(r, 3).Value = rows(r).Item4
            sheet.Cells(r, 4).Value = "備考" & (r + 1)
        Next
        ' Index 5 hides the sixth member.
        sheet.Rows(5).Visible = False
        spread.Sheets.Add(sheet)
        ' The sheet must be added to the spread before ListSheetInit and SetAndShowActiveRow work
        ' on it. Row 0 becomes the active row that MakeReport uses for the card page.
        ListSheetInit(spread)
        SetAndShowActiveRow(spread, 0)

        csv.HiddenExport = False
        ' x is the left edge of the list area, and every toolbar item is placed at an offset from
        ' it.
        Dim x As Integer = 320
        csv.Location = New Point(x, 10)
        excel.Location = New Point(x + 35, 10)
        txtSearch.Location = New Point(x + 75, 12)
        btnSearch.Location = New Point(x + 170, 10)
        btnPrev.Location = New Point(x + 225, 10)
        btnNext.Location = New Point(x + 255, 10)
        btnProgress.Location = New Point(x + 290, 10)
        spread.Location = New Point(x, 45)
        Controls.AddRange({csv, excel, txtSearch, btnSearch, btnPrev, btnNext, btnProgress, spread})

        calendar.Location = New Point(740, 10)
        calendar.SelectedDateBackColor = Color.SkyBlue
        calendar.SetDaysBackColor_Date(Today.AddDays(3), Color.MistyRose)
        lblCalendar.Location = New Point(740, 250)
        Controls.AddRange({calendar, lblCalendar})
        ' Shows the INI path from GetIniFilePath so the settings file can be located.
        Controls.Add(New Label With {.Text = "設定: " & GetIniFilePath(), .Location = New Point(10, 330), .AutoSize = True})
        Dim bx As Integer = 10
        ' Controls are laid out left to right, each 8 pixels after the previous one's width.
        For Each c As Control In {btnPreview, btnPrint, txtPrinter, btnPrintTo, btnSaveExcel, btnPrintExcel, lblReport}
            c.Location = New Point(bx, 362)
            bx += c.Width + 8
        Next
        Controls.AddRange({btnPreview, btnPrint, txtPrinter, btnPrintTo, btnSaveExcel, btnPrintExcel, lblReport})
        ' Validated has not fired yet, so the summary is filled once here.
        ShowValues(Nothing, Nothing)
    End Sub

    ''' <summary>Fills the template through VBRepUtility: the list page, then the active row's card page.</summary>
    Private Function MakeReport() As JalvoRia.VBReport8.Document
        ' Every button builds a fresh report from the sheet's current contents. The old report is
        ' disposed first.
        If report IsNot Nothing Then report.Dispose()
        report = New JalvoRia.VBReport8.CellReport()
        ' The order matters: ReportStart, then PageStart, then the cells, then PageNext, cells
        ' again, then ReportEnd, and only then GetDocument.
        ReportStart(report, Template, "members")
        PageStart(report, "List", "1", "会員一覧")
        ' Every row, hidden ones included, goes onto the list page. Row r is written r rows below
        ' the A4 anchor.
        For r As Integer = 0 To sheet.RowCount - 1
            report.Cell("A4", 0, r).Value = CStr(sheet.Cells(r, 0).Value)
            report.Cell("B4", 0, r).Value = CStr(sheet.Cells(r, 1).Value)
            ' The date gets an Excel number format here, while the card page gets preformatted
            ' text.
            report.Cell("C4", 0, r).Value = CDate(sheet.Cells(r, 2).Value)
            report.Cell("C4", 0, r).Attr.Format = "yyyy/mm/dd"
            report.Cell("D4", 0, r).Value = CDbl(sheet.Cells(r, 3).Value)
            report.Cell("D4", 0, r).Attr.Format = "#,##0"
        Next
        ' The card shows whichever row is active, and the prev, next and search buttons can change
        ' that.
        Dim row As Integer = sheet.ActiveRowIndex
        ' The fourth argument becomes the page's sheet name in the document, so each card is named
        ' after its member.
        PageNext(report, CardSheet, "1", CStr(sheet.Cells(row, 1).Value))
        report.Cell("**code").Value = CStr(sheet.Cells(row, 0).Value)
        report.Cell("**name").Value = CStr(sheet.Cells(row, 1).Value)
        report.Cell("**birth").Value = CDate(sheet.Cells(row, 2).Value).ToString("yyyy/MM/dd")
        report.Cell("**amount").Value = CDbl(sheet.Cells(row, 3).Value)
        ReportEnd(report)
        ' GetDocument returns the document that the preview and Excel forms take.
        Return report.GetDocument("members")
    End Function

    ''' <summary>Runs one report button: a failure (such as a missing sheet) is shown, not thrown.</summary>
    Private Sub RunReport(action As Action(Of JalvoRia.VBReport8.Document))
        Try
            ' MakeReport runs inside the Try, so template errors such as a missing card sheet are
            ' reported the same way as the action's own errors.
            action(MakeReport())
        Catch ex As Exception
            lblReport.Text = "エラー: " & ex.Message
            MessageBox.Show(ex.Message, "帳票")
        End Try
    End Sub

    ''' <summary>Disposing the report deletes its work book in the temporary folder.</summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The last report built is disposed when the form closes.
        If report IsNot Nothing Then report.Dispose()
    End Sub

    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        ' The preview is modeless, with this form as its owner.
        RunReport(Sub(doc) Call New FrmPrintPreview(doc) With {.ReportTitle = "会員一覧", .SaveFileNm = "members"}.Show(Me))
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        ' RepPrintOut's result is written to lblReport.
        RunReport(Sub(doc) lblReport.Text = "RepPrintOut: " & New FrmPrintPreview(doc).RepPrintOut())
    End Sub

    Private Sub btnPrintTo_Click(sender As Object, e As EventArgs) Handles btnPrintTo.Click
        ' The printer name comes from txtPrinter, which starts as "PDF".
        RunReport(Sub(doc) lblReport.Text = "RepPrintOutForPrinterSelect: " & New FrmPrintPreview(doc).RepPrintOutForPrinterSelect(txtPrinter.Text))
    End Sub

    Private Sub btnSaveExcel_Click(sender As Object, e As EventArgs) Handles btnSaveExcel.Click
        Using dialog As New SaveFileDialog With {.Filter = "Excel (*.xls)|*.xls", .FileName = "members.xls"}
            ' Cancelling returns before any report is built.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' RunReport runs synchronously inside the Using, so dialog.FileName is still available
            ' to the lambda.
            RunReport(Sub(doc) lblReport.Text = "SaveExcel: " & New FrmPrintPreview(doc).SaveExcel(dialog.FileName))
        End Using
    End Sub

    Private Sub btnPrintExcel_Click(sender As Object, e As EventArgs) Handles btnPrintExcel.Click
        Using dialog As New SaveFileDialog With {.Filter = "Excel (*.xls)|*.xls", .FileName = "members.xls"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' FrmPrintExcel receives the chosen file name. The tests show it saves and then closes
            ' itself.
            RunReport(Sub(doc) Call New FrmPrintExcel(doc, dialog.FileName).Show(Me))
        End Using
    End Sub

    Private Sub ShowValues(sender As Object, e As EventArgs)
        ' The age is computed by GetNenrei from the birth date as of today.
        lblValues.Text = String.Format("金額={0} 生年月日={1} 年齢={2}" & vbCrLf & "来店={3} 開始={4}({5})" & vbCrLf & "区分={6}:{7}",
                                       numAmount.Value2, dateBirth.YMD, GetNenrei(dateBirth.Value2, Today), dateTimeVisit.YMD,
                                       timeStart.Hms, timeStart.Hms_S, cmbKind.SelectedCode, cmbKind.SelectedValue)
    End Sub

    Private Sub csv_Click(sender As Object, e As EventArgs) Handles csv.Click
        csv.SaveListToCsv(Me, sheet)
    End Sub

    Private Sub excel_Click(sender As Object, e As EventArgs) Handles excel.Click
        excel.SaveListToExcel(Me, sheet)
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' The search starts from the active cell, and its result is shown in the title bar.
        Text = "会員一覧 検索: " & Jump(spread, sheet.ActiveColumnIndex, sheet.ActiveRowIndex, txtSearch.Text).ToString()
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        SetFocusToPrevEditableCell(spread, True)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        SetFocusToNextEditableCell(spread, True)
    End Sub

    Private Sub btnProgress_Click(sender As Object, e As EventArgs) Handles btnProgress.Click
        ' The progress form is modeless, so the main window stays usable.
        Call New ProgressForm().Show(Me)
    End Sub

    Private Sub calendar_DayClick(sender As Object, e As EventArgs) Handles calendar.DayClick
        lblCalendar.Text = "DayClick " & calendar.SelectedDate.ToString("yyyy/MM/dd")
    End Sub

    Private Sub calendar_DayDoubleClick(sender As Object, e As EventArgs) Handles calendar.DayDoubleClick
        lblCalendar.Text = "DayDoubleClick " & calendar.SelectedDate.ToString("yyyy/MM/dd")
    End Sub

    Private Sub calendar_DisplayDateChanged(sender As Object, e As EventArgs) Handles calendar.DisplayDateChanged
        ' The displayed month becomes an integer yyyyMM, for example April 2025 becomes 202504,
        ' and that is what GetLastDay receives.
        Dim ym As Integer = CInt(calendar.DisplayDate.ToString("yyyyMM"))
        lblCalendar.Text = String.Format("表示 {0} 末日 {1}", ym, GetLastDay(ym))
    End Sub
End Class

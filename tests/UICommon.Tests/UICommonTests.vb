Imports System.Reflection
Imports ClosedXML.Excel
Imports FarPoint.Win.Spread
Imports GrapeCity.Win.Editors
Imports GrapeCity.Win.Spread.InputMan.CellType
Imports UICommon

' Windows are real (Xvfb); the modal dialogs that the code opens are answered by a timer on the test's thread.
Public Class UICommonTests

    ''' <summary>
    ''' Invokes the protected OnKeyDown through reflection on the control's runtime type, so the
    ''' control's own key handling runs as it would for a real keystroke. It returns the event args
    ''' so callers can check whether the control marked the key Handled.
    ''' </summary>
    Private Shared Function Press(ctrl As Control, keys As Keys) As KeyEventArgs
        Dim e As New KeyEventArgs(keys)
        ctrl.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctrl, {e})
        Return e
    End Function

    ''' <summary>
    ''' Invokes the protected OnMouseDown with a single left-button press at (5,5). It is used to
    ''' try to open a read-only combo and to make the calendar see the press that precedes a button
    ''' click.
    ''' </summary>
    Private Shared Sub MouseDown(ctrl As Control)
        ctrl.GetType().GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctrl, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    ''' <summary>Answers the modal windows that open next, in order.</summary>
    Friend Shared Sub Answer(ParamArray answers As Action(Of Form)())
        ' Answers are consumed in the order given, one for each modal dialog that appears. Call
        ' this before the method that opens the dialog, because the modal call blocks until the
        ' dialog closes.
        Dim queue As New Queue(Of Action(Of Form))(answers)
        ' Holds the dialog answered last. If that dialog is still open on the next tick, it is
        ' skipped rather than answered twice.
        Dim handled As Form = Nothing
        ' A WinForms Timer ticks on the test's own thread. Its ticks are delivered by the modal
        ' dialog's message loop while the code under test is blocked in it.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' The last modal form in Application.OpenForms is taken as the one
                               ' just opened.
                               Dim dlg As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                               If dlg Is Nothing OrElse dlg Is handled Then Return
                               handled = dlg
                               queue.Dequeue()(dlg)
                               ' Once every answer is used, the timer is disposed and no further
                               ' ticks can dequeue from the empty queue.
                               If queue.Count = 0 Then t.Dispose()
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Types a file name into the save dialog and saves; seen gets the folder and name it opened with.</summary>
    Private Shared Function SaveAs(fileName As String, dialog As SaveFileDialog, Optional seen As List(Of String) = Nothing) As Action(Of Form)
        Return Sub(dlg)
                   ' Finds the file-name box: the first ComboBox whose exact type is ComboBox and
                   ' whose style is editable DropDown.
                   Dim nameBox As ComboBox = dlg.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                   ' Records the folder and the prefilled name before anything is typed, so a test
                   ' can see where the dialog opened.
                   seen?.AddRange({dialog.InitialDirectory, nameBox.Text})
                   ' A Nothing file name cancels: the dialog closes without accepting, and the
                   ' save call is expected to return False.
                   If fileName Is Nothing Then dlg.Close() : Return
                   nameBox.Text = fileName
                   ' Clicking the accept button submits the typed name, as pressing OK would.
                   dlg.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Reads the non-public svDialog property, which holds the control's SaveFileDialog, so SaveAs
    ''' can read its InitialDirectory.
    ''' </summary>
    Private Shared Function DialogOf(ctrl As Control) As SaveFileDialog
        Return CType(ctrl.GetType().GetProperty("svDialog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ctrl), SaveFileDialog)
    End Function

    ''' <summary>
    ''' Reads the dialog's non-public msgbox_text field and records "caption: text", for example
    ''' "確認: 一覧の表示件数が0件です。". It then closes the dialog.
    ''' </summary>
    Friend Shared Function Message(shown As List(Of String)) As Action(Of Form)
        Return Sub(dlg)
                   shown.Add(dlg.Text & ": " & CStr(dlg.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dlg)))
                   dlg.Close()
               End Sub
    End Function

    Private Shared Function MemberSheet() As SheetView
        ' The sheet has three rows and five labelled columns. Column 2 holds dates, column 3 is
        ' hidden, column 4 has zero width and row 1 is hidden. These are the cases the CSV and
        ' Excel exports treat differently.
        Dim sheet As New SheetView With {.ColumnCount = 5, .RowCount = 3}
        Dim labels = {"コード", "氏名", "生年月日", "メモ", "内部"}
        Dim rows = {("001", "山田 太郎", #1980/04/01#), ("002", "佐藤 花子", #1975/12/24#), ("003", "鈴木 一郎", #1990/07/07#)}
        For c As Integer = 0 To 4
            sheet.Columns(c).Label = labels(c)
        Next
        sheet.Columns(2).CellType = New GcDateTimeCellType()
        For r As Integer = 0 To 2
            sheet.Cells(r, 0).Value = rows(r).Item1
            sheet.Cells(r, 1).Value = rows(r).Item2
            sheet.Cells(r, 2).Value = rows(r).Item3
            sheet.Cells(r, 3).Value = "memo" & r
            sheet.Cells(r, 4).Value = "x" & r
        Next
        sheet.Columns(3).Visible = False
        sheet.Columns(4).Width = 0
        sheet.Rows(1).Visible = False
        Return sheet
    End Function

    Private Shared Function NewFolder() As String
        ' Each test gets its own folder: "N" formats the GUID as 32 hex digits with no dashes.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "uicommon-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Deleting the settings file stops a folder remembered by an earlier run from changing
        ' where the first save dialog opens.
        File.Delete(GetIniFilePath())
        Return dir
    End Function

    <Fact>
    Public Sub InputControlsSwallowDropDownKeysAndConvertValues()
        Using frm As New Form()
            Dim text As New GcTextBoxEx(Nothing), dt As New GcDateEx(Nothing), dtm As New GcDateTimeEx(Nothing), cmb As New GcComboBoxEx(Nothing)
            Dim number As New GcNumberEx(Nothing), tm As New GcTimeEx(Nothing)
            frm.Controls.AddRange({text, dt, dtm, cmb, number, tm})
            frm.Show()
            Dim raised As New List(Of Keys)
            For Each c As Control In frm.Controls
                ' Records every key that reaches KeyDown subscribers, to prove the swallowed keys
                ' never get there.
                AddHandler c.KeyDown, Sub(s, e) raised.Add(e.KeyData)
            Next
            For Each c As Control In {text, dt, dtm, cmb}
                ' The text, date, date-time and combo boxes handle F4, Shift+F4, Alt+Up and
                ' Alt+Down, the keys that would open a drop-down.
                For Each k In {Keys.F4, Keys.F4 Or Keys.Shift, Keys.Alt Or Keys.Up, Keys.Alt Or Keys.Down}
                    Assert.True(Press(c, k).Handled)
                Next
            Next
            For Each c As Control In {number, tm}
                ' The number and time boxes handle F4, Alt+Back and Alt+Delete instead.
                For Each k In {Keys.F4, Keys.Alt Or Keys.Back, Keys.Alt Or Keys.Delete}
                    Assert.True(Press(c, k).Handled)
                Next
            Next
            Assert.False(cmb.DroppedDown)
            Assert.Empty(raised)
            ' Combinations outside those sets pass through. KeyData.ToString lists the key first,
            ' then its modifiers, giving "Up, Shift, Alt".
            Press(text, Keys.Alt Or Keys.Shift Or Keys.Up)
            Press(number, Keys.Alt Or Keys.Up)
            Assert.Equal({"Up, Shift, Alt", "Up, Alt"}, raised.Select(Function(k) k.ToString()))

            ' YMD is a yyyymmdd integer and YM is yyyymm: 20240315 gives 2024/03/15 and YM 202403.
            dt.YMD = 20240315
            dtm.YMD = 20240316
            Assert.Equal({#2024/03/15#, #2024/03/16#}, {dt.Value, dtm.Value})
            Assert.Equal({202403, 20240315}, {dt.YM, dt.YMD})
            ' 20240230 is not a real date, because February has no 30th. Value becomes Nothing and
            ' both YM and YMD read 0.
            dt.YMD = 20240230
            Assert.Equal({Nothing, 0, 0}, {dt.Value, dt.YM, dt.YMD})
            ' Hms is an hhmmss integer: 90530 gives 09:05:30. Hms_S pads it to "090530", and Hm_S
            ' keeps the first four digits.
            tm.Hms = 90530
            Assert.Equal(New TimeSpan(9, 5, 30), tm.Value)
            Assert.Equal({"090530", "0905"}, {tm.Hms_S, tm.Hm_S})
            tm.Hm_S = "1745"
            Assert.Equal(174500, tm.Hms)
            ' 1261 would be 00:12:61, and 61 seconds is invalid, so the value is cleared and Hms
            ' reads 0.
            tm.Hms = 1261
            Assert.Equal({Nothing, 0}, {tm.Value, tm.Hms})

            ' Code and name list: a deleted item (delFlg 1) is greyed; code and name select each other.
            cmb.InitListColumn()
            cmb.Add("01", "一般")
            cmb.Add("09", "旧会員", 1)
            Assert.Equal({Color.Empty, Color.Silver}, cmb.Items.Cast(Of ListItem)().Select(Function(i) i.BackColor))
            cmb.SelectedCode = "09"
            Assert.Equal("旧会員", cmb.SelectedValue)
            cmb.SelectedValue = "一般"
            Assert.Equal("01", cmb.SelectedCode)
            ' An unknown code clears the selection: the code becomes "" and the index -1.
            cmb.SelectedCode = "99"
            Assert.Equal({"", "-1"}, {cmb.SelectedCode, cmb.SelectedIndex.ToString()})
            cmb.ReadOnly = True
            ' Once ReadOnly is set, a mouse press must not drop the list down.
            MouseDown(cmb)
            Assert.False(cmb.DroppedDown)
        End Using

        Dim cell As New NumericUpDownCellEx()
        ' The editing control's bounds keep the cell's position and height but widen it by the
        ' vertical scroll bar's width. A 100-wide cell at (10,20) gives a width of 100 +
        ' VerticalScrollBarWidth.
        Dim bounds = CType(cell.GetType().GetMethod("GetEditingControlBounds", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cell, {New Rectangle(10, 20, 100, 21), 0}), Rectangle)
        Assert.Equal(New Rectangle(10, 20, 100 + SystemInformation.VerticalScrollBarWidth, 21), bounds)
    End Sub

    <Fact>
    Public Sub InputRangesRejectOrMoveValuesOutsideTheLimits()
        Using frm As New Form()
            Dim number As New GcNumberEx(Nothing) With {.MinValue = 0, .MaxValue = 100}, dt As New GcDateEx(Nothing)
            frm.Controls.AddRange({number, dt})
            frm.Show()
            ' With limits 0 to 100, assigning 101 or -1 throws instead of storing the value.
            Assert.Throws(Of Exception)(Sub() number.Value = 101)
            Assert.Throws(Of Exception)(Sub() number.Value = -1)
            number.Value = Nothing
            ' Value2 reads a cleared value as 0.
            Assert.Equal(0D, number.Value2)
            ' A typed value past the limits keeps the focus in the box until it is mended.
            number.SetValueRange()
            number.Text = "150"
            ' 150 is past the maximum, so validation is cancelled and ValidateChildren returns
            ' False.
            Assert.False(frm.ValidateChildren())
            number.Text = "50"
            Assert.True(frm.ValidateChildren())

            ' Dates: a value below the minimum is moved up at once, one past the maximum when the box is left.
            dt.MinValue = #2024/01/01#
            dt.MaxValue = #2024/12/31#
            ' 2023/12/31 is below the minimum, so SetValueRange moves it up to 2024/01/01 at once.
            dt.YMD = 20231231
            dt.SetValueRange()
            Assert.Equal(#2024/01/01#, dt.Value2)
            ' 2025/06/01 is past the maximum. Validation still succeeds, and the value becomes the
            ' maximum when the box is left.
            dt.YMD = 20250601
            Assert.True(frm.ValidateChildren())
            Assert.Equal(#2024/12/31#, dt.Value2)
            dt.MinValue = #2025/01/01#
            ' A minimum later than the maximum makes SetValueRange throw.
            Assert.Throws(Of Exception)(Sub() dt.SetValueRange())
        End Using
    End Sub

    <Fact>
    Public Sub SpreadListAndEntrySheetsJumpAndEditableCells()
        Using spd As New FpSpread()
            Dim sheet As New SheetView With {.ColumnCount = 3, .RowCount = 5}
            Dim names = {"山田", "佐藤", "山本", "鈴木", "山口"}
            For r As Integer = 0 To 4
                sheet.Cells(r, 1).Value = names(r)
            Next
            spd.Sheets.Add(sheet)
            ListSheetInit(spd)
            ' A list: whole rows in sky blue on white and green rows; F2 opens no editor and is left to the form.
            Assert.Equal(OperationMode.RowMode, sheet.OperationMode)
            Assert.Equal({Color.SkyBlue, Color.White, Color.FromArgb(&HB5, &HFF, &HB5)}, {sheet.SelectionBackColor, sheet.AlternatingRows(0).BackColor, sheet.AlternatingRows(1).BackColor})
            ' F2 is not handled, and no editing control is added to the spread.
            Assert.False(Press(spd, Keys.F2).Handled)
            Assert.Empty(spd.Controls)
            ' A row with a coloured cell clears the selection colour; a plain row, the first too, gets it back.
            sheet.Cells(1, 2).BackColor = Color.Yellow
            SetFocusRowBackColorNothingOnly(sheet, 1)
            Assert.Equal(Color.Empty, sheet.SelectionBackColor)
            SetFocusRowBackColorNothingOnly(sheet, 0)
            Assert.Equal(Color.SkyBlue, sheet.SelectionBackColor)

            ' Jump looks from the row after the current one, wrapping round to it last.
            Assert.Equal(Jump_Return.OK, Jump(spd, 1, 0, "山"))
            Assert.Equal(2, sheet.ActiveRowIndex)
            Assert.Equal(Jump_Return.OK, Jump(spd, 1, 3, "山"))
            Assert.Equal(4, sheet.ActiveRowIndex)
            Assert.Equal(Jump_Return.OK, Jump(spd, 1, 4, "山"))
            Assert.Equal(0, sheet.ActiveRowIndex)
            ' Row 1 is the only match for 佐, so the result is SamePlace. 田中 matches nothing, so
            ' the result is NotFound.
            Assert.Equal(Jump_Return.SamePlace, Jump(spd, 1, 1, "佐"))
            Assert.Equal(Jump_Return.NotFound, Jump(spd, 1, 1, "田中"))
        End Using

        Using spd As New FpSpread()
            Dim sheet As New SheetView With {.ColumnCount = 4, .RowCount = 3}
            sheet.Columns(3).CellType = New CellType.NumberCellType()
            spd.Sheets.Add(sheet)
            CellSheetInit(spd)
            ' The number cell's sub-editor is switched off once the sheet is set up for entry.
            Assert.False(CType(sheet.Columns(3).CellType, CellType.NumberCellType).EnableSubEditor)
            ' Enter goes to the next column, and from the last one to the next row.
            SetAndShowActiveCell(spd, 0, 3)
            ' Enter on row 0's last column, 3, moves to row 1, column 0.
            Press(spd, Keys.Enter)
            Assert.Equal({1, 0}, {sheet.ActiveRowIndex, sheet.ActiveColumnIndex})

            ' Editable cells skip locked cells, hidden columns and hidden rows.
            sheet.Columns(0).Locked = True
            sheet.Columns(2).Visible = False
            sheet.Rows(1).Visible = False
            SetAndShowActiveCell(spd, 0, 1)
            Dim visited As New List(Of String)
            ' Starting at 0,1, column 2 is skipped because it is hidden. Row 1 is skipped because
            ' it is hidden, and column 0 because it is locked. That gives 0,3, then 2,1, then 2,3,
            ' and the loop ends when no later cell is left.
            While SetFocusToNextEditableCell(spd)
                visited.Add(sheet.ActiveRowIndex & "," & sheet.ActiveColumnIndex)
            End While
            Assert.Equal({"0,3", "2,1", "2,3"}, visited)
            ' With True the search wraps from the last editable cell back to the first, 0,1.
            Assert.True(SetFocusToNextEditableCell(spd, True))
            Assert.Equal("0,1", sheet.ActiveRowIndex & "," & sheet.ActiveColumnIndex)
            ' From the first editable cell, going back fails unless wrapping is asked for, which
            ' lands on 2,3.
            Assert.False(SetFocusToPrevEditableCell(spd))
            Assert.True(SetFocusToPrevEditableCell(spd, True))
            Assert.Equal("2,3", sheet.ActiveRowIndex & "," & sheet.ActiveColumnIndex)
        End Using
    End Sub

    <Fact>
    Public Sub CalendarShowsTheMonthSelectsDaysAndMovesMonths()
        Using frm As New Form(), cal As New UcCalendar()
            Dim events As New List(Of String)
            AddHandler cal.SelectedDateChanged, Sub(s, e) events.Add("selected " & cal.SelectedDate.ToString("MM/dd"))
            AddHandler cal.DisplayDateChanged, Sub(s, e) events.Add("display " & cal.DisplayDate.ToString("yyyy/MM"))
            AddHandler cal.DayClick, Sub(s, e) events.Add("click")
            AddHandler cal.DayDoubleClick, Sub(s, e) events.Add("double")
            AddHandler cal.NextMonthClick, Sub(s, e) events.Add("next")
            AddHandler cal.PrevMonthClick, Sub(s, e) events.Add("prev")
            frm.Controls.Add(cal)
            frm.Show()
            ' Finds the day button by name in nested controls. r is the week row and c the weekday
            ' column, with column 0 on Sunday and column 6 on Saturday.
            Dim day = Function(r As Integer, c As Integer) CType(cal.Controls.Find("btnDay_" & r & "_" & c, True)(0), Button)
            ' A new calendar shows the current month.
            Assert.Equal(Today.ToString("yyyy年 MM月"), cal.Controls.Find("lblYM", True)(0).Text)
            Assert.NotEqual("", day(2, 3).Text)

            ' March 2024 begins on a Friday: the grid starts on Sunday 25 February, greyed; Sundays red, Saturdays blue.
            cal.DisplayDate = #2024/03/15#
            Assert.Equal({"25", "False", "Red", "Blue"}, {day(0, 0).Text, day(0, 0).Enabled.ToString(), day(0, 0).ForeColor.Name, day(0, 6).ForeColor.Name})
            ' The common colours reach the weekdays that have none of their own.
            cal.DaysForeColor = Color.Green
            cal.DaysBackColor = Color.Ivory
            Assert.Equal({"Red", "Green", "Ivory"}, {day(0, 0).ForeColor.Name, day(0, 1).ForeColor.Name, day(0, 1).BackColor.Name})
            ' Row 3, column 3 is 24 days after 25 February 2024, and the leap year makes that 20
            ' March. Row 3, column 4 is 21 March.
            day(3, 3).PerformClick()
            MouseDown(day(3, 4))
            day(3, 4).PerformClick()
            ' Pressing the day already selected raises "click" and then "double", with no second
            ' "selected" event, as the event list below shows.
            MouseDown(day(3, 4))
            day(3, 4).PerformClick()
            Assert.Equal(#2024/03/21#, cal.SelectedDate)
            ' Next, prev, prev ends in February with the day 15 kept. Each move raises its display
            ' change before its next or prev event.
            CType(cal.Controls.Find("btnNextMonth", True)(0), Button).PerformClick()
            CType(cal.Controls.Find("btnPrevMonth", True)(0), Button).PerformClick()
            CType(cal.Controls.Find("btnPrevMonth", True)(0), Button).PerformClick()
            Assert.Equal(#2024/02/15#, cal.DisplayDate)
            Assert.Equal({"display 2024/03", "selected 03/20", "click", "selected 03/21", "click", "double",
                          "display 2024/04", "next", "display 2024/03", "prev", "display 2024/02", "prev"}, events)
        End Using
    End Sub

    <Fact>
    Public Sub CsvSaveRemembersTheFolderDropsHiddenCellsAndRefusesAnAddedNameThatExists()
        Dim dir As String = NewFolder()
        ' HiddenExport is False, so hidden rows and columns are left out of the CSV.
        Using frm As New Form With {.Name = "FrmCsvTest", .Text = "会員一覧"}, csv As New UcCsv() With {.HiddenExport = False}
            frm.Controls.Add(csv)
            Dim seen As New List(Of String), shown As New List(Of String)
            Answer(SaveAs(Path.Combine(dir, "members.csv"), DialogOf(csv), seen))
            Assert.True(csv.SaveListToCsv(frm, MemberSheet()))
            ' The header comes from the column labels. Every field is quoted and every line ends
            ' in CRLF, the last one too. Hidden column 3, zero-width column 4 and hidden row 1 are
            ' all missing, and the date is written as yyyy/MM/dd.
            Assert.Equal("""コード"",""氏名"",""生年月日""" & vbCrLf & """001"",""山田 太郎"",""1980/04/01""" & vbCrLf &
                         """003"",""鈴木 一郎"",""1990/07/07""" & vbCrLf, File.ReadAllText(Path.Combine(dir, "members.csv")))

            ' The next save opens on the file saved last; cancelling saves nothing.
            Answer(SaveAs(Nothing, DialogOf(csv), seen))
            Assert.False(csv.SaveListToCsv(frm, MemberSheet()))
            ' The first dialog opened on the documents folder with the form's Text as the name.
            ' The second opened on the folder saved to last, with a trailing "/", and on
            ' members.csv.
            Assert.Equal({Utilitys.GetMyDocumenttFolderPath(), "会員一覧", dir & "/", "members.csv"}, seen)

            ' "members.txt" gets ".csv" added, and members.txt.csv is there already.
            File.WriteAllText(Path.Combine(dir, "members.txt.csv"), "old")
            ' Two answers are queued: one for the save dialog, then one for the error message it
            ' leads to.
            Answer(SaveAs("members.txt", DialogOf(csv)), Message(shown))
            Assert.False(csv.SaveListToCsv(frm, MemberSheet()))
            Assert.Equal({"CSVファイル出力エラー: " & Path.Combine(dir, "members.txt.csv") & "がすでに存在しているため、ファイルを保存できません。"}, shown)
            ' The file already there keeps its contents.
            Assert.Equal("old", File.ReadAllText(Path.Combine(dir, "members.txt.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelSaveWritesTheSheetsValuesAndStopsOnAnEmptyList()
        Dim dir As String = NewFolder()
        Using frm As New Form With {.Name = "FrmExcelTest"}, excel As New UcExcel()
            frm.Controls.Add(excel)
            Answer(SaveAs(Path.Combine(dir, "members.xlsx"), DialogOf(excel)))
            Assert.True(excel.SaveListToExcel(frm, MemberSheet()))
            ' Hidden rows and columns are exported by default; a zero-width column is not.
            Using book As New XLWorkbook(Path.Combine(dir, "members.xlsx"))
                Dim ws = book.Worksheet(1)
                ' The worksheet is named after the file name without its extension.
                Assert.Equal("members", ws.Name)
                ' Data starts on row 1 with no header row. Hidden column 3 and hidden row 1 are
                ' written, but zero-width column 4 is blank.
                Assert.Equal({"001", "山田 太郎", "1980/04/01", "memo0", "", "002", "003"},
                             {ws.Cell(1, 1).GetString(), ws.Cell(1, 2).GetString(), ws.Cell(1, 3).GetString(), ws.Cell(1, 4).GetString(),
                              ws.Cell(1, 5).GetString(), ws.Cell(2, 1).GetString(), ws.Cell(3, 1).GetString()})
                ' The date is stored as text in yyyy/MM/dd form, not as an Excel date.
                Assert.Equal(XLDataType.Text, ws.Cell(1, 3).DataType)
            End Using

            Dim shown As New List(Of String)
            Answer(Message(shown))
            ' An empty list shows the message before any save dialog, so only the message needs an
            ' answer.
            Assert.False(excel.SaveListToExcel(frm, New SheetView()))
            Assert.Equal({"確認: 一覧の表示件数が0件です。"}, shown)
            ' A save that fails shows the error and leaves the list's protection as it was.
            Answer(SaveAs("/proc/members.xlsx", DialogOf(excel)), Message(shown))
            Dim list As SheetView = MemberSheet()
            Assert.False(excel.SaveListToExcel(frm, list))
            ' shown still holds the earlier empty-list message, so the error is its second entry.
            Assert.Equal({"確認", "Excelファイル出力エラー"}, shown.Select(Function(m) m.Split(":"c)(0)))
            Assert.True(list.Protect)
        End Using
    End Sub

    <Fact>
    Public Sub LastDayOfTheMonthAndTheSettingsFile()
        ' GetLastDay takes yyyymm: 202402 gives 29 because 2024 is a leap year, 202302 gives 28
        ' and 202312 gives 31. Month 13 and the five-digit 20241 both give 0.
        Assert.Equal({29, 28, 31, 0, 0}, {GetLastDay(202402), GetLastDay(202302), GetLastDay(202312), GetLastDay(202313), GetLastDay(20241)})
        ' The settings file is Setting.ini beside the assembly holding Utilitys, joined with a
        ' backslash.
        Assert.Equal(Path.GetDirectoryName(GetType(Utilitys).Assembly.Location) & "\Setting.ini", GetIniFilePath())
    End Sub
End Class

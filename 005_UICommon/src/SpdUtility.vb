' Gives FarPoint Spread controls a common keyboard setup and look, moves the active cell, and
' builds number cell types. Callers run one of the init routines once per control: ListSheetInit
' for row-select lists, CellSheetInit for cell entry, or ListSheetInit_SelectionRenderer for an
' outlined selection. CellSheetInit reads column cell types when showSubEditor is False, so it
' should run after those are assigned. Jump, the SetAndShow helpers and the editable-cell walkers
' set ActiveRowIndex and ActiveColumnIndex, add a whole-row selection in RowMode, and scroll
' through ShowActiveCell. MyRenderer draws the outline for the selection-renderer setup and keeps
' a measured sheet width, which ResizeSelectionRenderer refreshes.
Option Explicit On
Option Infer On
Imports FarPoint.Win.Spread

Public Module SpdUtility
    '------------------------------------------------------------
    '　スプレッドシートの行の色
#Region "スプレッドシートの行の色"
#End Region

    '------------------------------------------------------------
    '　スプレッドシートの初期設定（こっから）
#Region "スプレッドシートの初期設定（よく使うシート用）"
    '--------------------------------------------------------------------------------
    Public SpdOddColor As Color = Color.White
    ''' <summary>
    ''' Color is a Structure, so ListSheetInit copies the current values into the sheet; changing
    ''' these fields later does not recolour sheets that were already initialised.
    ''' </summary>
    Public SpdEvenColor As Color = Color.FromArgb(&HB5, &HFF, &HB5)

    ''' <summary>
    ''' Read by ListSheetInit and again by SetFocusRowBackColorNothingOnly, which puts it back as
    ''' the selection colour when the row carries no colour of its own.
    ''' </summary>
    Public SpdSelectRowColor As Color = Color.SkyBlue

    '------------------------------------------------------------

    Public Sub ListSheetInit(spd As FpSpread, Optional isHeaderRenderer As Boolean = True, Optional isRetainSelectionBlock As Boolean = True)
        ' Sets up a list sheet: whole-row selection, Tab, Escape and F1 to F12 unbound,
        ' alternating row colours, and an optional header renderer. Every sheet-level step is
        ' skipped when ActiveSheet is Nothing, so only the control-level settings apply then.
        spd.AllowUserZoom = False                                       '//スプレッドのユーザによるズームを禁止

        spd.ColumnSplitBoxPolicy = SplitBoxPolicy.Never
        spd.RowSplitBoxPolicy = SplitBoxPolicy.Never

        spd.HorizontalScrollBarMode = FarPoint.Win.HorizontalScrollMode.Container
        spd.ScrollBarTrackPolicy = ScrollBarTrackPolicy.Both    '//スプレッドのスクロールバー

#Region "変換マップ"
        '　変換マップ
        Dim maps As New InputMap
        maps = spd.GetInputMap(InputMapMode.WhenFocused)
        ' Each key goes into both maps. WhenFocused applies while the spread itself has focus, and
        ' WhenAncestorOfFocused applies while an editor inside it has focus, so the key does
        ' nothing in either state.
        maps.Put(New Keystroke(Keys.Tab, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps = spd.GetInputMap(InputMapMode.WhenAncestorOfFocused)
        maps.Put(New Keystroke(Keys.Tab, Keys.None), FarPoint.Win.Spread.SpreadActions.None)

        maps = spd.GetInputMap(InputMapMode.WhenFocused)
        ' Escape and F1 to F12 are mapped to SpreadActions.None, so the grid runs none of its own
        ' actions for them.
        maps.Put(New Keystroke(Keys.Escape, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F1, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F2, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F3, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F4, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F5, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F6, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F7, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F8, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F9, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F10, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F11, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F12, Keys.None), FarPoint.Win.Spread.SpreadActions.None)

        maps = spd.GetInputMap(InputMapMode.WhenAncestorOfFocused)
        maps.Put(New Keystroke(Keys.Escape, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F1, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F2, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F3, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F4, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F5, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F6, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F7, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F8, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F9, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F10, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F11, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.F12, Keys.None), FarPoint.Win.Spread.SpreadActions.None)

        spd.FocusRenderer = Nothing

        Dim sheet = spd.ActiveSheet
        If sheet Is Nothing Then
        Else
            ' In RowMode a selection covers the whole row. SetAndShowActive* and the editable-cell
            ' walkers check this mode before they add a row selection.
            sheet.OperationMode = OperationMode.RowMode
            sheet.SelectionStyle = FarPoint.Win.Spread.SelectionStyles.SelectionColors
            sheet.SelectionBackColor = SpdSelectRowColor

            ' Row index 0 takes the first alternating style and index 1 the second, so rows 0, 2,
            ' 4 use SpdOddColor and rows 1, 3, 5 use SpdEvenColor.
            sheet.AlternatingRows(0).BackColor = SpdOddColor
            sheet.AlternatingRows(1).BackColor = SpdEvenColor

            sheet.ColumnHeader.DefaultStyle.VisualStyles = FarPoint.Win.VisualStyles.On
            sheet.RowHeader.DefaultStyle.VisualStyles = FarPoint.Win.VisualStyles.On
            If isHeaderRenderer = True Then
                ' One renderer instance is shared by the column and row headers, so any later
                ' change to its colours shows in both.
                Dim renderer As New FarPoint.Win.Spread.CellType.GradientHeaderRenderer
                renderer.ActiveTopColor = Color.Empty
                renderer.ActiveBottomColor = Color.Empty
                renderer.TopColor = Color.Empty
                renderer.BottomColor = Color.Empty
                renderer.SelectionBottomColor = Color.Empty
                renderer.SelectionTopColor = Color.Empty

                sheet.ColumnHeader.DefaultStyle.Renderer = renderer
                sheet.RowHeader.DefaultStyle.Renderer = renderer
            End If
        End If

        ' Passed straight through. The default True keeps the selection block displayed when the
        ' control loses focus.
        spd.RetainSelectionBlock = isRetainSelectionBlock

#End Region
    End Sub

    ''' <summary>
    ''' Chooses the sheet-wide selection colour from one row. If the row, or any cell in it, has a
    ''' back colour other than the defaults, the selection colour is cleared; otherwise
    ''' SpdSelectRowColor is used. The setting covers the whole sheet, so it has to be called again
    ''' when the active row changes.
    ''' </summary>
    Public Sub SetFocusRowBackColorNothingOnly(sheet As SheetView, rowIndex As Integer)
        ' Returns without change when the sheet has no rows or rowIndex is below 0.
        If sheet.RowCount > 0 = False OrElse rowIndex < 0 OrElse rowIndex > sheet.RowCount Then Exit Sub

        Dim isSetting = False
        ' The row-level colour is compared first. Only when it equals the default row colour are
        ' the cells checked one by one against the sheet's default style.
        If sheet.Rows(rowIndex).BackColor <> sheet.Rows.Default.BackColor Then
            isSetting = True
        Else
            ' The loop keeps going after a hit, but once isSetting is True the result stays the
            ' same.
            For Each col As Column In sheet.Columns
                If sheet.Cells(rowIndex, col.Index).BackColor <> sheet.DefaultStyle.BackColor Then
                    isSetting = True
                End If
            Next
        End If
        If isSetting Then
            ' Assigning Nothing to a Color gives Color.Empty.
            sheet.SelectionBackColor = Nothing
        Else
            sheet.SelectionBackColor = SpdSelectRowColor
        End If
    End Sub

    ''' <summary>
    ''' Sets up a sheet for cell-by-cell entry. Enter moves to the next column and wraps, Tab does
    ''' nothing, Ctrl+C, Ctrl+V and Ctrl+X are unbound, and a 2-pixel black frame marks the active
    ''' cell. isFunctionKill turns the Escape and F-key suppression on or off, and isHeaderColorSet
    ''' does the same for the header renderer.
    ''' </summary>
    Public Sub CellSheetInit(spd As FpSpread, Optional isHeaderColorSet As Boolean = True, Optional isFunctionKill As Boolean = True, Optional showSubEditor As Boolean = False)
        spd.AllowUserZoom = False
        spd.ColumnSplitBoxPolicy = SplitBoxPolicy.Never
        spd.RowSplitBoxPolicy = SplitBoxPolicy.Never
        spd.HorizontalScrollBarMode = FarPoint.Win.HorizontalScrollMode.Container
        spd.ScrollBarTrackPolicy = ScrollBarTrackPolicy.Both

        '//変換マップ
        Dim maps As New InputMap
        maps = spd.GetInputMap(InputMapMode.WhenFocused)
        maps.Put(New Keystroke(Keys.Tab, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        ' MoveToNextColumnWrap carries Enter from the last column on to the next row.
        maps.Put(New Keystroke(Keys.Enter, Keys.None), FarPoint.Win.Spread.SpreadActions.MoveToNextColumnWrap)
        maps = spd.GetInputMap(InputMapMode.WhenAncestorOfFocused)
        maps.Put(New Keystroke(Keys.Tab, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.Enter, Keys.None), FarPoint.Win.Spread.SpreadActions.MoveToNextColumnWrap)

        If isFunctionKill Then
            maps = spd.GetInputMap(InputMapMode.WhenFocused)
            maps.Put(New Keystroke(Keys.Escape, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F1, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F2, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F3, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F4, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F5, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F6, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F7, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F8, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F9, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F10, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F11, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F12, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps = spd.GetInputMap(InputMapMode.WhenAncestorOfFocused)
            maps.Put(New Keystroke(Keys.Escape, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F1, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F2, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F3, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F4, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F5, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F6, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F7, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F8, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F9, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F10, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F11, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
            maps.Put(New Keystroke(Keys.F12, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        End If

        maps = spd.GetInputMap(InputMapMode.WhenFocused)
        ' The copy, paste and cut shortcuts are unbound only in the WhenFocused map, unlike Tab
        ' and Enter. While a cell editor is open, the WhenAncestorOfFocused map keeps whatever
        ' bindings it has for them.
        maps.Put(New Keystroke(Keys.C, Keys.Control), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.V, Keys.Control), FarPoint.Win.Spread.SpreadActions.None)
        maps.Put(New Keystroke(Keys.X, Keys.Control), FarPoint.Win.Spread.SpreadActions.None)
        ' Applied only when an active sheet exists; the sheet then allows just a single selection.
        If spd.ActiveSheet Is Nothing = False Then spd.ActiveSheet.SelectionPolicy = FarPoint.Win.Spread.Model.SelectionPolicy.Single

        spd.FocusRenderer = New FarPoint.Win.Spread.SolidFocusIndicatorRenderer(Color.Black, 2)
        If isHeaderColorSet = True Then
            Dim sheet = spd.ActiveSheet
            If sheet Is Nothing Then
            Else
                sheet.ColumnHeader.DefaultStyle.VisualStyles = FarPoint.Win.VisualStyles.On
                sheet.RowHeader.DefaultStyle.VisualStyles = FarPoint.Win.VisualStyles.On

                Dim renderer As New FarPoint.Win.Spread.CellType.GradientHeaderRenderer
                renderer.ActiveTopColor = Color.Empty
                renderer.ActiveBottomColor = Color.Empty
                renderer.TopColor = Color.Empty
                renderer.BottomColor = Color.Empty
                renderer.SelectionBottomColor = Color.Empty
                renderer.SelectionTopColor = Color.Empty

                sheet.ColumnHeader.DefaultStyle.Renderer = renderer
                sheet.RowHeader.DefaultStyle.Renderer = renderer
            End If
        End If

        '入力もさせない。(受渡日や、代渡し日、契約名（選挙名）が表示されなくなるので）
        If showSubEditor = False Then
            Dim sheet = spd.ActiveSheet
            If sheet Is Nothing Then
            Else
                Dim colIndex As Integer
                ' Only the column-level CellType is examined here. Cell types set on single cells
                ' or rows are left as they are.
                For colIndex = 0 To sheet.ColumnCount - 1
                    If sheet.Columns(colIndex).CellType Is Nothing = False Then
                        Try
                            ' The checks use exact GetType equality, so a subclass of these cell
                            ' types is not changed. Any exception raised for a column is
                            ' swallowed, and the loop goes on to the next column.
                            If sheet.Columns(colIndex).CellType.[GetType]().Equals(GetType(FarPoint.Win.Spread.CellType.CurrencyCellType)) Then
                                Dim testCellType As CellType.CurrencyCellType = DirectCast(sheet.Columns(colIndex).CellType, CellType.CurrencyCellType)
                                testCellType.EnableSubEditor = False
                            ElseIf sheet.Columns(colIndex).CellType.[GetType]().Equals(GetType(FarPoint.Win.Spread.CellType.NumberCellType)) Then
                                Dim testCellType As CellType.NumberCellType = DirectCast(sheet.Columns(colIndex).CellType, CellType.NumberCellType)
                                testCellType.EnableSubEditor = False
                            ElseIf sheet.Columns(colIndex).CellType.[GetType]().Equals(GetType(FarPoint.Win.Spread.CellType.PercentCellType)) Then
                                Dim testCellType As CellType.PercentCellType = DirectCast(sheet.Columns(colIndex).CellType, CellType.PercentCellType)
                                testCellType.EnableSubEditor = False
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If
    End Sub

#End Region
    '------------------------------------------------------------
    '　スプレットシート検索のためのジャンプ機能
    '   戻り値：　　0 =見つからない 1 ＝jumpOK　2=　同じ場所にいる
#Region "スプレットシート検索のためのジャンプ機能"
    Public Enum Jump_Return
        NotFound = 0
        OK = 1
        SamePlace = 2
    End Enum
    ''' <summary>
    ''' Searches column col for a cell whose value contains str, starting below row. On a hit it
    ''' makes that cell active and scrolls to it. It returns SamePlace when the only match is the
    ''' starting row itself (reached last, after the wrap) and OK otherwise. On NotFound the active
    ''' cell is not changed.
    ''' </summary>
    Public Function Jump(spd As FpSpread, col As Integer, row As Integer, str As String) As Jump_Return
        Dim spdSheet As SheetView = spd.ActiveSheet
        Dim i As Integer
        Dim searchRow As Integer, lastRow As Integer
        Dim str_search As String

        ' Scanning starts on the row after the current one and wraps to row 0, checking
        ' RowCount rows in all. With 5 rows and row = 1, the order is 2, 3, 4, 0, 1. With no
        ' rows, lastRow is -1 and the loop never runs, so the result is NotFound.
        searchRow = row + 1
        lastRow = spdSheet.RowCount - 1
        ' The pattern is *TEXT*, so Like matches the text anywhere in the cell. Characters such as
        ' ?, # and [ in str keep their meaning as Like pattern characters.
        str_search = "*" & StrConv(str, VbStrConv.Uppercase) & "*"

        ' When row is the last row, the start wraps to row 0 before the loop begins.
        If searchRow > lastRow Then
            searchRow = 0
        End If
        For i = 0 To lastRow
            ' Value is an Object, so Like compares its string form; numbers and dates are matched
            ' by their text.
            If spdSheet.Cells(searchRow, col).Value Like str_search Then
                SetAndShowActiveCell(spd, searchRow, col)
                If searchRow = row Then
                    Return Jump_Return.SamePlace
                End If
                Return Jump_Return.OK
            End If

            ' Steps to the next row, going back to row 0 after the last row.
            If searchRow >= lastRow Then
                searchRow = 0
            Else
                searchRow += 1
            End If
        Next
        Return Jump_Return.NotFound
    End Function

#End Region
    '------------------------------------------------------------
    '　スプレットシート セットしてからの　ShowActiveCell
    '
#Region "スプレットシート セットしてからの　ShowActiveCell"
    ''' <summary>
    ''' Nearest scrolls only as far as needed to bring the active cell into view.
    ''' </summary>
    Public Sub ShowActiveCell(spd As FpSpread)
        spd.ShowActiveCell(VerticalPosition.Nearest,
                           HorizontalPosition.Nearest)
    End Sub

    ''' <summary>
    ''' Sets the active cell, adds a selection of the whole row in RowMode (a column index and count
    ''' of -1 mean all columns), then scrolls. The indexes are not range-checked here.
    ''' </summary>
    Public Sub SetAndShowActiveCell(spd As FpSpread, row As Integer, column As Integer)
        Dim sheet As SheetView = spd.ActiveSheet
        sheet.ActiveRowIndex = row
        sheet.ActiveColumnIndex = column

        If sheet.OperationMode = OperationMode.RowMode Then sheet.AddSelection(sheet.ActiveRowIndex, -1, 1, -1)
        ShowActiveCell(spd)
    End Sub
    ''' <summary>
    ''' Like SetAndShowActiveCell, but the active column stays where it is.
    ''' </summary>
    Public Sub SetAndShowActiveRow(spd As FpSpread, row As Integer)
        Dim sheet As SheetView = spd.ActiveSheet
        sheet.ActiveRowIndex = row

        If sheet.OperationMode = OperationMode.RowMode Then sheet.AddSelection(sheet.ActiveRowIndex, -1, 1, -1)
        ShowActiveCell(spd)
    End Sub
    ''' <summary>
    ''' The active row stays where it is; in RowMode that row is added to the selection again.
    ''' </summary>
    Public Sub SetAndShowActiveColumn(spd As FpSpread, column As Integer)
        Dim sheet As SheetView = spd.ActiveSheet
        sheet.ActiveColumnIndex = column

        If sheet.OperationMode = OperationMode.RowMode Then sheet.AddSelection(sheet.ActiveRowIndex, -1, 1, -1)
        ShowActiveCell(spd)
    End Sub

#End Region
    '------------------------------------------------------------
    '　位置設定
#Region "位置設定"
    ''' <summary>
    ''' Moves to the next cell after the active one that is visible, unlocked, a tab stop and
    ''' focusable, scanning right and then down. When none is left and isLoop is True, the scan
    ''' restarts at row 0 column 0. That restart covers the starting cell too, so if it is the only
    ''' editable cell, it is chosen again and the result is still True.
    ''' </summary>
    Public Function SetFocusToNextEditableCell(spd As FpSpread, Optional isLoop As Boolean = False) As Boolean
        Dim spdSheet As SheetView = spd.ActiveSheet

        Dim rowIdx As Integer = spdSheet.ActiveRowIndex
        Dim columnIdx As Integer = spdSheet.ActiveColumnIndex
        Dim ret As Boolean = SetFocusToNextEditableCell(spdSheet, rowIdx, columnIdx)
        If ret = False Then
            If isLoop = True Then
                ret = SetFocusToNextEditableCell(spdSheet, 0, -1)
            Else
                If spd.Enabled = True Then
                    spd.Enabled = False
                    spd.Enabled = True
                End If
            End If
        End If

        ' Scrolling happens only when the active cell really moved. A failed search, or a loop
        ' back to the same cell, leaves the view unchanged.
        If rowIdx <> spdSheet.ActiveRowIndex OrElse columnIdx <> spdSheet.ActiveColumnIndex Then
            'ActiveCellだけに対して処理する
            ShowActiveCell(spd)
        End If

        Return ret
    End Function

    Private Function SetFocusToNextEditableCell(spd_sheet As SheetView) As Boolean
        Dim rowIdx As Integer = spd_sheet.ActiveRowIndex
        Dim columnIdx As Integer = spd_sheet.ActiveColumnIndex

        Return SetFocusToNextEditableCell(spd_sheet, rowIdx, columnIdx)
    End Function

    ''' <summary>
    ''' Walks row by row from one column right of the start. Hidden or zero-height rows are passed
    ''' over whole. In the other rows, hidden or zero-width columns, locked cells, and cells that
    ''' are not TabStop or not CanFocus are skipped. Example with 3 columns and a start at (0,2):
    ''' column 3 is out of range, so the scan moves on to row 1 column 0.
    ''' </summary>
    Private Function SetFocusToNextEditableCell(spd_sheet As SheetView, startRowIdx As Integer, startColIndex As Integer) As Boolean
        Dim rowIndex As Integer
        Dim colIndex As Integer

        rowIndex = startRowIdx
        colIndex = startColIndex + 1
        While rowIndex < spd_sheet.RowCount
            If spd_sheet.Rows(rowIndex).Visible = False OrElse spd_sheet.Rows(rowIndex).Height = 0 Then
                rowIndex += 1
                Continue While
            End If

            While colIndex < spd_sheet.ColumnCount
                If Not (spd_sheet.Columns(colIndex).Visible) OrElse spd_sheet.Columns(colIndex).Width = 0 Then
                    colIndex += 1
                    Continue While
                End If

                ' GetStyleInfo returns the combined style for the cell, so a lock set at the cell,
                ' row, column or sheet level all count.
                If spd_sheet.GetStyleInfo(rowIndex, colIndex).Locked Then
                    colIndex += 1
                    Continue While
                End If

                If Not (spd_sheet.GetStyleInfo(rowIndex, colIndex).TabStop) OrElse Not (spd_sheet.GetStyleInfo(rowIndex, colIndex).CanFocus) Then
                    colIndex += 1
                    Continue While
                End If

                ' On success only the sheet's active cell and selection change here; the public
                ' caller decides whether to scroll.
                spd_sheet.ActiveRowIndex = rowIndex
                spd_sheet.ActiveColumnIndex = colIndex

                If spd_sheet.OperationMode = OperationMode.RowMode Then spd_sheet.AddSelection(rowIndex, -1, 1, -1)
                Return True
            End While

            rowIndex += 1
            colIndex = 0
        End While

        ' Returning False leaves the active cell and selection untouched.
        Return False
    End Function

    ''' <summary>
    ''' Mirror of SetFocusToNextEditableCell that scans left and then up. With isLoop the restart
    ''' starts from the last row and column ColumnCount, which the inner search turns into the last
    ''' column.
    ''' </summary>
    Public Function SetFocusToPrevEditableCell(spd As FpSpread, Optional isLoop As Boolean = False) As Boolean
        Dim spdSheet As SheetView = spd.ActiveSheet

        Dim rowIdx As Integer = spdSheet.ActiveRowIndex
        Dim columnIdx As Integer = spdSheet.ActiveColumnIndex
        Dim ret As Boolean = SetFocusToPrevEditableCell(spdSheet, rowIdx, columnIdx)
        If ret = False Then
            If isLoop = True Then
                ret = SetFocusToPrevEditableCell(spdSheet, spdSheet.RowCount - 1, spdSheet.ColumnCount)
            Else
                If spd.Enabled = True Then
                    spd.Enabled = False
                    spd.Enabled = True
                End If
            End If
        End If

        If rowIdx <> spdSheet.ActiveRowIndex OrElse columnIdx <> spdSheet.ActiveColumnIndex Then
            'ActiveCellだけに対して処理する
            ShowActiveCell(spd)
        End If

        Return ret
    End Function

    Private Function SetFocusToPrevEditableCell(spd_sheet As SheetView) As Boolean
        Dim rowIdx As Integer = spd_sheet.ActiveRowIndex
        Dim columnIdx As Integer = spd_sheet.ActiveColumnIndex

        Return SetFocusToPrevEditableCell(spd_sheet, rowIdx, columnIdx)
    End Function

    ''' <summary>
    ''' Uses the same skip rules as the forward search, walking left. After a visible row is used
    ''' up, the column goes back to ColumnCount - 1 on the row above. A start row of -1, as in a
    ''' looping restart on an empty sheet, returns False at once.
    ''' </summary>
    Private Function SetFocusToPrevEditableCell(spd_sheet As SheetView, startRowIdx As Integer, startColIndex As Integer) As Boolean
        Dim rowIndex As Integer
        Dim colIndex As Integer

        rowIndex = startRowIdx
        colIndex = startColIndex - 1

        While rowIndex >= 0
            If spd_sheet.Rows(rowIndex).Visible = False OrElse spd_sheet.Rows(rowIndex).Height = 0 Then
                rowIndex -= 1
                Continue While
            End If

            While colIndex >= 0
                If Not (spd_sheet.Columns(colIndex).Visible) OrElse spd_sheet.Columns(colIndex).Width = 0 Then
                    colIndex -= 1
                    Continue While
                End If

                If spd_sheet.GetStyleInfo(rowIndex, colIndex).Locked Then
                    colIndex -= 1
                    Continue While
                End If

                If Not (spd_sheet.GetStyleInfo(rowIndex, colIndex).TabStop) OrElse Not (spd_sheet.GetStyleInfo(rowIndex, colIndex).CanFocus) Then
                    colIndex -= 1
                    Continue While
                End If

                spd_sheet.ActiveRowIndex = rowIndex
                spd_sheet.ActiveColumnIndex = colIndex

                If spd_sheet.OperationMode = OperationMode.RowMode Then spd_sheet.AddSelection(rowIndex, -1, 1, -1)
                Return True
            End While

            rowIndex -= 1
            colIndex = spd_sheet.ColumnCount - 1
        End While
        Return False
    End Function

#End Region

#Region "Renderer:フォーカスセルのみに背景色をセット"

    ''' <summary>
    ''' Alternative list setup: single-cell selection drawn by MyRenderer instead of a colour, Tab
    ''' unbound, zoom and split boxes off. The same MyRenderer is installed as both focus and
    ''' selection renderer. It measures the sheet once here, so ResizeSelectionRenderer must run
    ''' after column widths or visibility change.
    ''' </summary>
    Public Sub ListSheetInit_SelectionRenderer(spd As FpSpread)
        spd.AllowUserZoom = False                       '//スプレッドのユーザによるズームを禁止

        spd.ColumnSplitBoxPolicy = SplitBoxPolicy.Never
        spd.RowSplitBoxPolicy = SplitBoxPolicy.Never

#Region "変換マップ"
        '　変換マップ
        Dim maps As New InputMap
        maps = spd.GetInputMap(InputMapMode.WhenFocused)
        maps.Put(New Keystroke(Keys.Tab, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
        maps = spd.GetInputMap(InputMapMode.WhenAncestorOfFocused)
        maps.Put(New Keystroke(Keys.Tab, Keys.None), FarPoint.Win.Spread.SpreadActions.None)
#End Region

        Dim sheet As SheetView = spd.ActiveSheet

        If sheet Is Nothing Then
        Else
            sheet.OperationMode = OperationMode.SingleSelect
            sheet.SelectionStyle = FarPoint.Win.Spread.SelectionStyles.SelectionRenderer
        End If

        spd.RetainSelectionBlock = True

        ' The constructor measures spd.ActiveSheet, so this call needs an active sheet.
        Dim renderer As New MyRenderer(spd.ActiveSheet, Color.Black, 2)
        spd.FocusRenderer = renderer
        spd.SelectionRenderer = renderer
    End Sub

    ''' <summary>
    ''' Re-measures the installed MyRenderer. When another renderer, or none, is installed, TryCast
    ''' gives Nothing and the method does nothing.
    ''' </summary>
    Public Sub ResizeSelectionRenderer(spd As FpSpread)
        Dim renderer As MyRenderer = TryCast(spd.SelectionRenderer, MyRenderer)
        If renderer Is Nothing = False Then
            renderer.Resize(spd.ActiveSheet)
        End If
    End Sub

#End Region

#Region "数値セル作成"
    ''' <summary>
    ''' Builds a number cell whose input format is the display format with commas removed and each 0
    ''' turned into #. Example: "#,##0.00" gives the input format "###.##" and display fields with a
    ''' comma group separator, 1 minimum integer digit and 2 minimum decimal digits. displayFormat
    ''' must not be Nothing, because Replace is called on it here.
    ''' </summary>
    Public Function CreateDisplayNumber(displayFormat As String, maxValue As Decimal, Optional isZeroValueBlank As Boolean = True, Optional minValue As Decimal = 0, Optional isShowNegativePrefix As Boolean = False) As GrapeCity.Win.Spread.InputMan.CellType.GcNumberCellType
        Return CreateInputNumber(displayFormat.Replace(",", String.Empty).Replace("0", "#"), displayFormat, maxValue, isZeroValueBlank, minValue, isShowNegativePrefix)
    End Function

    '''<summary>
    '''数値セル作成
    '''</summary>
    '''<param name="isZeroValueBlank">Zero値の場合に値を表示しない</param>
    '''<param name="minValue">最小値。省略時は０</param>
    '''<param name="isShowNegativePrefix">負の数のときに”－”を表示するかどうか。省略時は表示しない</param>
    '''<remarks></remarks>
    Public Function CreateInputNumber(inputFormat As String, displayFormat As String, maxValue As Decimal, Optional isZeroValueBlank As Boolean = True, Optional minValue As Decimal = 0, Optional isShowNegativePrefix As Boolean = False) As GrapeCity.Win.Spread.InputMan.CellType.GcNumberCellType
        ' MaxMinBehavior.Clear clears a value that falls outside MinValue to MaxValue. With the
        ' default minValue of 0, negative entries are out of range.
        Dim cellType As New GrapeCity.Win.Spread.InputMan.CellType.GcNumberCellType
        cellType.MaxMinBehavior = GrapeCity.Win.Spread.InputMan.CellType.MaxMinBehavior.Clear
        cellType.MaxValue = maxValue
        cellType.MinValue = minValue
        Dim zeroValue As String = String.Empty
        ' When isZeroValueBlank is True, zero is shown as a single space, otherwise as "0"; the
        ' DisplayZero and Zero alternate texts get the same string.
        If isZeroValueBlank Then zeroValue = " " Else zeroValue = "0"
        cellType.AlternateText.DisplayZero.Text = zeroValue
        cellType.AlternateText.Zero.Text = zeroValue

        Dim negPrefixValue As String = String.Empty
        If isShowNegativePrefix Then negPrefixValue = "-"

        Dim signField As New GrapeCity.Win.Spread.InputMan.CellType.Fields.NumberSignDisplayFieldInfo
        signField.NegativePattern = negPrefixValue
        Dim integerField As New GrapeCity.Win.Spread.InputMan.CellType.Fields.NumberIntegerPartDisplayFieldInfo
        Dim separatorField As New GrapeCity.Win.Spread.InputMan.CellType.Fields.NumberDecimalSeparatorDisplayFieldInfo
        Dim decimalField As New GrapeCity.Win.Spread.InputMan.CellType.Fields.NumberDecimalPartDisplayFieldInfo
        ' Without a display format, the four display fields keep their default settings.
        If String.IsNullOrEmpty(displayFormat) = False Then
            Dim formatParts() As String = displayFormat.Split(CChar("."))
            Dim integerFormat As String = String.Empty
            Dim decimalFormat As String = String.Empty
            For i As Integer = 0 To formatParts.Length - 1
                If i = 0 Then
                    integerFormat = formatParts(i)
                Else
                    decimalFormat = formatParts(i)
                End If
            Next
            Dim sepChar As Char = ChrW(0)
            ' Any comma in the integer part turns on grouping with ","; where the commas sit does
            ' not matter.
            If integerFormat.Contains(",") Then sepChar = CChar(",")
            integerField.GroupSeparator = sepChar
            ' MinDigits counts the '0' characters on each side of the point. For "#,##0.00"
            ' that is 1 integer digit and 2 decimal digits. If the format has more than one
            ' ".", decimalFormat is the last piece.
            integerField.MinDigits = integerFormat.Length - (integerFormat.Replace("0", String.Empty)).Length
            decimalField.MinDigits = decimalFormat.Length - (decimalFormat.Replace("0", String.Empty)).Length
        End If

        ' Any display fields the cell type already held are removed first, and the new ones appear
        ' as sign, integer part, decimal separator, decimal part.
        cellType.DisplayFields.Clear()
        cellType.DisplayFields.Add(signField)
        cellType.DisplayFields.Add(integerField)
        cellType.DisplayFields.Add(separatorField)
        cellType.DisplayFields.Add(decimalField)

        ' negPrefixValue is passed here as well as to the display sign field, so entry and display
        ' use the same "-" or empty prefix.
        cellType.Fields.SetFields(inputFormat, String.Empty, String.Empty, negPrefixValue, String.Empty)

        ' Drop-down, side buttons and spin are all turned off, which leaves plain keyboard entry
        ' with the caret at the left when the cell gets focus.
        cellType.DropDown.AllowDrop = False
        cellType.FocusPosition = GrapeCity.Win.Spread.InputMan.CellType.EditorBaseFocusCursorPosition.Left
        cellType.SideButtons.Clear()
        cellType.Spin.AllowSpin = False

        Return cellType
    End Function

#End Region

    ''' <summary>
    ''' Draws one outline box across a row of cells. Every painted cell gets top and bottom edges,
    ''' the cell at x = 0 also gets a left edge, and the cell ending at sheet_width also gets a
    ''' right edge.
    ''' </summary>
    Private Class MyRenderer
        Implements IFocusIndicatorRenderer, ISelectionRenderer
        ''' <summary>
        ''' The wrapped solid renderer that draws the lines, with the colour and thickness given to
        ''' the constructor.
        ''' </summary>
        Dim renderer As IFocusIndicatorRenderer

        ''' <summary>
        ''' Sum of the widths of the visible row-header columns and visible sheet columns, compared
        ''' with x + width in PaintSelection.
        ''' </summary>
        Dim sheet_width As Integer

        Public Sub New(sheet As SheetView, clr As Color, thick As Integer)
            sheet_width = 0
            renderer = New SolidFocusIndicatorRenderer(clr, thick)
            Resize(sheet)
        End Sub
        ''' <summary>
        ''' Recomputes sheet_width from scratch. Example: a 40-pixel row header and visible columns
        ''' of 100 and 80 give 220, so a cell at x = 140 with width 80 gets a right edge.
        ''' </summary>
        Public Sub Resize(sheet As SheetView)
            sheet_width = 0
            For i = 0 To sheet.RowHeader.Columns.Count - 1
                If sheet.RowHeader.Columns(i).Visible Then sheet_width += sheet.RowHeader.Columns(i).Width
            Next
            For i = 0 To sheet.Columns.Count - 1
                If sheet.Columns(i).Visible Then sheet_width += sheet.Columns(i).Width
            Next
        End Sub

        ''' <summary>
        ''' The edge flags passed in are ignored; the edges are chosen from x and width, the same
        ''' way as for a selection.
        ''' </summary>
        Public Sub Paint(g As Graphics, x As Integer, y As Integer, width As Integer, height As Integer, left As Boolean, top As Boolean, right As Boolean, bottom As Boolean) Implements IFocusIndicatorRenderer.Paint
            PaintSelection(g, x, y, width, height)
        End Sub

        Public Sub PaintSelection(g As Graphics, x As Integer, y As Integer, width As Integer, height As Integer) Implements ISelectionRenderer.PaintSelection
            ' x = 0 is tested first, so a cell that both starts at 0 and ends at sheet_width gets
            ' a left edge but no right edge.
            If x = 0 Then
                renderer.Paint(g, x, y, width, height, True, True, False, True)
            ElseIf x + width = sheet_width Then
                renderer.Paint(g, x, y, width, height, False, True, True, True)
            Else
                renderer.Paint(g, x, y, width, height, False, True, False, True)
            End If

        End Sub
    End Class
End Module

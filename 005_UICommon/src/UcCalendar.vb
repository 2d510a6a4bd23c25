''' <summary>
''' A month calendar user control. A header holds previous and next arrow buttons around a
''' year-month label, and below it sit seven weekday labels and a 6×7 grid of designer-made day
''' buttons, which the constructor gathers into arrays. ShowDays repaints the whole grid from the
''' displayed date, the selected date and several colour caches, and the date and colour setters
''' call it once they change something. SetSizeAndLocation recomputes all geometry on load, on
''' resize and when header settings change. Dates are stored at midnight so they compare by day and
''' match dictionary keys. The _eventCancelFlg flag is true until Load finishes and while a handler
''' runs, so resize and click handlers skip work at those times; mouse-down timing and the click
''' handler together tell single clicks from double clicks on the same day.
''' </summary>
Public Class UcCalendar
    ' 初期表示動作中フラグ
    Private _eventCancelFlg As Boolean = True
    ' 日付ボタンズコントロール
    Private _btnDay As Button(,) = New Button(5, 6) {}
    ' 曜日名ラベルズコントロール
    Private _lblWeekDay As Label() = New Label(6) {}
    ' 表示中年月
    Private _displayDate As DateTime = (Now.ToString("yyyy/MM/dd") & " 00:00:00")
    ' 選択中年月日
    Private _selectedDate As DateTime = (Now.ToString("yyyy/MM/dd") & " 00:00:00")
    ' 日付ボタンの背景色・・・_daysBackColor_DayOfWeekにてサポートされない曜日(Date)または無効の日付(Date)用
    Private _daysBackColor As System.Drawing.Color = System.Drawing.Color.White
    ' 日付ボタンの文字色・・・_daysForeColor_DayOfWeekにてサポートされない曜日(Date)または無効の日付(Date)用
    Private _daysForeColor As System.Drawing.Color = System.Drawing.Color.Black
    ' 曜日(Class:DayOfWeek)ごとの日付ボタンの背景色
    Private _daysBackColor_DayOfWeek As System.Drawing.Color() = New System.Drawing.Color(6) {}
    ' 曜日(Class:DayOfWeek)ごとの日付ボタンの文字色
    Private _daysForeColor_DayOfWeek As System.Drawing.Color() = New System.Drawing.Color(6) {}
    ' 指定した日付(Date)に適用する日付ボタンの背景色
    Private _daysBackColor_Date As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color) = New System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color)()
    ' 指定した日付(Date)に適用する日付ボタンの文字色
    Private _daysForeColor_Date As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color) = New System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color)()
    ' すべての曜日の曜日名ラベル背景色の既定値
    Private _dayOfWeekBackColor As System.Drawing.Color = System.Drawing.Color.White
    ' すべての曜日の曜日名ラベル文字色の既定値
    Private _dayOfWeekForeColor As System.Drawing.Color = System.Drawing.Color.Black
    ' 曜日(Class:DayOfWeek)ごとの曜日名ラベルの背景色
    Private _dayOfWeekBackColor_DayOfWeek As System.Drawing.Color() = New System.Drawing.Color(6) {}
    ' 曜日(Class:DayOfWeek)ごとの曜日名ラベルの文字色
    Private _dayOfWeekForeColor_DayOfWeek As System.Drawing.Color() = New System.Drawing.Color(6) {}
    ''' <summary>
    ''' Nothing means the weekday labels use the control's own Font; both DayOfWeek_Font and
    ''' SetDayOfWeekFont apply that fallback.
    ''' </summary>
    Private _dayOfWeekFont As Drawing.Font
    ' 選択中日付の背景色
    Private _selectedDateBackColor As System.Drawing.Color = _daysBackColor
    ' 選択中日付の文字色
    Private _selectedDateForeColor As System.Drawing.Color = _daysForeColor
    ' ボタンのクリック連続数
    Private _numClicks As Integer = 0
    ''' <summary>
    ''' Time of the last left mouse-down on any day button, in DateTime ticks (100 ns each), used by
    ''' btnDay_MouseDown to decide whether a press continues the current click series.
    ''' </summary>
    Private _clickTicks As Long
    ''' <summary>
    ''' Day of the previous day-button click; a later click counts as a double click only if it
    ''' lands on this same day.
    ''' </summary>
    Private _clickDate As Date


#Region "パブリック変数"
    ' 表示中年月
    Public Property DisplayDate() As DateTime
        Get
            Return _displayDate
        End Get
        Set(value As DateTime)
            ' Goes through SetDisplayDate, so the time of day is dropped, an unchanged day returns
            ' early, and otherwise the grid is redrawn and DisplayDateChanged is raised.
            SetDisplayDate(value)
        End Set
    End Property
    ' 選択中年月日
    Public Property SelectedDate() As DateTime
        Get
            Return _selectedDate
        End Get
        Set(value As DateTime)
            ' Goes through SetSelectedDate with the same midnight truncation and early return; a
            ' change redraws the grid and raises SelectedDateChanged.
            SetSelectedDate(value)
        End Set
    End Property
    ' 日付ボタンの背景色・・・_daysBackColor_DayOfWeekにてサポートされない曜日(Date)または無効の日付(Date)用
    Public Property DaysBackColor() As System.Drawing.Color
        Get
            Return _daysBackColor
        End Get
        Set(value As System.Drawing.Color)
            ' Delegates to SetDateBackColor, which also moves the weekday entries still following
            ' the common colour; the getter returns only the common value, not what a given
            ' weekday currently uses.
            SetDateBackColor(value)
        End Set
    End Property
    ' 日付ボタンの文字色・・・_daysForeColor_DayOfWeekにてサポートされない曜日(Date)または無効の日付(Date)用
    Public Property DaysForeColor() As System.Drawing.Color
        Get
            Return _daysForeColor
        End Get
        Set(value As System.Drawing.Color)
            SetDateForeColor(value)
        End Set
    End Property
    ' 日付ボタンの背景色
    Public Property DaysBackColor_Sunday() As System.Drawing.Color
        Get
            ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so its value indexes the seven-entry
            ' colour arrays directly; the same holds for every weekday property below.
            Return _daysBackColor_DayOfWeek(DayOfWeek.Sunday)
        End Get
        Set(value As System.Drawing.Color)
            ' Setting the colour a weekday already has returns early without a redraw.
            SetDaysBackColor_DayOfWeek(DayOfWeek.Sunday, value)
        End Set
    End Property
    Public Property DaysForeColor_Sunday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Sunday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Sunday, value)
        End Set
    End Property
    Public Property DaysBackColor_Monday() As System.Drawing.Color
        Get
            Return _daysBackColor_DayOfWeek(DayOfWeek.Monday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysBackColor_DayOfWeek(DayOfWeek.Monday, value)
        End Set
    End Property
    Public Property DaysForeColor_Monday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Monday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Monday, value)
        End Set
    End Property
    Public Property DaysBackColor_Tuesday() As System.Drawing.Color
        Get
            Return _daysBackColor_DayOfWeek(DayOfWeek.Tuesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysBackColor_DayOfWeek(DayOfWeek.Tuesday, value)
        End Set
    End Property
    Public Property DaysForeColor_Tuesday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Tuesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Tuesday, value)
        End Set
    End Property
    Public Property DaysBackColor_Wednesday() As System.Drawing.Color
        Get
            Return _daysBackColor_DayOfWeek(DayOfWeek.Wednesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysBackColor_DayOfWeek(DayOfWeek.Wednesday, value)
        End Set
    End Property
    Public Property DaysForeColor_Wednesday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Wednesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Wednesday, value)
        End Set
    End Property
    Public Property DaysBackColor_Thursday() As System.Drawing.Color
        Get
            Return _daysBackColor_DayOfWeek(DayOfWeek.Thursday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysBackColor_DayOfWeek(DayOfWeek.Thursday, value)
        End Set
    End Property
    Public Property DaysForeColor_Thursday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Thursday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Thursday, value)
        End Set
    End Property
    Public Property DaysBackColor_Friday() As System.Drawing.Color
        Get
            Return _daysBackColor_DayOfWeek(DayOfWeek.Friday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysBackColor_DayOfWeek(DayOfWeek.Friday, value)
        End Set
    End Property
    Public Property DaysForeColor_Friday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Friday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Friday, value)
        End Set
    End Property
    Public Property DaysBackColor_Saturday() As System.Drawing.Color
        Get
            Return _daysBackColor_DayOfWeek(DayOfWeek.Saturday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysBackColor_DayOfWeek(DayOfWeek.Saturday, value)
        End Set
    End Property
    Public Property DaysForeColor_Saturday() As System.Drawing.Color
        Get
            Return _daysForeColor_DayOfWeek(DayOfWeek.Saturday)
        End Get
        Set(value As System.Drawing.Color)
            SetDaysForeColor_DayOfWeek(DayOfWeek.Saturday, value)
        End Set
    End Property
    ' 指定した日付(Date)に適用する日付ボタンの背景色
    Public WriteOnly Property DateBackColor() As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color)
        Set(value As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color))
            ' The passed dictionary itself is kept, so later edits by the caller show up at the
            ' next redraw; Nothing becomes an empty dictionary. There is no getter.
            SetDaysBackColor_Date(value)
        End Set
    End Property
    ' 指定した日付(Date)に適用する日付ボタンの文字色
    Public WriteOnly Property DateForeColor() As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color)
        Set(value As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color))
            SetDaysForeColor_Date(value)
        End Set
    End Property
    ' 曜日名ラベルの背景色
    Public Property DayOfWeekBackColor_Sunday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Sunday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Sunday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Sunday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Sunday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Sunday, value)
        End Set
    End Property
    Public Property DayOfWeekBackColor_Monday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Monday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Monday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Monday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Monday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Monday, value)
        End Set
    End Property
    Public Property DayOfWeekBackColor_Tuesday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Tuesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Tuesday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Tuesday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Tuesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Tuesday, value)
        End Set
    End Property
    Public Property DayOfWeekBackColor_Wednesday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Wednesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Wednesday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Wednesday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Wednesday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Wednesday, value)
        End Set
    End Property
    Public Property DayOfWeekBackColor_Thursday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Thursday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Thursday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Thursday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Thursday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Thursday, value)
        End Set
    End Property
    Public Property DayOfWeekBackColor_Friday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Friday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Friday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Friday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Friday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Friday, value)
        End Set
    End Property
    Public Property DayOfWeekBackColor_Saturday() As System.Drawing.Color
        Get
            Return _dayOfWeekBackColor_DayOfWeek(DayOfWeek.Saturday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekBackColor_DayOfWeek(DayOfWeek.Saturday, value)
        End Set
    End Property
    Public Property DayOfWeekForeColor_Saturday() As System.Drawing.Color
        Get
            Return _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Saturday)
        End Get
        Set(value As System.Drawing.Color)
            SetDayOfWeekForeColor_DayOfWeek(DayOfWeek.Saturday, value)
        End Set
    End Property
    Public Property DayOfWeek_Font() As Drawing.Font
        Get
            ' With no font of its own, the labels show the control's Font, so the getter reports
            ' that font instead of Nothing.
            If _dayOfWeekFont Is Nothing Then
                Return Me.Font
            Else
                Return _dayOfWeekFont
            End If
        End Get
        Set(ByVal newFont As Drawing.Font)
            SetDayOfWeekFont(newFont)
        End Set
    End Property
    ' 選択中日付の背景色
    Public Property SelectedDateBackColor() As System.Drawing.Color
        Get
            Return _selectedDateBackColor
        End Get
        Set(value As System.Drawing.Color)
            SetSelectedDateBackColor(value)
        End Set
    End Property
    ' 選択中日付の文字色
    Public Property SelectedDateForeColor() As System.Drawing.Color
        Get
            Return _selectedDateForeColor
        End Get
        Set(value As System.Drawing.Color)
            SetSelectedDateForeColor(value)
        End Set
    End Property
    ' 「翌月移動ボタン」表示/非表示
    Public Property NextMonthButton_Visible() As Boolean
        Get
            Return btnNextMonth.Visible
        End Get
        Set(ByVal value As Boolean)
            ' Arrow visibility changes the year-month label's width and the position of the next
            ' arrow, so the layout is recomputed at once.
            btnNextMonth.Visible = value
            SetSizeAndLocation()
        End Set
    End Property
    ' 「前月移動ボタン」表示/非表示
    Public Property PrevMonthButton_Visible() As Boolean
        Get
            Return btnPrevMonth.Visible
        End Get
        Set(ByVal value As Boolean)
            btnPrevMonth.Visible = value
            SetSizeAndLocation()
        End Set
    End Property

    ' 年月日ヘッダーのサイズ。デフォルトは幅＝コントロール幅、高さ＝25です。
    Public Property YearMonthHeader_Size() As System.Drawing.Size
        Get
            Return pnlHeader.Size
        End Get
        Set(ByVal newSize As System.Drawing.Size)
            ' The header size decides the arrow size, the label width and where the weekday row
            ' starts, hence the relayout.
            pnlHeader.Size = newSize
            SetSizeAndLocation()
        End Set
    End Property

    ' 年月日ヘッダーの表示/非表示
    Public Property YearMonthHeader_Visible() As Boolean
        Get
            Return pnlHeader.Visible
        End Get
        Set(ByVal value As Boolean)
            ' A hidden header gives its height and the 9-pixel gap back to the grid, since
            ' SetSizeAndLocation then skips the header space.
            pnlHeader.Visible = value
            SetSizeAndLocation()
        End Set
    End Property

    ' 年月日ヘッダー用フォント。
    ' 戻り値don't nullであり、ヘッダー用ボタンズのフォントを採用します
    Public Property YearMonthHeader_Font() As Drawing.Font
        Get
            ' Only the label's font is returned; the arrow buttons carry a larger font derived
            ' from it by SetYearMonthFont.
            Return lblYM.Font
        End Get
        Set(ByVal newFont As Drawing.Font)
            SetYearMonthFont(newFont)
        End Set
    End Property
    ' 年月日ヘッダーの背景色。デフォルトはSystemColors.Control
    Public Property YearMonthHeader_BackColor() As System.Drawing.Color
        Get
            Return pnlHeader.BackColor
        End Get
        Set(ByVal newColor As System.Drawing.Color)
            ' Header colours need no relayout or day redraw, so the panel is set directly.
            pnlHeader.BackColor = newColor
        End Set
    End Property
    ' 年月日ヘッダーの文字色。デフォルトはSystemColors.ControlText
    Public Property YearMonthHeader_ForeColor() As System.Drawing.Color
        Get
            Return pnlHeader.ForeColor
        End Get
        Set(ByVal newColor As System.Drawing.Color)
            pnlHeader.ForeColor = newColor
        End Set
    End Property
#End Region

#Region "パブリックイベント"
    ''' <summary>
    ''' Raised from SetSelectedDate and SetDisplayDate only when the midnight-normalised date really
    ''' changes, whether the change comes from code, a property or a click.
    ''' </summary>
    Public Event SelectedDateChanged As Action(Of Object, EventArgs)
    Public Event DisplayDateChanged As Action(Of Object, EventArgs)
    ''' <summary>
    ''' Exactly one of DayClick or DayDoubleClick fires per day-button Click that gets past the flag
    ''' check, after any SelectedDateChanged caused by that click.
    ''' </summary>
    Public Event DayClick As Action(Of Object, EventArgs)
    Public Event DayDoubleClick As Action(Of Object, EventArgs)

    ''' <summary>
    ''' Raised after the displayed month has already moved and after DisplayDateChanged has fired.
    ''' </summary>
    Public Event NextMonthClick As Action(Of Object, EventArgs)
    Public Event PrevMonthClick As Action(Of Object, EventArgs)
#End Region

#Region "内部イベント"
    Private Sub UcCalendar_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Layout comes first so the cells are placed before they are filled; the font call
            ' gives the arrow buttons their scaled font taken from the label's starting font.
            SetSizeAndLocation()
            SetYearMonthFont(lblYM.Font)
            ' Texts, colours and enabled states of all 42 cells and the weekday colours come from
            ' this first ShowDays call.
            ShowDays()
        Catch ex As Exception
            Throw ex
        Finally
            'コントローラーイベント動作開始
            _eventCancelFlg = False
        End Try
    End Sub
    Private Sub UcCalendar_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Resize events that arrive before Load completes are ignored; Load lays the control out
        ' once at its final size.
        If _eventCancelFlg Then Exit Sub
        Try
            ' Raising the flag also blocks day and arrow clicks, and nested resizes, while the
            ' layout runs.
            _eventCancelFlg = True
            SetSizeAndLocation()
        Catch ex As Exception
            Throw ex
        Finally
            ' Cleared in Finally so an exception does not leave the control ignoring every later
            ' event.
            _eventCancelFlg = False
        End Try
    End Sub
    Private Sub btnPrevMonth_Click(sender As Object, e As EventArgs) Handles btnPrevMonth.Click
        If _eventCancelFlg Then Exit Sub
        Try
            _eventCancelFlg = True
            ' AddMonths keeps the day where it can and clamps it otherwise: a display date of
            ' 2024-03-31 becomes 2024-02-29. The selected date is not changed.
            SetDisplayDate(_displayDate.AddMonths(-1))
            RaiseEvent PrevMonthClick(Me, e)
        Catch ex As Exception
            Throw ex
        Finally
            _eventCancelFlg = False
        End Try
    End Sub
    Private Sub btnNextMonth_Click(sender As Object, e As EventArgs) Handles btnNextMonth.Click
        If _eventCancelFlg Then Exit Sub
        Try
            _eventCancelFlg = True
            ' Same as the previous-month handler, one month forward; NextMonthClick follows the
            ' DisplayDateChanged raised inside SetDisplayDate.
            SetDisplayDate(_displayDate.AddMonths(1))
            RaiseEvent NextMonthClick(Me, e)
        Catch ex As Exception
            Throw ex
        Finally
            _eventCancelFlg = False
        End Try
    End Sub
    Private Sub btnDay_MouseDown(sender As Object, e As MouseEventArgs) Handles btnDay_0_0.MouseDown,
                                                                                btnDay_0_1.MouseDown,
                                                                                btnDay_0_2.MouseDown,
                                                                                btnDay_0_3.MouseDown,
                                                                                btnDay_0_4.MouseDown,
                                                                                btnDay_0_5.MouseDown,
                                                                                btnDay_0_6.MouseDown,
                                                                                btnDay_1_0.MouseDown,
                                                                                btnDay_1_1.MouseDown,
                                                                                btnDay_1_2.MouseDown,
                                                                                btnDay_1_3.MouseDown,
                                                                                btnDay_1_4.MouseDown,
                                                                                btnDay_1_5.MouseDown,
                                                                                btnDay_1_6.MouseDown,
                                                                                btnDay_2_0.MouseDown,
                                                                                btnDay_2_1.MouseDown,
                                                                                btnDay_2_2.MouseDown,
                                                                                btnDay_2_3.MouseDown,
                                                                                btnDay_2_4.MouseDown,
                                                                                btnDay_2_5.MouseDown,
                                                                                btnDay_2_6.MouseDown,
                                                                                btnDay_3_0.MouseDown,
                                                                                btnDay_3_1.MouseDown,
                                                                                btnDay_3_2.MouseDown,
                                                                                btnDay_3_3.MouseDown,
                                                                                btnDay_3_4.MouseDown,
                                                                                btnDay_3_5.MouseDown,
                                                                                btnDay_3_6.MouseDown,
                                                                                btnDay_4_0.MouseDown,
                                                                                btnDay_4_1.MouseDown,
                                                                                btnDay_4_2.MouseDown,
                                                                                btnDay_4_3.MouseDown,
                                                                                btnDay_4_4.MouseDown,
                                                                                btnDay_4_5.MouseDown,
                                                                                btnDay_4_6.MouseDown,
                                                                                btnDay_5_0.MouseDown,
                                                                                btnDay_5_1.MouseDown,
                                                                                btnDay_5_2.MouseDown,
                                                                                btnDay_5_3.MouseDown,
                                                                                btnDay_5_4.MouseDown,
                                                                                btnDay_5_5.MouseDown,
                                                                                btnDay_5_6.MouseDown
        ' MouseDown comes before Click for the same press, so the counter is already current when
        ' btnDay_Click reads it.
        If _eventCancelFlg Then Exit Sub
        Try
            If e.Button = MouseButtons.Left Then
                ' Ticks are 100 ns, so milliseconds times 10,000 gives ticks: with a 500 ms
                ' double-click time the limit is 5,000,000 ticks, and a slower press starts a new
                ' count.
                If Now.Ticks - _clickTicks > SystemInformation.DoubleClickTime * 10000 Then
                    _numClicks = 0
                End If
                ' The time is stored on every left press, so a run of quick presses keeps
                ' counting: three presses each inside the limit give a count of 3.
                _clickTicks = Now.Ticks
                _numClicks += 1

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub btnDay_Click(sender As Object, e As EventArgs) Handles btnDay_0_0.Click,
                                                                            btnDay_0_1.Click,
                                                                            btnDay_0_2.Click,
                                                                            btnDay_0_3.Click,
                                                                            btnDay_0_4.Click,
                                                                            btnDay_0_5.Click,
                                                                            btnDay_0_6.Click,
                                                                            btnDay_1_0.Click,
                                                                            btnDay_1_1.Click,
                                                                            btnDay_1_2.Click,
                                                                            btnDay_1_3.Click,
                                                                            btnDay_1_4.Click,
                                                                            btnDay_1_5.Click,
                                                                            btnDay_1_6.Click,
                                                                            btnDay_2_0.Click,
                                                                            btnDay_2_1.Click,
                                                                            btnDay_2_2.Click,
                                                                            btnDay_2_3.Click,
                                                                            btnDay_2_4.Click,
                                                                            btnDay_2_5.Click,
                                                                            btnDay_2_6.Click,
                                                                            btnDay_3_0.Click,
                                                                            btnDay_3_1.Click,
                                                                            btnDay_3_2.Click,
                                                                            btnDay_3_3.Click,
                                                                            btnDay_3_4.Click,
                                                                            btnDay_3_5.Click,
                                                                            btnDay_3_6.Click,
                                                                            btnDay_4_0.Click,
                                                                            btnDay_4_1.Click,
                                                                            btnDay_4_2.Click,
                                                                            btnDay_4_3.Click,
                                                                            btnDay_4_4.Click,
                                                                            btnDay_4_5.Click,
                                                                            btnDay_4_6.Click,
                                                                            btnDay_5_0.Click,
                                                                            btnDay_5_1.Click,
                                                                            btnDay_5_2.Click,
                                                                            btnDay_5_3.Click,
                                                                            btnDay_5_4.Click,
                                                                            btnDay_5_5.Click,
                                                                            btnDay_5_6.Click
        If _eventCancelFlg Then Exit Sub
        Try
            ' Blocks re-entry while the selection change and its events run, for example if a
            ' handler resizes the control.
            _eventCancelFlg = True

            ' Formの非表示デザイナーからのイベントをまとめてあるため、受け取ったらsenderをキャストして日付を取得できるよう一工夫
            Const yearMonthFormat As String = "yyyy/MM/"
            ' Every day button shares this handler, so the button comes from sender, and its text
            ' (the day number) is joined to the displayed year and month: display 2024-03 and text
            ' 15 give 2024/03/15.
            Dim btn As Button = TryCast(sender, Button)
            Dim isDoubleClick As Boolean = False

            If btn IsNot Nothing Then
                Dim clickedDateText As String = _displayDate.ToString(yearMonthFormat) & btn.Text
                ' IsDate guards the conversion; the "/" in the format is the culture's date
                ' separator, so the text is built in the form the culture parses.
                If IsDate(clickedDateText) Then
                    ' A double click needs at least two quick mouse-downs and a previous click on
                    ' the same day; the counter is then cleared, so a third quick click is a
                    ' single click again.
                    If (_numClicks >= 2 AndAlso _clickDate = clickedDateText) Then
                        _numClicks = 0
                        isDoubleClick = True
                    End If
                    ' The clicked day becomes the selection before either event fires; clicking
                    ' the day already selected raises no SelectedDateChanged.
                    _clickDate = clickedDateText
                    SetSelectedDate(clickedDateText)
                End If
            End If
            ' A sender that is not a button, or text that is not a date, still raises DayClick.
            If isDoubleClick Then
                RaiseEvent DayDoubleClick(Me, e)
            Else
                RaiseEvent DayClick(Me, e)
            End If


        Catch ex As Exception
            Throw ex
        Finally
            _eventCancelFlg = False
        End Try
    End Sub

#End Region


#Region "内部機能"
    '日付を表示
    Private Sub ShowDays()
        Try
            ' Layout is suspended across the 42 cell updates and resumed in Finally even when an
            ' error occurs.
            SuspendLayout()
            Dim celldt As DateTime      ' セルの表示日付

            ' 日付表題 YYYY年 M月
            lblYM.Text = _displayDate.ToString("yyyy年 MM月")
            ' 曜日色をキャッシュより転記
            Dim i As Integer = 0
            ' Label i shows DayOfWeek i (0 = Sunday); only its colours are set here, not its text.
            For i = 0 To _lblWeekDay.Length - 1
                _lblWeekDay(i).BackColor = _dayOfWeekBackColor_DayOfWeek(i)
                _lblWeekDay(i).ForeColor = _dayOfWeekForeColor_DayOfWeek(i)
            Next

            ' 開始日を取得
            celldt = _displayDate
            ' Steps back to the first of the month, then to the Sunday on or before it: 2024-03-01
            ' is a Friday (5), so the grid starts at 2024-02-25.
            celldt = celldt.AddDays((celldt.Day - 1) * -1)      ' 日に"1"をセット
            celldt = celldt.AddDays(celldt.DayOfWeek * -1)      ' 曜日をセット
            '日付を設定
            For Each cell As Button In _btnDay
                ' For Each walks a two-dimensional array row by row, (0,0) to (0,6) then (1,0), so
                ' each row is a week and each column a weekday; six rows cover any month, since
                ' six leading days plus 31 is at most 37 of 42 cells.
                cell.Text = celldt.Day.ToString()
                ' 背景色・文字色をデフォルト色で上書き
                cell.BackColor = _daysBackColor_DayOfWeek(CInt(celldt.DayOfWeek))
                cell.ForeColor = _daysForeColor_DayOfWeek(CInt(celldt.DayOfWeek))
                ' celldt is derived from the midnight _displayDate, so only dictionary keys at
                ' midnight ever match a cell.
                If _daysBackColor_Date.ContainsKey(celldt) Then cell.BackColor = _daysBackColor_Date(celldt)      ' 背景色
                If _daysForeColor_Date.ContainsKey(celldt) Then cell.ForeColor = _daysForeColor_Date(celldt)      ' 文字色

                ' Cells from the neighbouring months keep their numbers and colours but are
                ' disabled, so they raise no Click.
                If _displayDate.Month = celldt.Month Then       ' 年月日ヘッダーの月と同じ月なら
                    cell.Enabled = True
                    ' A selection outside the displayed month is never highlighted, as its cell is
                    ' in the disabled branch or not shown.
                    If _selectedDate = celldt Then  ' 選択された日付と同じ
                        ' Nothing for a Color is Color.Empty, so an empty selected colour leaves
                        ' the weekday or per-date colour showing.
                        If _selectedDateBackColor <> Nothing Then cell.BackColor = _selectedDateBackColor      ' 背景色
                        If _selectedDateForeColor <> Nothing Then cell.ForeColor = _selectedDateForeColor      ' 文字色
                    End If
                Else   ' 月が異なる日
                    cell.Enabled = False
                End If


                celldt = celldt.AddDays(1)                  ' 次の日付
            Next

        Catch ex As Exception
            Throw ex
        Finally
            ResumeLayout(True)
        End Try
    End Sub
    ' 表示中日付を設定・・・年月日ヘッダーと日付表示の更新
    Public Sub SetDisplayDate(ByVal dispdt As DateTime)
        ' Formatting to a date string and converting back drops the time of day, so comparisons
        ' and dictionary lookups work by day; the day is kept and ShowDays uses only its month.
        dispdt = (dispdt.ToString("yyyy/MM/dd") & " 00:00:00")
        ' An equal date returns with no redraw and no event, which also ends loops where a
        ' DisplayDateChanged handler sets the same date again.
        If _displayDate = dispdt Then Exit Sub

        _displayDate = dispdt
        ShowDays()

        ' Raised after the redraw, so handlers see the new month already on screen.
        RaiseEvent DisplayDateChanged(Me, New EventArgs())
    End Sub
    ' 選択中日付を設定・・・日付表示の更新
    Public Sub SetSelectedDate(ByVal seldt As DateTime)
        ' Same midnight truncation as SetDisplayDate, so a selection with a time part equals the
        ' same day.
        seldt = (seldt.ToString("yyyy/MM/dd") & " 00:00:00")
        If _selectedDate = seldt Then Exit Sub      ' 何もしない
        _selectedDate = seldt
        ' The displayed month does not move, so selecting a date in another month changes no
        ' enabled cell.
        ShowDays()
        RaiseEvent SelectedDateChanged(Me, New EventArgs())
    End Sub

    ' 日付ボタンの背景色を設定
    Public Sub SetDateBackColor(ByVal color As System.Drawing.Color)
        ' Only weekday entries still equal to the previous common colour, or not yet set, follow
        ' the new one, so weekdays given their own colour keep it.
        Dim i As System.Int32
        For i = 0 To _daysBackColor_DayOfWeek.Length - 1
            ' Entries start as Color.Empty, and the constructor presets no back colours, so the
            ' first call fills all seven weekdays.
            If _daysBackColor = _daysBackColor_DayOfWeek(i) OrElse _daysBackColor_DayOfWeek(i).IsEmpty Then
                _daysBackColor_DayOfWeek(i) = color
            End If
        Next
        ' The common colour is stored only after the loop, because the loop compares against the
        ' old value.
        _daysBackColor = color

        ShowDays()
    End Sub
    ' 日付ボタンの文字色を設定
    Public Sub SetDateForeColor(ByVal color As System.Drawing.Color)
        Dim i As System.Int32
        For i = 0 To _daysForeColor_DayOfWeek.Length - 1
            ' Same rule as SetDateBackColor: with the common colour Black, Sunday Red and Monday
            ' still empty, SetDateForeColor(Gray) makes Monday Gray and leaves Sunday Red; a later
            ' call with Green moves Monday again, since it now equals Gray.
            If _daysForeColor = _daysForeColor_DayOfWeek(i) OrElse _daysForeColor_DayOfWeek(i).IsEmpty Then
                _daysForeColor_DayOfWeek(i) = color
            End If
        Next
        ' Updated last, after the loop has used the old common colour to pick the followers.
        _daysForeColor = color

        ShowDays()
    End Sub
    ' 曜日名ラベルの背景色を設定
    Public Sub SetDayOfWeekBackColor(ByVal color As System.Drawing.Color)
        Dim i As System.Int32
        For i = 0 To _dayOfWeekBackColor_DayOfWeek.Length - 1
            ' The same follow-the-common-colour rule, here for the weekday name labels'
            ' background.
            If _dayOfWeekBackColor = _dayOfWeekBackColor_DayOfWeek(i) OrElse _dayOfWeekBackColor_DayOfWeek(i).IsEmpty Then
                _dayOfWeekBackColor_DayOfWeek(i) = color
            End If
        Next
        _dayOfWeekBackColor = color

        ShowDays()
    End Sub
    ' 曜日名ラベルの文字色を設定
    Public Sub SetDayOfWeekForeColor(ByVal color As System.Drawing.Color)
        Dim i As System.Int32
        For i = 0 To _dayOfWeekForeColor_DayOfWeek.Length - 1
            ' The same rule for the weekday labels' text colour; Sunday and Saturday start red and
            ' blue, so they keep those.
            If _dayOfWeekForeColor = _dayOfWeekForeColor_DayOfWeek(i) OrElse _dayOfWeekForeColor_DayOfWeek(i).IsEmpty Then
                _dayOfWeekForeColor_DayOfWeek(i) = color
            End If
        Next
        _dayOfWeekForeColor = color

        ShowDays()
    End Sub
    ' 選択中日付の背景色を設定
    Public Sub SetSelectedDateBackColor(ByVal color As System.Drawing.Color)
        ' Unchanged colours skip the redraw. The field starts as White, copied from _daysBackColor
        ' by the field initialisers, which run in declaration order.
        If _selectedDateBackColor = color Then Exit Sub
        _selectedDateBackColor = color
        ShowDays()
    End Sub

    ' 選択中日付の文字色を設定
    Public Sub SetSelectedDateForeColor(ByVal color As System.Drawing.Color)
        ' Likewise skips the redraw when unchanged; it starts as Black, copied from
        ' _daysForeColor.
        If _selectedDateForeColor = color Then Exit Sub
        _selectedDateForeColor = color
        ShowDays()
    End Sub

    ' 曜日(Class:DayOfWeek)ごとの日付ボタンの背景色
    Public Sub SetDaysBackColor_DayOfWeek(ByVal dow As DayOfWeek, ByVal color As System.Drawing.Color)
        ' CInt(dow) indexes 0 to 6; an equal colour exits without redrawing.
        If _daysBackColor_DayOfWeek(CInt(dow)) <> color Then
            _daysBackColor_DayOfWeek(CInt(dow)) = color
        Else
            Exit Sub
        End If
        ShowDays()
    End Sub
    ' 曜日(Class:DayOfWeek)ごとの日付ボタンの文字色
    Public Sub SetDaysForeColor_DayOfWeek(ByVal dow As DayOfWeek, ByVal color As System.Drawing.Color)
        If _daysForeColor_DayOfWeek(CInt(dow)) <> color Then
            _daysForeColor_DayOfWeek(CInt(dow)) = color
        Else
            Exit Sub
        End If

        ShowDays()
    End Sub
    ' 曜日(Class:DayOfWeek)ごとの曜日名ラベルの背景色
    Public Sub SetDayOfWeekBackColor_DayOfWeek(ByVal dow As DayOfWeek, ByVal color As System.Drawing.Color)
        ' Changes only the weekday label cache; ShowDays copies it onto the label on redraw.
        If _dayOfWeekBackColor_DayOfWeek(CInt(dow)) <> color Then
            _dayOfWeekBackColor_DayOfWeek(CInt(dow)) = color
        Else
            Exit Sub
        End If
        ShowDays()
    End Sub
    ' 曜日(Class:DayOfWeek)ごとの曜日名ラベルの文字色
    Public Sub SetDayOfWeekForeColor_DayOfWeek(ByVal dow As DayOfWeek, ByVal color As System.Drawing.Color)
        If _dayOfWeekForeColor_DayOfWeek(CInt(dow)) <> color Then
            _dayOfWeekForeColor_DayOfWeek(CInt(dow)) = color
        Else
            Exit Sub
        End If
        ShowDays()
    End Sub
    ' 指定した日付(Date)に適用する日付ボタンの背景色を設定
    Public Sub SetDaysBackColor_Date(ByVal colors As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color))
        ' Nothing becomes an empty dictionary so ShowDays can always call ContainsKey; any other
        ' dictionary is kept by reference, not copied.
        If colors Is Nothing Then
            colors = New Dictionary(Of DateTime, System.Drawing.Color)
        End If
        _daysBackColor_Date = colors
        ShowDays()
    End Sub
    ' 指定した日付(Date)に適用する日付ボタンの文字色を設定
    Public Sub SetDaysForeColor_Date(ByVal colors As System.Collections.Generic.Dictionary(Of DateTime, System.Drawing.Color))
        ' Same handling for text colours: Nothing means no per-date colours at all.
        If colors Is Nothing Then
            colors = New Dictionary(Of DateTime, System.Drawing.Color)
        End If
        _daysForeColor_Date = colors
        ShowDays()
    End Sub

    ' 指定した日付(Date)に適用する日付ボタンの背景色を設定
    Public Sub SetDaysBackColor_Date(ByVal dt As DateTime, ByVal color As System.Drawing.Color)
        ' Color.Empty (Nothing) means no colour for this day: it removes an existing entry and
        ' adds nothing for a new one. dt is not normalised, so it must be at midnight to affect a
        ' cell.
        If _daysBackColor_Date.ContainsKey(dt) Then     ' Keyがある
            If color <> Nothing Then
                _daysBackColor_Date(dt) = color
            Else
                _daysBackColor_Date.Remove(dt)
            End If

        Else               ' Keyが無い
            If color <> Nothing Then
                _daysBackColor_Date.Add(dt, color)
            Else            ' 未設定扱い
            End If

        End If
        ' Redraws even when nothing changed.
        ShowDays()
    End Sub

    ' 指定した日付(Date)に適用する日付ボタンの文字色を設定
    Public Sub SetDaysForeColor_Date(ByVal dt As DateTime, ByVal color As System.Drawing.Color)
        ' Same add, replace or remove rule as the background version, applied to text colours.
        If _daysForeColor_Date.ContainsKey(dt) Then     ' Keyがある
            If color <> Nothing Then
                _daysForeColor_Date(dt) = color
            Else
                _daysForeColor_Date.Remove(dt)
            End If

        Else               ' Keyが無い
            If color <> Nothing Then
                _daysForeColor_Date.Add(dt, color)
            Else            ' 未設定扱い
            End If

        End If
        ShowDays()

    End Sub

    Private Sub InitControlsArray()
        ' The row index is the week line of the grid and the column the weekday (0 = Sunday),
        ' matching how ShowDays and SetSizeAndLocation walk the array. The constructor calls this
        ' right after InitializeComponent, before anything reads the arrays.
        _btnDay(0, 0) = btnDay_0_0
        _btnDay(0, 1) = btnDay_0_1
        _btnDay(0, 2) = btnDay_0_2
        _btnDay(0, 3) = btnDay_0_3
        _btnDay(0, 4) = btnDay_0_4
        _btnDay(0, 5) = btnDay_0_5
        _btnDay(0, 6) = btnDay_0_6
        _btnDay(1, 0) = btnDay_1_0
        _btnDay(1, 1) = btnDay_1_1
        _btnDay(1, 2) = btnDay_1_2
        _btnDay(1, 3) = btnDay_1_3
        _btnDay(1, 4) = btnDay_1_4
        _btnDay(1, 5) = btnDay_1_5
        _btnDay(1, 6) = btnDay_1_6
        _btnDay(2, 0) = btnDay_2_0
        _btnDay(2, 1) = btnDay_2_1
        _btnDay(2, 2) = btnDay_2_2
        _btnDay(2, 3) = btnDay_2_3
        _btnDay(2, 4) = btnDay_2_4
        _btnDay(2, 5) = btnDay_2_5
        _btnDay(2, 6) = btnDay_2_6
        _btnDay(3, 0) = btnDay_3_0
        _btnDay(3, 1) = btnDay_3_1
        _btnDay(3, 2) = btnDay_3_2
        _btnDay(3, 3) = btnDay_3_3
        _btnDay(3, 4) = btnDay_3_4
        _btnDay(3, 5) = btnDay_3_5
        _btnDay(3, 6) = btnDay_3_6
        _btnDay(4, 0) = btnDay_4_0
        _btnDay(4, 1) = btnDay_4_1
        _btnDay(4, 2) = btnDay_4_2
        _btnDay(4, 3) = btnDay_4_3
        _btnDay(4, 4) = btnDay_4_4
        _btnDay(4, 5) = btnDay_4_5
        _btnDay(4, 6) = btnDay_4_6
        _btnDay(5, 0) = btnDay_5_0
        _btnDay(5, 1) = btnDay_5_1
        _btnDay(5, 2) = btnDay_5_2
        _btnDay(5, 3) = btnDay_5_3
        _btnDay(5, 4) = btnDay_5_4
        _btnDay(5, 5) = btnDay_5_5
        _btnDay(5, 6) = btnDay_5_6

        ' Label index equals the DayOfWeek value whose colours ShowDays copies onto it.
        _lblWeekDay(0) = lblWeekDay_0
        _lblWeekDay(1) = lblWeekDay_1
        _lblWeekDay(2) = lblWeekDay_2
        _lblWeekDay(3) = lblWeekDay_3
        _lblWeekDay(4) = lblWeekDay_4
        _lblWeekDay(5) = lblWeekDay_5
        _lblWeekDay(6) = lblWeekDay_6

    End Sub

    ' サイズと位置の設定
    Private Sub SetSizeAndLocation()
        Try
            SuspendLayout()

            Const gridDivisions As Integer = 7       ' フレームの上下左右の調整空間確保用分割数

            ' Centres the header: a 210-wide control with a 200-wide header leaves 10, so the
            ' header sits at x = 5; Int floors, so a header wider than the control gets a negative
            ' x.
            Dim headerSpare As Integer = Size.Width - pnlHeader.Size.Width
            Dim headerLeft As Integer = Int(headerSpare / 2)

            Dim pnlhdrTop As Integer = 0
            Dim arrowSize As Integer = 0
            Dim arrowTop As Integer = 0
            Dim lblymLeft As Integer = 0
            Dim lblymWidth As Integer = 0
            Dim lblymHeight As Integer = 0
            Dim fifthWidth As Integer = pnlHeader.Size.Width / 5
            Dim headerHeight As Integer = pnlHeader.Size.Height

            Dim spareHeight As Integer = 0

            ' Arrows are squares of side min(header width / 5, header height): a 200×25 header
            ' gives 25 with top 0; a 100×25 header gives 20, with 5 spare pixels and top Int(2.5)
            ' = 2.
            If fifthWidth < headerHeight Then
                arrowSize = fifthWidth
                spareHeight = pnlHeader.Size.Height - arrowSize
                arrowTop = Int(spareHeight / 2)
            Else
                arrowSize = headerHeight
            End If

            lblymWidth = 0
            lblymHeight = pnlHeader.Size.Height
            ' The label starts right after the left arrow's width and, when either arrow shows,
            ' spans the header width less two arrows: with a 200-wide header and 25-pixel arrows
            ' it is 150 wide at x = 25.
            lblymLeft = arrowSize

            ' With both arrows hidden the label takes the whole header width from x = 0.
            If (btnPrevMonth.Visible = False AndAlso btnNextMonth.Visible = False) Then
                lblymWidth = pnlHeader.Size.Width
                lblymLeft = 0
            Else
                If btnPrevMonth.Visible = False Then
                    lblymWidth = pnlHeader.Size.Width - arrowSize * 2
                Else
                    lblymWidth = pnlHeader.Size.Width - arrowSize * 2
                End If
            End If

            ' The grid begins 9 pixels below the header when the header is visible.
            Dim headerSpace As Integer = pnlHeader.Size.Height + 9

            Dim areaWidth As Integer = Size.Width
            Dim areaHeight As Integer = Size.Height
            If pnlHeader.Visible Then
                areaHeight = areaHeight - headerSpace
            End If

            ' The grid uses seven equal rows (weekday labels plus six weeks) and seven columns, so
            ' each size is trimmed to a multiple of 7: width 212 leaves 2, giving gridLeft 1 and
            ' 30-pixel columns; height 250 less 34 of header space is 216, trimmed to 210, giving
            ' 30-pixel rows.
            Dim widthRemainder As Integer = areaWidth Mod gridDivisions
            Dim heightRemainder As Integer = areaHeight Mod gridDivisions
            Dim gridLeft As Integer = Int(widthRemainder / 2)

            Dim gridTop As Integer = 0
            ' Leftover height stays below the grid; only the width remainder is split across both
            ' sides.
            If pnlHeader.Visible Then gridTop = headerSpace

            Dim gridWidth As Integer = areaWidth - widthRemainder
            Dim gridHeight As Integer = areaHeight - heightRemainder
            Dim daywidth As Integer = gridWidth / gridDivisions
            Dim dayheight As Integer = gridHeight / gridDivisions

            pnlHeader.Location = New Drawing.Point(headerLeft, pnlhdrTop)
            pnlWeekDay.Location = New Drawing.Point(gridLeft, gridTop)
            pnlWeekDay.Size = New Drawing.Size(gridWidth, dayheight)
            pnlDays.Location = New Drawing.Point(gridLeft, gridTop + pnlWeekDay.Size.Height)
            ' The days panel holds six of the seven rows, directly below the weekday row.
            pnlDays.Size = New Drawing.Size(gridWidth, dayheight * (gridDivisions - 1))

            btnPrevMonth.Location = New Drawing.Point(0, arrowTop)
            btnPrevMonth.Size = New Drawing.Size(arrowSize, arrowSize)
            lblYM.Location = New Drawing.Point(lblymLeft, 0)
            lblYM.Size = New Drawing.Size(lblymWidth, lblymHeight)
            ' The next arrow sits after the previous arrow's width plus the label's width, so it
            ' follows the label even when the previous arrow is hidden.
            btnNextMonth.Location = New Drawing.Point(btnPrevMonth.Size.Width + lblYM.Size.Width, arrowTop)
            btnNextMonth.Size = New Drawing.Size(arrowSize, arrowSize)


            ' Label and button positions start at 0 on both axes; only the panels carry the
            ' gridLeft and gridTop offsets.
            For week As Integer = 0 To 6
                Dim cellLeft As Integer = daywidth * week
                Dim _weekDay As Label = _lblWeekDay(week)
                _weekDay.Location = New System.Drawing.Point(cellLeft, 0)
                _weekDay.Size = New Drawing.Size(daywidth, dayheight)

                For line As Integer = 0 To 5

                    Dim cellTop As Integer = dayheight * line
                    Dim dayButton As Button = _btnDay(line, week)
                    dayButton.Location = New System.Drawing.Point(cellLeft, cellTop)
                    dayButton.Size = New Drawing.Size(daywidth, dayheight)
                Next
            Next

        Catch ex As Exception
            Throw ex
        Finally
            ResumeLayout(True)
        End Try
    End Sub

    Public Sub SetYearMonthFont(ByVal newFont As Drawing.Font)
        lblYM.Font = newFont
        ' The arrow font is 1.2 times the label's size rounded up, so 9 becomes 11, with the other
        ' font settings copied; newFont must not be Nothing, since its members are read here.
        Dim arrowFont As New Drawing.Font(newFont.FontFamily, Math.Ceiling(newFont.Size * 1.2),
                                     newFont.Style, newFont.Unit,
                                     newFont.GdiCharSet, newFont.GdiVerticalFont)
        ' 以下ボタン用
        btnPrevMonth.Font = arrowFont
        btnNextMonth.Font = arrowFont
    End Sub

    Public Sub SetDayOfWeekFont(ByVal newFont As Drawing.Font)
        _dayOfWeekFont = newFont
        Dim wdFont As Drawing.Font
        ' Nothing falls back to the control's Font, the same rule the DayOfWeek_Font getter
        ' applies.
        If _dayOfWeekFont Is Nothing Then
            wdFont = Me.Font
        Else
            wdFont = _dayOfWeekFont
        End If

        ' The font goes straight onto all seven labels; no ShowDays call is needed.
        For i As Int32 = 0 To 6
            _lblWeekDay(i).Font = wdFont
        Next
    End Sub

#End Region

    ' デフォルトは日曜と土曜を色分け
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        InitControlsArray()
        ' Only the text colours of Sunday (red) and Saturday (blue) are preset, for both day
        ' buttons and weekday labels; every other entry stays Color.Empty until a setter fills it,
        ' which is what lets the common-colour setters adopt those entries.
        _daysForeColor_DayOfWeek(DayOfWeek.Sunday) = Drawing.Color.Red
        _daysForeColor_DayOfWeek(DayOfWeek.Saturday) = Drawing.Color.Blue
        _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Sunday) = Drawing.Color.Red
        _dayOfWeekForeColor_DayOfWeek(DayOfWeek.Saturday) = Drawing.Color.Blue
    End Sub

End Class

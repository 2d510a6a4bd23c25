' Extends the GrapeCity date editor with integer yyyyMM and yyyyMMdd access, optional spin
' suppression and a min/max range check. MinValue and MaxValue take effect only when SetValueRange
' is called after they are set. That call checks their order, raises a value below the minimum to
' the minimum, and registers a range item and a paste action on the validator. The constructor
' turns off the IME.
Imports GrapeCity.Win.Editors

Public Class GcDateEx
    Inherits GrapeCity.Win.Editors.GcDate

    Dim dateValidator As GcDateValidator = New GcDateValidator()
    Public Property MaxValue As Date?
    Public Property MinValue As Date?

    Public ReadOnly Property YM As Integer
        Get
            If Value Is Nothing Then
                Return 0
            Else
                ' Formats the date as digits and parses them back, giving year*100+month; no value
                ' gives 0.
                Return Integer.Parse(Value.Value.ToString("yyyyMM"))
            End If
        End Get
    End Property

    Public Property YMD As Integer
        Get
            If Value Is Nothing Then
                Return 0
            Else
                Return Integer.Parse(Value.Value.ToString("yyyyMMdd"))
            End If
        End Get
        Set(value As Integer)
            Dim dt As Date
            ' The custom numeric format inserts literal slashes between the eight digits, and the
            ' result is parsed with the current culture; 0 becomes 0000/00/00, which fails to
            ' parse and clears the value.
            If Date.TryParse(value.ToString("0000/00/00"), dt) Then
                Me.Value = dt
            Else
                Me.Value = Nothing
            End If
        End Set
    End Property

    Public ReadOnly Property Value2 As Date
        Get
            ' With no value the getter falls through and returns the default Date, not Nothing.
            If Not Me.Value Is Nothing Then
                Return Me.Value
            End If
        End Get
    End Property

    Public Sub MouseWheelSpin()
        AddHandler PreviewKeyDown, AddressOf Ctrl_PreviewKeyDown
        AddHandler MouseWheel, AddressOf Ctrl_MouseWheel
    End Sub
    Private Sub Ctrl_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then
            ' Spinning is switched off on the first arrow key or wheel event, and nothing in this
            ' class turns it back on.
            Me.Spin.AllowSpin = False
        End If
    End Sub
    Private Sub Ctrl_MouseWheel(sender As Object, e As MouseEventArgs)
        Me.Spin.AllowSpin = False
    End Sub

    Public Sub SetValueRange()

        If MaxValue IsNot Nothing AndAlso MinValue IsNot Nothing Then

            If MaxValue < MinValue Then
                Throw New Exception("最小値、最大値の設定が不正です。(最小値>最大値) " & Me.Name & "(GcDateEx)")
            End If

        ElseIf MaxValue Is Nothing AndAlso MinValue Is Nothing Then
            Exit Sub
        End If

        ' Only the minimum is applied to the current value here; a value above MaxValue is not
        ' changed.
        If MinValue IsNot Nothing AndAlso Value IsNot Nothing AndAlso Value < MinValue Then
            Value = MinValue
        End If

        ' バリデータークラス
        Dim invalidDate As GcDateValidator.InvalidRange = New GcDateValidator.InvalidRange()


        If MinValue IsNot Nothing Then
            invalidDate.MinValue = MinValue
        End If
        If MaxValue IsNot Nothing Then
            invalidDate.MaxValue = MaxValue
        End If

        ' バリデータ追加
        dateValidator.GetValidateItems(Me).Add(invalidDate)

        Dim paste As ValueProcess = New ValueProcess()
        paste.ValueProcessOption = ValueProcessOption.Paste
        dateValidator.GetValidateActions(Me).Add(paste)

    End Sub

    'F4のコンボボックスは無効
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.F4 Then
            e.Handled = True
        ElseIf e.KeyData = (Keys.Alt Or Keys.Up) OrElse e.KeyData = (Keys.Alt Or Keys.Down) Then
            e.Handled = True
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub
    Public Sub New(components As System.ComponentModel.IContainer)
        MyBase.New(components)
        Me.ImeMode = ImeMode.Disable
    End Sub

End Class

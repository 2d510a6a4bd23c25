''' <summary>
''' Numeric editor control that keeps IME off, blocks F4, Alt+Backspace and Alt+Delete, gives a
''' zero-for-null read of its value, and range-checks values assigned through its own Value
''' property. MouseWheelSpin and SetValueRange are opt-in, so callers invoke them after
''' construction. SetValueRange copies MaxValue and MinValue at the moment it is called, so it must
''' be called again after either bound changes.
''' </summary>
Public Class GcNumberEx
    Inherits GrapeCity.Win.Editors.GcNumber

    Private numberValidator As New GrapeCity.Win.Editors.GcNumberValidator()

    Public Sub New(ByVal components As System.ComponentModel.IContainer)

        ' この呼び出しは、コンポーネント デザイナで必要です。
        MyBase.New(components)

        ' IME input is turned off for every instance, whatever the designer sets before this
        ' point.
        Me.ImeMode = System.Windows.Forms.ImeMode.Disable
    End Sub

    ' 追加2017/02/07
    ''' <summary>
    ''' Null時は0とする
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Value2() As Decimal
        Get
            ' Value here is the shadowed property below, so a null reads as 0 and callers can do
            ' arithmetic without a null check.
            If Me.Value Is Nothing Then Return 0
            Return Me.Value
        End Get
    End Property

    ''' <summary>
    ''' KeyDownイベントのオーバーライド
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

        ' 追加2017/02/07
        If e.KeyCode = Windows.Forms.Keys.F4 Then
            ' F4 and the two Alt combinations are marked handled and never reach the base
            ' control's key processing.
            e.Handled = True
            Return

        ElseIf e.KeyData = (Keys.Alt Or Keys.Back) OrElse e.KeyData = (Keys.Alt Or Keys.Delete) Then
            e.Handled = True
            Return
        End If
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' マウスホイール、上下スピクリックを無効にする
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MouseWheelSpin()
        ' Each call adds another pair of handlers. Both handlers only clear AllowSpin, so
        ' duplicates have no extra effect, and nothing in this class sets AllowSpin back to True.
        AddHandler Me.PreviewKeyDown, New PreviewKeyDownEventHandler(AddressOf Ctrl_PreviewKeyDown)
        AddHandler Me.MouseWheel, New MouseEventHandler(AddressOf Ctrl_MouseWheel)
    End Sub

    '上下スピンキー離脱後のスピンを無効にする
    ''' <summary>
    ''' 上下スピンキー離脱後のスピンを無効にする
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Ctrl_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Then
            Me.Spin.AllowSpin = False
        End If
    End Sub

    ''' <summary>
    ''' マウスホイールスピンを無効にする
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Ctrl_MouseWheel(sender As Object, e As MouseEventArgs)
        Me.Spin.AllowSpin = False
    End Sub
    ''' <summary>
    ''' プロパティ名を持つ Decimal (Nullable) を宣言します。
    ''' </summary>
    ''' <remarks>
    ''' プロパティを設定時、
    ''' MaxValue、MinValueを超える値をセットした場合はExceptionをスローします。
    ''' </remarks>
    Public Shadows Property Value() As Decimal?
        Get
            Return MyBase.Value
        End Get
        Set(ByVal value As Decimal?)
            ' A null value makes the lifted comparison yield Nothing, which If treats as False, so
            ' null passes both checks and clears the value. Because the property is Shadows, the
            ' check runs only when the control is accessed through a GcNumberEx reference.
            If MaxValue < value Then
                Throw New Exception("値が最大値を超えています。",
                                                     New ArgumentOutOfRangeException)
            ElseIf MinValue > value Then
                ' For example, with MinValue 0, assigning -1 throws here and the stored value is
                ' left unchanged.
                Throw New Exception("値が最小値を未満です。",
                                                     New ArgumentOutOfRangeException)
            End If
            MyBase.Value = value
        End Set
    End Property

    ''' <summary>
    ''' 表示値の範囲チェックを行う
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetValueRange()

        'チェック時処理指定
        Dim rangeVal As New GrapeCity.Win.Editors.GcNumberValidator.InvalidRange

        '最大値指定
        rangeVal.MaxValue = Me.MaxValue

        '最小値指定
        rangeVal.MinValue = Me.MinValue

        'チェック対象に指定
        numberValidator.GetValidateItems(Me).Clear()

        ' Clearing first means repeated calls replace the range rule instead of stacking one rule
        ' per call. The action list below is cleared and refilled the same way.
        numberValidator.GetValidateItems(Me).Add(rangeVal)

        '表示値で表示値のエラーチェックを行う
        Dim numberValProc As New GrapeCity.Win.Editors.ValueProcess()

        numberValProc.ValueProcessOption = GrapeCity.Win.Editors.ValueProcessOption.[Public]

        numberValidator.GetValidateActions(Me).Clear()

        numberValidator.GetValidateActions(Me).Add(numberValProc)

    End Sub

End Class

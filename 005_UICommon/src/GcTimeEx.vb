' Time editor control that exposes its TimeSpan value as packed integers (hhmmss or hhmm) and as
' zero-padded strings, and the string setters go through the integer setters. A null value reads
' as 0, and input that cannot be parsed is stored as null. Key blocking and the opt-in spin
' suppression work as in the numeric editor.
Imports System.ComponentModel
Public Class GcTimeEx
    Inherits GrapeCity.Win.Editors.GcTime

    Public Property Hms() As Integer
        Get
            If (Me.Value Is Nothing) Then
                Return 0
            Else
                ' The custom TimeSpan format keeps only hours, minutes and seconds, so any day
                ' part is dropped; 9:05:30 gives "090530", which parses to 90530.
                Return Integer.Parse(Me.Value.Value.ToString("hhmmss"))
            End If
        End Get
        Set(value As Integer)
            Dim hmsdate As TimeSpan
            Try
                ' A numeric format with literal colons splits the integer, so 90530 becomes
                ' "09:05:30". Text that does not parse leaves the value null.
                If TimeSpan.TryParse(value.ToString("00:00:00"), hmsdate) Then
                    Me.Value = hmsdate
                Else
                    Me.Value = Nothing
                End If
            Catch ex As Exception
                Me.Value = Nothing
            End Try

        End Set
    End Property

    Public Property Hm() As Integer
        Get
            If (Me.Value Is Nothing) Then
                Return 0
            Else
                Return Integer.Parse(Me.Value.Value.ToString("hhmm"))
            End If
        End Get
        Set(value As Integer)
            Dim hmsdate As TimeSpan
            Try
                ' For example, 930 formats as "09:30" and then gets ":00" appended, so the seconds
                ' are always zero.
                If TimeSpan.TryParse(value.ToString("00:00") & ":00", hmsdate) Then
                    Me.Value = hmsdate
                Else
                    Me.Value = Nothing
                End If
            Catch ex As Exception
                Me.Value = Nothing
            End Try
        End Set
    End Property

    Public Property Hm_S() As String
        Get
            ' Pads to four digits, so 9:30 reads as "0930" and null reads as "0000".
            Return Hm.ToString("0000")
        End Get
        Set(value As String)
            Dim hhmm As Integer
            ' Val returns 0 for empty or non-numeric text, so such input sets midnight rather than
            ' null. The Double is narrowed to Integer outside any Try, so an overflow reaches the
            ' caller.
            hhmm = Val(value)
            Hm = hhmm

        End Set
    End Property

    Public Property Hms_S() As String
        Get
            Return Hms.ToString("000000")
        End Get
        Set(value As String)
            Dim hhmmss As Integer
            Try
                ' Here a failed narrowing of Val's result is caught and clears the value. Text
                ' without digits still becomes 0, which is midnight.
                hhmmss = Val(value)
                Hms = hhmmss
            Catch ex As Exception
                Me.Value = Nothing
            End Try

        End Set
    End Property


    ''' <summary>
    ''' マウスホイール、上下スピクリックを無効にする
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MouseWheelSpin()
        ' Handlers accumulate with each call and only clear Spin.AllowSpin, which nothing here
        ' restores.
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
    ''' キー入力時処理
    ''' </summary>
    ''' <param name="e">発生したイベント</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

        ' 追加2017/02/07
        If e.KeyCode = Windows.Forms.Keys.F4 Then
            ' F4, Alt+Backspace and Alt+Delete are swallowed before the base handling runs.
            e.Handled = True
            Return

        ElseIf e.KeyData = (Keys.Alt Or Keys.Back) OrElse e.KeyData = (Keys.Alt Or Keys.Delete) Then
            e.Handled = True
            Return
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Public Sub New(components As System.ComponentModel.IContainer)
        ' この呼び出しは、コンポーネント デザイナで必要です。
        MyBase.New(components)
    End Sub
End Class

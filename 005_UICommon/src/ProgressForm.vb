Imports System.Windows.Forms
Public Partial Class ProgressForm

    ''' <summary>
    ''' メッセージ処理を行うメソッドをオーバーライド
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' 0x00A3 = WM_NCLBUTTONDBLCLK      'タイトルバーのダブルクリックを無効
        If m.Msg = &HA3 Then Return

        ' Any exception from default message handling is passed on to the caller.
        Try

            MyBase.WndProc(m)

        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class

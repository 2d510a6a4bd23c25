Imports System.Windows.Forms

''' <summary>
''' メッセージボックスの表示を行います。
''' </summary>
Public Class MsgUtility

    ''' <summary>
    ''' エラーメッセージを表示します。
    ''' </summary>
    ''' <param name="owner">親画面</param>
    ''' <param name="message">メッセージ</param>
    ''' <param name="caption">タイトル</param>
    Public Shared Sub ShowErrMessage(ByVal owner As IWin32Window, ByVal message As String, ByVal caption As String)
        MessageBox.Show(owner, message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' 情報メッセージを表示します。
    ''' </summary>
    ''' <param name="owner">親画面</param>
    ''' <param name="message">メッセージ</param>
    ''' <param name="caption">タイトル</param>
    Public Shared Sub ShowInfoMessage(ByVal owner As IWin32Window, ByVal message As String, ByVal caption As String)
        MessageBox.Show(owner, message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class

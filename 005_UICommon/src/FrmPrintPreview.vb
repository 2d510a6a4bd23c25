' Shows a report document in a preview form, or prints or saves it without showing the form. The
' caller passes the document to the constructor and sets ReportTitle, SaveFileNm and ShowSaveBtn
' before the form loads; the Load handler copies these to the viewer. RepPrintOut,
' RepPrintOutForPrinterSelect and SaveExcel each reattach the document, run one action and dispose
' the form. Their errors are rethrown to the caller, while Load errors only show a message box.
Imports JalvoRia.VBReport8
Public Class FrmPrintPreview

    Private _reportTitle As String = String.Empty
    Private _errMsg As String = String.Empty
    Private _doc As New Document

    Private _showSaveBtn As Boolean = True
    Private _saveFileNm As String = String.Empty
    Public Sub New(doc As Document)

        '本呼び出しは、デザイナーで必要です。
        InitializeComponent()

        '初期化を InitializeComponent() 呼び出しの後で追加します。
        _doc = doc

    End Sub

    Private Sub FrmPrintPreview_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try


            ' SaveFileNm takes priority over ReportTitle, and this runs before the default title
            ' below, so with neither set the save name stays blank while the caption shows the
            ' default.
            If _saveFileNm <> String.Empty Then
                ViewerControl1.SaveFileName = _saveFileNm
            Else
                ViewerControl1.SaveFileName = _reportTitle
            End If

            If _reportTitle = "" Then
                _reportTitle = "印刷プレビュー"
            End If

            Me.Text = _reportTitle

            'ビューアーコントロールに印刷設定する資料をセット
            ViewerControl1.Clear()
            ViewerControl1.Document = _doc
            ViewerControl1.ShowSaveButton = _showSaveBtn
        Catch ex As Exception
            Dim answer = MessageBox.Show("エラー" & ex.Message)
            Me.Dispose()
        End Try
    End Sub

    Private Sub FrmPrintPreview_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        If _errMsg.Length > 0 Then
        End If

    End Sub


    Public WriteOnly Property ReportTitle As String
        Set(value As String)
            ' Appending an empty string turns Nothing into String.Empty, so the later comparisons
            ' and Length checks get a string.
            _reportTitle = value & ""
        End Set
    End Property

    Public WriteOnly Property ErrMsg As String
        Set(value As String)
            _errMsg = value & ""
        End Set
    End Property

    Public WriteOnly Property ShowSaveBtn As Boolean
        Set(value As Boolean)
            _showSaveBtn = value
        End Set
    End Property

    Public Sub docClear()
        ViewerControl1.Clear()
    End Sub

    Public WriteOnly Property SaveFileNm As String
        Set(value As String)
            _saveFileNm = value & ""
        End Set
    End Property
    Public Function RepPrintOut() As Boolean
        Try
            'ビューアーコントロールに印刷設定する資料をセット
            ViewerControl1.Clear()
            ViewerControl1.Document = _doc
            ViewerControl1.PrintOut()
            ViewerControl1.Clear()
            If _errMsg.Length > 0 Then
            End If
            ' The form is disposed after one print, so the instance can't be reused; on failure
            ' the viewer is only cleared and the exception goes to the caller.
            Me.Dispose()
            Return True
        Catch ex As Exception
            ViewerControl1.Clear()
            Throw
        End Try
    End Function
    Public Function RepPrintOutForPrinterSelect(ByVal printerName As String) As Boolean
        Try
            'ビューアーコントロールに印刷設定する資料をセット
            ViewerControl1.Clear()
            ' The printer is picked by name before the document is attached; the other steps are
            ' the same as in RepPrintOut.
            ViewerControl1.SetPrinter(False, printerName)
            ViewerControl1.Document = _doc
            ViewerControl1.PrintOut()
            ViewerControl1.Clear()
            If _errMsg.Length > 0 Then
            End If
            Me.Dispose()
            Return True
        Catch ex As Exception
            ViewerControl1.Clear()
            Throw
        End Try
    End Function
    Public Function SaveExcel(ByVal fileNm As String) As Boolean
        Try
            'ビューアーコントロールに印刷設定する資料をセット
            ViewerControl1.Clear()
            ViewerControl1.Document = _doc
            ViewerControl1.ShowProgressDialog = False
            ViewerControl1.SaveAs(fileNm, ExcelVersion.Excel2003)
            ' SaveAs reports failure through ErrorNo, so this turns it into an exception;
            ' SaveAbort gets a message asking the user to check whether the file is open.
            If ViewerControl1.ErrorNo <> JalvoRia.VBReport8.ExceptionErrorCode.Success Then
                If ViewerControl1.ErrorNo = JalvoRia.VBReport8.ExceptionErrorCode.SaveAbort Then
                    Throw New Exception("書き込みできません。" & vbCrLf & "ファイルが開かれていないかを確認してください [SaveAbort]")
                Else
                    Throw New Exception(ViewerControl1.ErrorMessage)
                End If
            End If
            ViewerControl1.Clear()
            Me.Dispose()
            Return True
        Catch ex As Exception
            ViewerControl1.Clear()
            ' Unlike the print methods, saving disposes the form on failure as well as on success.
            Me.Dispose()
            Throw
        End Try
    End Function
End Class

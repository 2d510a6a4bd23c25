' Saves a report document to an Excel file as soon as the form appears, then disposes the form, so
' each instance does one export. The constructor takes the document and the target file name. The
' Shown handler gives both to the viewer control, starts the save and waits for the viewer to
' finish. Any error code or exception is shown in a message box and is not passed back to the
' caller.
Imports JalvoRia.VBReport8
Public Class FrmPrintExcel
    Private _errMsg As String = String.Empty
    Private _doc As New Document

    Private _showSaveBtn As Boolean = True
    Private _filenm As String = String.Empty
    Public Sub New(doc As Document, fileNm As String)


        '本呼び出しは、デザイナーで必要です。
        InitializeComponent()

        '初期化を InitializeComponent() 呼び出しの後で追加します。
        _doc = doc
        _filenm = fileNm
    End Sub

    ''' <summary>
    ''' Runs on Shown, not Load, despite its name, so the save starts only after the form is on
    ''' screen.
    ''' </summary>
    Private Sub FrmPrintPreview_Load(sender As Object, e As EventArgs) Handles Me.Shown
        Try

            Dim isSavedWhileWaiting As Boolean = False
            'ビューアーコントロールに印刷設定する資料をセット
            ViewerControl1.Clear()
            ViewerControl1.Document = _doc

            ViewerControl1.SaveAs(_filenm, ExcelVersion.Excel2000)
            ' isSavedWhileWaiting never changes, so this spins until IsSaved becomes True.
            While isSavedWhileWaiting = ViewerControl1.IsSaved

            End While
            ' SaveAs reports failure through ErrorNo, not an exception.
            If ViewerControl1.ErrorNo <> ExceptionErrorCode.Success Then
                MessageBox.Show("エラー" & ViewerControl1.ErrorMessage)
            End If
            'Me.Hide()を連続rで行うと白画面が残ることがある。
            'UpdateとRefreshは、白画面前に表示しているFORMにてpagGd_GotFocusにて実行しているが、UpdateとRefreshを入れても白画面は消えない。
            'スレッドを追加しても無理だった。Me.Shown（FORM表示後に実行）にてMe.Hideから Me.Disposeに変更して解消した。
            Me.Dispose()
        Catch ex As Exception
            Dim answer = MessageBox.Show("エラー" & ex.Message)
            Me.Dispose()
        End Try
    End Sub
    Public WriteOnly Property ErrMsg As String
        Set(value As String)
            ' Appending an empty string turns Nothing into String.Empty.
            _errMsg = value & ""
        End Set
    End Property

    Public WriteOnly Property ShowSaveBtn As Boolean
        Set(value As Boolean)
            _showSaveBtn = value
        End Set
    End Property
    Public Sub DocClear()
        ViewerControl1.Clear()
    End Sub
End Class

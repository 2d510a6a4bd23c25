' Drives a CellReport in order: ReportStart binds the template file and opens the document,
' PageStart or PageNext opens each sheet page, and ReportEnd closes the page and the document.
Imports JalvoRia.VBReport8

Public Module VBRepUtility
    Public Sub ReportStart(rep As CellReport, fileNm As String, docNm As String)
        rep.FileName = fileNm
        rep.Report.Start(docNm)

        'File処理
        rep.Report.File()
    End Sub

    Public Sub PageStart(rep As CellReport, sheetNm As String, pageInfo As String, pageNm As String)
        'ページ開始
        rep.Page.Start(sheetNm, pageInfo)
        ' Error number 205 after starting a page becomes an exception that names the missing
        ' sheet.
        If rep.ErrorNo = 205 Then
            Throw New Exception("指定したシートが帳票雛形ファイルに存在しません。 [" & sheetNm & "]")
        End If

        'ページタイトルの設定
        rep.Page.Name = pageNm
    End Sub

    Public Sub PageNext(rep As CellReport, sheetNm As String, pageInfo As String, pageNm As String)
        'ページ終了
        rep.Page.End()

        rep.Page.Next(True)

        'ページ開始
        Call PageStart(rep, sheetNm, pageInfo, pageNm)
    End Sub

    Public Sub ReportEnd(rep As CellReport)
        Try
            rep.Page.End()
            rep.Report.End()
        Catch ex As Exception
            ' On failure, each End call is retried on its own and its errors are ignored, so the
            ' first exception is the one rethrown.
            Try
                rep.Page.End()
            Catch ex2 As Exception
            End Try
            Try
                rep.Report.End()
            Catch ex3 As Exception
            End Try

            Throw ex
        End Try
    End Sub
End Module

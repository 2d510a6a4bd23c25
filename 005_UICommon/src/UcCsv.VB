Imports System.Windows.Forms
Imports System.IO
Imports FarPoint.Win.Spread
Imports GrapeCity.Win.Spread.InputMan.CellType
Imports FarPoint.Excel
Imports FarPoint.Win.Spread.CellType
Imports FarPoint.Win.Spread.Model
Imports System.ComponentModel
Imports Common

''' <summary>
''' CSV出力 用ユーザーコントロール
''' </summary>
''' <remarks></remarks>
<DefaultEvent("Click")>
Public Class UcCsv
    Inherits UserControl

    Private _iniKey As String = String.Empty ' INIファイルのキー文字

    Public Property HiddenExport As Boolean = True '非表示項目を保存時に反映する場合Trueを設定する。


    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me.InitializeComponent()

        Me.svDialogInit()
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal key As String)
        Me.New()

        Me._iniKey = key
    End Sub


    ''' <summary>
    ''' 保存-クリックイベント
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCsv_Click(sender As Object, e As EventArgs) Handles btnCsv.Click
        RaiseEvent Click(sender, e)
    End Sub

    Public Event Click(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' CSV出力
    ''' </summary>
    ''' <param name="frm">各画面のForm(thisをセットする)</param>
    ''' <param name="sheet">一覧のシート</param>
    ''' <param name="protect">True.変更不可の状態でも保存 False(既定値).変更可の状態を維持</param>
    ''' <remarks></remarks>
    Public Function SaveListToCsv(ByVal frm As Form, ByVal sheet As SheetView, Optional ByVal protect As Boolean = False) As Boolean

        Dim ret As Boolean
        Dim fileNm As String

        ' ファイル名選択
        fileNm = Me.selectSaveDir(frm)
        If fileNm.Length = 0 Then
            Return False
        End If

        ' ファイル保存
        ret = Me.saveCsv(frm, sheet, fileNm, protect)

        Return ret

    End Function


    ''' <summary>
    ''' ファイル保存選択ダイアログ
    ''' </summary>
    ''' <param name="frm">各画面のForm(thisをセットする)</param>
    ''' <returns>保存するファイルパス</returns>
    ''' <remarks></remarks>
    Private Function selectSaveDir(ByVal frm As Form) As String

        Dim iniFileNm As String
        Dim dirNm As String
        Dim ret As DialogResult
        Dim savePath As String
        Dim sectionNm As String = String.Empty
        Dim keyNm As String
        Dim searchIndex As Integer

        ' 初期値設定
        iniFileNm = Utilitys.GetIniFilePath()
        dirNm = String.Empty
        keyNm = "SaveCsvDefaultPath"
        If Me._iniKey.Length > 0 Then
            ' キー名が設定されていればそのキー
            sectionNm = Me._iniKey
        Else
            ' INIファイルの[]に使用する名称の設定
            Try
                If Me.FindForm().Name IsNot Nothing Then
                    ' 未設定の場合、画面名称を使用する
                    sectionNm = Me.FindForm.Name
                End If
            Catch ex As Exception
                ' 処理なし
            End Try
        End If

        Try
            ' 前回保存時のパスを取得
            If sectionNm.Length > 0 Then
                dirNm = ConfigOperation.IniFileRead(keyNm, sectionNm, iniFileNm) & ""
            End If
            If dirNm.Length = 0 Then
                ' 指定がなければマイドキュメント
                dirNm = Utilitys.GetMyDocumenttFolderPath()
            ElseIf InStrRev(dirNm, Path.DirectorySeparatorChar) <= 0 Then
                ' ディレクトリが保存されていない場合
                dirNm = Utilitys.GetMyDocumenttFolderPath() & "\" & dirNm
            Else
                If Directory.Exists(Path.GetDirectoryName(dirNm)) Then
                    ' 何もしない
                Else
                    ' 初回保存時の場合、対象ディレクトリが存在しない為、マイドキュメントへ初期化
                    dirNm = Utilitys.GetMyDocumenttFolderPath()
                End If
            End If
        Catch ex As Exception
            dirNm = Utilitys.GetMyDocumenttFolderPath()
        End Try

        savePath = String.Empty
        searchIndex = InStrRev(dirNm, Path.DirectorySeparatorChar)
        svDialog.InitialDirectory = dirNm.Substring(0, searchIndex)
        svDialog.FileName = dirNm.Substring(searchIndex)
        If svDialog.FileName.Length = 0 Then
            ' ファイル名が未設定の場合、画面のタイトルをファイル名に設定
            Try
                svDialog.FileName = frm.Text
            Catch ex As Exception
                ' 処理なし
            End Try
        End If

        ret = svDialog.ShowDialog()
        svDialog.InitialDirectory = ""
        If ret = DialogResult.OK Then
            savePath = svDialog.FileName
            ' CSV出力ファイルの拡張子部を確認し、指定がない場合
            If (savePath.Substring(InStrRev(savePath, ".")) & "").ToUpper <> "CSV" Then
                savePath = savePath & ".csv"
                ' 既に存在する場合、上書きを許可しない
                If File.Exists(savePath) Then
                    MsgUtility.ShowErrMessage(frm, savePath & "がすでに存在しているため、ファイルを保存できません。", "CSVファイル出力エラー")
                    Return String.Empty
                End If
            Else
                ' 処理なし
            End If

            ' 保存先ディレクトリを登録
            Try
                ConfigOperation.IniFileWrite(keyNm, sectionNm, savePath, iniFileNm)
            Catch ex As Exception
                ' 処理なし
            End Try
        End If

        Return savePath

    End Function

    ''' <summary>
    ''' CSV出力実行
    ''' </summary>
    ''' <param name="frm"></param>
    ''' <param name="sheet"></param>
    ''' <param name="fileNm">保存先ファイル</param>
    ''' <param name="protect">シート保護をする(true)、解除する(false)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function saveCsv(ByVal frm As Form, ByVal sheet As SheetView, ByVal fileNm As String, ByVal protect As Boolean) As Boolean

        Try
            Dim ret As Boolean
            Dim oldProtect As Boolean = sheet.Protect

            ' シート保護設定
            sheet.Protect = protect

            ' ファイル生成用データシート作成
            Using sheetTmp As SheetView = sheet.Clone()

                If Me.HiddenExport = True Then
                    ' 非表示項目を表示し、保存してよい場合
                    ' 非表示列を削除
                    For i As Integer = sheetTmp.ColumnCount - 1 To 0 Step -1
                        sheetTmp.Columns(i).Visible = True
                        If sheetTmp.Columns(i).Width <= 0 Then
                            sheetTmp.RemoveColumns(i, 1)
                        End If
                    Next
                    ' 非表示行を削除
                    For i As Integer = sheetTmp.RowCount - 1 To 0 Step -1
                        sheetTmp.Rows(i).Visible = True
                        If sheetTmp.Rows(i).Height <= 0 Then
                            sheetTmp.RemoveRows(i, 1)
                        End If
                    Next
                Else
                    '非表示データを表示しない設定の場合
                    ' 非表示列を削除
                    For i As Integer = sheetTmp.ColumnCount - 1 To 0 Step -1
                        If sheetTmp.Columns(i).Width <= 0 OrElse sheetTmp.Columns(i).Visible = False Then
                            sheetTmp.RemoveColumns(i, 1)
                        End If
                    Next
                    ' 非表示行を削除
                    For i As Integer = sheetTmp.RowCount - 1 To 0 Step -1
                        If sheetTmp.Rows(i).Height <= 0 OrElse sheetTmp.Rows(i).Visible = False Then
                            sheetTmp.RemoveRows(i, 1)
                        End If
                    Next
                End If

                ' セルの中身を書き込む
                For j As Integer = 0 To sheetTmp.RowCount - 1
                    For i As Integer = 0 To sheetTmp.ColumnCount - 1
                        ' 全セルを走査して日付タイプのセルタイプを解除する
                        If TypeOf sheetTmp.GetStyleInfo(j, i).CellType Is GrapeCity.Win.Spread.InputMan.CellType.GcDateTimeCellType Then
                            ' 日付の場合は、保存時にテキストタイプにする必要がある。日付タイプではそのセルの書式に準拠するため、0001なども0000に改変されてしまう
                            Dim gtType As New TextCellType()
                            ' 値が存在する場合、表示されているテキストを取得
                            Dim val As String = Trim(sheetTmp.Cells(j, i).Text & "")
                            ' シートにデータとしてセットすると設定されているセルタイプに応じた値に変換されてしまう為、セット前にセルタイプを変換する
                            sheetTmp.Cells(j, i).CellType = gtType
                            sheetTmp.Cells(j, i).Value = val

                        End If
                    Next
                Next

                sheetTmp.SheetName = Path.GetFileNameWithoutExtension(fileNm)
                Using spread As New FpSpread()
                    spread.Sheets.Add(sheetTmp)
                    ' シートのデータをCSVファイルに書き出す
                    ret = sheetTmp.SaveTextFile(fileNm, TextFileFlags.None, IncludeHeaders.ColumnHeadersCustomOnly, vbCrLf, ",", Chr(34))
                End Using
            End Using


            '処理終了後、シート保護を復元する
            sheet.Protect = oldProtect

            Return ret

        Catch ex As Exception
            MsgUtility.ShowErrMessage(frm, "ファイルの保存に失敗しました。" & vbCrLf & vbCrLf & "ファイルが開かれていないかを確認してください" & vbCrLf & vbCrLf & "また、Windows7からCドライブの直下やProgram Filesへの" & vbCrLf & "アクセス権限がないため、保存ができない場合があります。", "CSVファイル出力エラー")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' ファイル選択ダイアログ初期化
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub svDialogInit()

        With svDialog
            .DefaultExt = "csv"
            .ShowHelp = False
            .Title = "CSV出力先を指定してください。"
            .Filter = "CSVファイル (*.csv)|*.csv|すべてのファイル (*.*)|*.*"
            .InitialDirectory = Utilitys.GetAppPath()
            .OverwritePrompt = True
            .CheckPathExists = True
            .AddExtension = True
            .SupportMultiDottedExtensions = True
        End With
    End Sub

End Class

' Exports a Spread sheet to an .xlsx file through a button-bearing user control whose inner button
' click is re-raised as the control's own Click event. SaveListToExcel rejects an empty sheet,
' then selectSaveDir asks for a path, and saveExcel writes the file. The dialog starts from the
' last saved path, which is kept in the INI file under a section named by the constructor key or
' else by the parent form's name. saveExcel works on a clone of the sheet: it drops hidden rows
' and columns as HiddenExport dictates, turns date cells into plain text, and saves through a
' temporary FpSpread.
Imports System.Windows.Forms
Imports System.IO
Imports FarPoint.Win.Spread
Imports GrapeCity.Win.Spread.InputMan.CellType
Imports FarPoint.Excel
Imports FarPoint.Win.Spread.CellType
Imports System.ComponentModel
Imports Common

''' <summary>
''' Excel保存用ユーザーコントロール
''' </summary>
''' <remarks></remarks>
<DefaultEvent("Click")>
Public Class UcExcel
    Inherits UserControl

    ''' <summary>
    ''' Used as the INI section name; it is set only by the keyed constructor, and when empty the
    ''' parent form's Name is used instead.
    ''' </summary>
    Private _iniKey As String = String.Empty ' INIファイルのキー文字

    ''' <summary>
    ''' When True, rows and columns hidden only by Visible=False are made visible and exported, and
    ''' only zero-size ones are dropped; when False, both kinds are dropped.
    ''' </summary>
    Public Property HiddenExport As Boolean = True '非表示項目を保存時に反映する場合Trueを設定する。

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me.InitializeComponent()

        ' The dialog is configured once here, so each later save only overrides its initial
        ' directory and file name.
        Me.svDialogInit()
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal key As String)
        ' Chains to the parameterless constructor so the dialog setup runs before the key is
        ' stored.
        Me.New()

        Me._iniKey = key
    End Sub


    ''' <summary>
    ''' 保存-クリックイベント
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs) Handles btnExcel.Click
        ' The inner button is passed on as sender, so handlers receive the button rather than this
        ' control.
        RaiseEvent Click(sender, e)
    End Sub

    Public Event Click(ByVal sender As Object, ByVal e As EventArgs)


    ''' <summary>
    ''' Excelへ出力する
    ''' </summary>
    ''' <param name="frm">各画面のForm(thisをセットする)</param>
    ''' <param name="sheet">一覧のシート</param>
    ''' <param name="protect">True.変更不可の状態でも保存 False(既定値).変更可の状態を維持</param>
    ''' <remarks></remarks>
    Public Function SaveListToExcel(ByVal frm As Form, ByVal sheet As SheetView, Optional ByVal protect As Boolean = False) As Boolean

        Dim ret As Boolean
        Dim fileNm As String

        ' An empty list shows a notice and returns False without ever opening the dialog.
        If sheet.RowCount <= 0 Then
            MsgUtility.ShowInfoMessage(frm, "一覧の表示件数が0件です。", "確認")
            Return False
        End If

        ' ファイル名選択
        fileNm = Me.selectSaveDir(frm)
        ' An empty path means the dialog was cancelled or an existing .xlsx was refused, and that
        ' case already showed its own message.
        If fileNm.Length = 0 Then
            Return False
        End If

        ' Excelファイル保存
        ret = Me.saveExcel(frm, sheet, fileNm, protect)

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
        keyNm = "SaveDefaultPath"
        If Me._iniKey.Length > 0 Then
            ' キー名が設定されていればそのキー
            sectionNm = Me._iniKey
        Else
            ' INIファイルの[]に使用する名称の設定
            Try
                ' When the control is not on a form, the failure is swallowed and sectionNm stays
                ' empty, so no previous path is read.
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
                ' Concatenating "" turns a Nothing result into an empty string, so the Length
                ' checks below are safe.
                dirNm = ConfigOperation.IniFileRead(keyNm, sectionNm, iniFileNm) & ""
            End If
            ' The stored value is the full path of the last saved file. An empty value or a
            ' missing folder falls back to My Documents. A value with no separator is treated as a
            ' bare file name placed under My Documents.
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
        ' InStrRev gives the 1-based position of the last separator, so "C:\out\list.xlsx" yields
        ' 7, InitialDirectory "C:\out\" and FileName "list.xlsx".
        searchIndex = InStrRev(dirNm, Path.DirectorySeparatorChar)
        svDialog.InitialDirectory = dirNm.Substring(0, searchIndex)
        svDialog.FileName = dirNm.Substring(searchIndex)
        ' A path ending in a separator leaves no file name, so the form caption is offered
        ' instead.
        If svDialog.FileName.Length = 0 Then
            ' ファイル名が未設定の場合、画面のタイトルをファイル名に設定
            Try
                svDialog.FileName = frm.Text
            Catch ex As Exception
                ' 処理なし
            End Try
        End If

        ret = svDialog.ShowDialog()
        ' Clearing this means the next call always sets the directory afresh from the INI value.
        svDialog.InitialDirectory = ""
        If ret = DialogResult.OK Then
            savePath = svDialog.FileName
            ' Excel出力ファイルの拡張子部を確認し、xlsxの指定がない場合
            If (savePath.Substring(InStrRev(savePath, ".")) & "").ToUpper <> "XLSX" Then
                savePath = savePath & ".xlsx"
                ' 既に存在する場合、上書きを許可しない
                If File.Exists(savePath) Then
                    MsgUtility.ShowErrMessage(frm, savePath & "がすでに存在しているため、ファイルを保存できません。", "Excelファイル出力エラー")
                    Return String.Empty
                End If
            Else
                ' 処理なし
            End If

            ' 保存先ディレクトリを登録
            Try
                ' The full file path is stored, and this is the form the branches above parse on
                ' the next call; a write failure is ignored and the chosen path is still returned.
                ConfigOperation.IniFileWrite(keyNm, sectionNm, savePath, iniFileNm)
            Catch ex As Exception
                ' 処理なし
            End Try
        End If

        Return savePath

    End Function


    ''' <summary>
    ''' シートの情報をExcelに保存する
    ''' </summary>
    ''' <param name="frm">各画面のForm</param>
    ''' <param name="sheet">保存対象データ</param>
    ''' <param name="fileNm">保存先ファイル</param>
    ''' <param name="protect">シート保護をする(true)、解除する(false)</param>
    ''' <returns>正常終了した場合True。中でExceptionもしくはエラーが発生した場合False</returns>
    ''' <remarks></remarks>
    Private Function saveExcel(ByVal frm As Form, ByVal sheet As SheetView, ByVal fileNm As String, ByVal protect As Boolean) As Boolean

        ' The original flag is kept so it can be restored on both the success path and the
        ' exception path.
        Dim oldProtect As Boolean = sheet.Protect
        Try
            Dim ret As Boolean

            ' シート保護設定
            sheet.Protect = protect

            ' ファイル生成用データシート作成
            Using sheetTmp As SheetView = sheet.Clone()

                ' All edits happen on the clone, so the on-screen sheet keeps its rows, columns
                ' and cell types.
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
                            Dim plainTextType As New TextCellType()
                            ' 値が存在する場合、表示されているテキストを取得
                            Dim displayedText As String = Trim(sheetTmp.Cells(j, i).Text & "")
                            ' シートにデータとしてセットすると設定されているセルタイプに応じた値に変換されてしまう為、セット前にセルタイプを変換する
                            sheetTmp.Cells(j, i).CellType = plainTextType
                            ' The cell type is switched before the value is assigned, so the
                            ' displayed text is stored verbatim rather than re-parsed as a date.
                            sheetTmp.Cells(j, i).Value = displayedText

                        End If
                    Next
                Next

                ' The worksheet tab is named after the file, so "C:\out\list.xlsx" gives the tab
                ' name "list".
                sheetTmp.SheetName = Path.GetFileNameWithoutExtension(fileNm)
                Using spread As New FpSpread()
                    ' The clone is the only sheet in this temporary spread, so the workbook
                    ' contains exactly that one sheet.
                    spread.Sheets.Add(sheetTmp)
                    ' 全てのシートからデータを作る
                    ret = spread.SaveExcel(fileNm, ExcelSaveFlags.NoFormulas Or ExcelSaveFlags.SaveAsViewed Or ExcelSaveFlags.UseOOXMLFormat)
                End Using
            End Using


            '処理終了後、シート保護を復元する
            sheet.Protect = oldProtect

            ' A False result from SaveExcel is passed on without any message, unlike an exception.
            Return ret

        Catch ex As Exception
            ' Any exception in the cloning, editing or saving shows this message, restores
            ' protection and returns False.
            MsgUtility.ShowErrMessage(frm, "ファイルの保存に失敗しました。" & vbCrLf & vbCrLf & "ファイルが開かれていないかを確認してください" & vbCrLf & vbCrLf & "また、Windows7からCドライブの直下やProgram Filesへの" & vbCrLf & "アクセス権限がないため、保存ができない場合があります。", "Excelファイル出力エラー")
            sheet.Protect = oldProtect
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ファイル選択ダイアログ初期化
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub svDialogInit()

        With svDialog
            .DefaultExt = "xlsx"
            .ShowHelp = False
            .Title = "Excel出力先を指定してください。"
            .Filter = "Excelファイル (*.xlsx)|*.xlsx|すべてのファイル (*.*)|*.*"
            .InitialDirectory = Utilitys.GetAppPath()
            ' The overwrite prompt and path check apply only to the name picked in the dialog; the
            ' name with an appended extension is checked separately in selectSaveDir.
            .OverwritePrompt = True
            .CheckPathExists = True
            .AddExtension = True
            .SupportMultiDottedExtensions = True
        End With
    End Sub

End Class

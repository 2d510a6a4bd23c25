Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel.Design

Module MsgConsts
    ''' <summary>
    ''' 例外捕捉時です。
    ''' </summary>
    Public Const Common_ExceptionCaption As String = "{0}　{1}"
    ''' <summary>
    ''' 例外捕捉時です。
    ''' </summary>
    Public Const Common_Exception As String = "予期せぬエラーが発生しました" & vbCrLf &
                                                "{0}"

    ''' <summary>
    ''' 印刷処理中にエラーが発生しました。
    ''' </summary>
    Public Const Common_PrintExceptionCaption As String = "{0}　{1}"
    ''' <summary>
    ''' 印刷処理中にエラーが発生しました。
    ''' </summary>
    Public Const Common_PrintException As String = "印刷処理中にエラーが発生しました" & vbCrLf &
                                                    "{0}"

    ''' <summary>
    ''' 終了前確認タイトルです。
    ''' </summary>
    Public Const Common_CloseCheckCaption As String = "キャンセル確認"
    ''' <summary>
    ''' 終了前確認です。
    ''' </summary>
    Public Const Common_CloseCheck As String = "内容が変更されています。" & vbCrLf &
                                                "このまま終了すると変更内容が失われますが" & vbCrLf &
                                                "よろしいですか？"

    ''' <summary>
    ''' 処理中メッセージタイトルです。
    ''' </summary>
    Public Const Common_ProgressCaption As String = ""
    ''' <summary>
    ''' 処理中メッセージです。
    ''' </summary>
    Public Const Common_Progress As String = "処理中です。" & vbCrLf &
                                                "しばらくお待ちください…"
    ''' <summary>
    ''' 処理中止メッセージです。
    ''' </summary>
    Public Const Common_ProgressCancel As String = "キャンセル中です。" & vbCrLf &
                                                    "しばらくお待ちください…"

    ''' <summary>
    ''' DB接続失敗時です。
    ''' </summary>
    Public Const Common_DBConnectionFailureCaption As String = "DB接続エラー"
    ''' <summary>
    ''' DB接続失敗時です。
    ''' </summary>
    Public Const Common_DBConnectionFailure As String = "DBに接続できないため、プログラムを起動できません。" & vbCrLf &
                                                        "システム管理者に連絡してください"

    ''' <summary>
    ''' 起動権限なし時です。
    ''' </summary>
    Public Const Common_ProgramNGCaption As String = "権限がありません"
    ''' <summary>
    ''' 起動権限なし時です。
    ''' </summary>
    Public Const Common_ProgramNG As String = "権限がないため、画面を表示できません。"
    ''' <summary>
    ''' 機能使用権限なし時です。
    ''' </summary>
    Public Const Common_KinouNGCaption As String = "権限がありません"
    ''' <summary>
    ''' 機能使用権限なし時です。
    ''' </summary>
    Public Const Common_KinouNG As String = "権限がないため、{0}は実行できません。"
    ''' <summary>
    ''' 画面が表示されました。
    ''' </summary>
    Public Const Common_FormShownCaption As String = "Shown"
    ''' <summary>
    ''' 画面が表示されました。
    ''' </summary>
    Public Const Common_FormShown As String = "画面が表示されました。 {0}"
    ''' <summary>
    ''' 画面を閉じました。
    ''' </summary>
    Public Const Common_FormClosedCaption As String = "Closed"
    ''' <summary>
    ''' 画面を閉じました。
    ''' </summary>
    Public Const Common_FormClosed As String = "画面を閉じました。 {0}"
    ''' <summary>
    ''' ボタンクリック時です。
    ''' </summary>
    Public Const Common_ButtonClickCaption As String = "{0}"
    ''' <summary>
    ''' ボタンクリック時です。
    ''' </summary>
    Public Const Common_ButtonClick As String = "{0}ボタン押下 {1}"
End Module

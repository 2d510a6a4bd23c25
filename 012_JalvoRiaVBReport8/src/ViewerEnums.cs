namespace JalvoRia.VBReport8 {
  /// <summary>印刷範囲 (PrintSetDialog): 全ページ、表示中のページ、指定ページ</summary>
  public enum PrintType {
    All,
    View,
    Set,
  }

  /// <summary>保存ボタンで保存する形式 (BMP はページごとに 1 ファイル)</summary>
  public enum SaveKind {
    Excel,
    PDF,
    BMP,
  }

  /// <summary>ツールバーのアイコンの大きさ (16, 24, 32 ピクセル)</summary>
  public enum ToolBarIcon {
    Small,
    Medium,
    Large,
  }

  /// <summary>プレビューのページの枠と影 (None と Hide は同じく枠なし)</summary>
  public enum ReportFrame {
    Show,
    None,
    Hide = None,
  }

  /// <summary>
  /// PrintOut() の動き: PrintOut と WhenProgressDialogLoaded は印刷し (進行状況ダイアログは表示されて
  /// から印刷が始まる)、PrinterSetup はプリンタの設定を開くだけで印刷しない。
  /// </summary>
  public enum PrintButtonMode {
    PrintOut,
    PrinterSetup,
    WhenProgressDialogLoaded,
  }

  /// <summary>ViewerControl の処理結果</summary>
  public enum ExceptionErrorCode {
    Success = 0,
    /// <summary>ファイルに書き込めないか、保存が中止された</summary>
    SaveAbort,
    /// <summary>印刷が中止された</summary>
    PrintAbort,
    /// <summary>プリンタが見つからない</summary>
    InvalidPrinter,
  }
}

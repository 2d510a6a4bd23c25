namespace JalvoRia.VBReport8
{
    /// <summary>
    /// OLEServerがWorkbook中のシートを処理しているとき発生するイベント。
    /// </summary>
    /// <param name="sender">イベント発生元のオブジェクトを指定します。</param>
    /// <param name="args">Worksheetの状況を格納したイベント引数を指定します。</param>
    public delegate void AutomationProgressHandler(object sender, AutomationProgressEventArgs args);
}

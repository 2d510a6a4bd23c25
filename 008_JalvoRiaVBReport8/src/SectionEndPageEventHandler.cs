using System;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// SectionEndPage イベントのデータを格納します。
    /// </summary>
    public partial class SectionEndPageEventArgs : System.EventArgs 
    {
    }

    /// <summary>
    /// SectionEndPage イベントを処理するメソッドを表します。
    /// </summary>
    public delegate void SectionEndPageEventHandler(object sender, SectionEndPageEventArgs e);
}

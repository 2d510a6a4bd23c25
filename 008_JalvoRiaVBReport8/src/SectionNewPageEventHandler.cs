using System;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// SectionNewPage イベントのデータを格納します。
    /// </summary>
    public partial class SectionNewPageEventArgs : System.EventArgs 
    {
    }


    /// <summary>
    /// SectionNewPage イベントを処理するメソッドを表します。
    /// </summary>
    public delegate void SectionNewPageEventHandler(object sender, SectionNewPageEventArgs e);
}

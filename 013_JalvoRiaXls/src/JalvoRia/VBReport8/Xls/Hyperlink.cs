/*
 * Pairs a hyperlink string with the cell position it is attached to.
 */
namespace JalvoRia.VBReport8
{
    /// <summary>
    /// ハイパーリンク
    /// </summary>
    public class Hyperlink
    {
        public CellPosition cellPosition;
        public string hyperlink;
    }
}

/*
 * A cell or rectangle given by a start pair (sx, sy) and an end pair (ex, ey), with an optional
 * variable name, plus a plain collection of such positions.
 */
using System.Collections.ObjectModel;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// セル位置 (0 から始まる列・行番号)
    /// </summary>
    public class CellPosition
    {
        public int sx;
        public int sy;
        public int ex;
        public int ey;

        /// <summary>
        /// For a single cell, the end pair is set equal to the start pair.
        /// </summary>
        public CellPosition(int x, int y) : this(x, y, x, y)
        {
        }

        public CellPosition(int sx, int sy, int ex, int ey)
        {
            this.sx = sx;
            this.sy = sy;
            this.ex = ex;
            this.ey = ey;
        }

        /// <summary>変数名</summary>
        public string VarName { get; set; }
    }

    /// <summary>
    /// セル位置のコレクション
    /// </summary>
    public class CellPositionCollection : Collection<CellPosition>
    {
    }
}

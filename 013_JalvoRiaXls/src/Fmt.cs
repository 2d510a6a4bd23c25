/*
 * Pairs a ushort format number with its format string, both given to and stored by the single
 * constructor.
 */
using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// Fmt クラス
    /// </summary>
    internal class Fmt
    {
        internal UInt16 index;
        internal string fmt;
        #region [Constructor/Destructor]
        public Fmt(UInt16 index, string fmt)
        {
            this.index = index;
            this.fmt = fmt;
        }
        #endregion
    }
}

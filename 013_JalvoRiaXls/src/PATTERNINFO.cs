/*
 * Holds two Int16 arrays, txture and pattern, which Init clears back to null. Nothing here
 * allocates or fills them.
 */
using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// PATTERNINFO クラス
    /// </summary>
    internal class PATTERNINFO
    {
        #region [Dim]
        internal Int16[] txture;
        internal Int16[] pattern;
        #endregion

        #region [Public  メソッド]
        internal void Init()
        {
            txture = null;
            pattern = null;
        }
        #endregion
    }
}

/*
 * Carries scratch counters and position values used while reading cells, plus a 256-slot RKREC
 * array. The constructor runs Init, so a new instance starts zeroed with the array allocated, and
 * each later Init replaces that array with a fresh one.
 */
namespace JalvoRia.Xls
{
    internal class CellReadCtrl
    {
        internal int multiRKCount;
        internal int sx;
        internal int sy;
        internal int ex;
        internal int rkCount;

        internal RKREC[] rkRec;

        #region  [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public CellReadCtrl()
        {
            Init();
        }
        #endregion

        #region  [Public  メソッド]
        internal void Init()
        {
            multiRKCount = 0;
            sx = 0;
            sy = 0;
            ex = 0;
            rkCount = 0;
            rkRec = new RKREC[256];
        }
        #endregion
    }
}

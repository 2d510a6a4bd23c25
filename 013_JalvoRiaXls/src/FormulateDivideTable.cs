namespace JalvoRia.Xls
{
    #region [ 行列除算データ設定用クラス ]
    /// <summary>
    /// 行列除算データ設定用クラス
    /// </summary>
    internal class FormulateDivideTable
    {
        /// <summary>
        /// Token
        /// </summary>
        internal byte token;
        /// <summary>
        /// データ長
        /// </summary>
        internal byte addSize;
        /// <summary>
        /// 除算位置
        /// </summary>
        internal byte divide;
        /// <summary>
        /// 文字列
        /// </summary>
        internal string s;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="token">Token</param>
        /// <param name="addSize">データ長</param>
        /// <param name="divide">除算位置</param>
        /// <param name="s">文字列</param>
        public FormulateDivideTable(byte token, byte addSize, MatrixDivide divide, string s)
        {
            this.token = token;
            this.addSize = addSize;
            // The MatrixDivide value is stored as a byte, so its members must fit in 0-255.
            this.divide = (byte)divide;
            this.s = s;
        }
    }
    #endregion
}

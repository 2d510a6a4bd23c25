namespace JalvoRia.Xls
{
    /// <summary>
    /// Excel数式構成RCデータクラス
    /// </summary>
    internal class FormulateRC : XlsBase
    {
        ///<summary> 行 </summary>
        internal ushort y;
        ///<summary> 列 </summary>
        internal ushort x;
        /// <summary>[Y(2),列(2)の4byte</summary>
        internal const byte RECORD_SIZE = 4;
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public FormulateRC()
        { }
    }
}

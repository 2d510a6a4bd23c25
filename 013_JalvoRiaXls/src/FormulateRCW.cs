namespace JalvoRia.Xls
{
    /// <summary>
    /// Excel数式構成RCWデータクラス
    /// </summary>
    internal class FormulateRCW : XlsBase
    {
        ///<summary> 始点の行 </summary>
        internal ushort y1;
        ///<summary> 終点の行 </summary>
        internal ushort y2;
        ///<summary> 始点の列 </summary>
        internal ushort x1;
        ///<summary> 終点の列 </summary>
        internal ushort x2;
        /// <summary>[始点の行(2),終点の行(2),始点の列(2),終点の列(2)]の8byte</summary>
        internal const byte RECORD_SIZE = 8;
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public FormulateRCW()
        { }
    }
}

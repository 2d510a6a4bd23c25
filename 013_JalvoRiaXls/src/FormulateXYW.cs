/*
 * Holds a cell-range reference of a formula as two rows, two one-byte columns and two one-byte
 * absolute-reference values, and converts it to and from an 8-byte record. The byte-array
 * constructors fill the fields through SetBytes and GetBytes writes them in the same order, so
 * both sides share one layout: start row, end row, then column and absolute byte for the start and
 * then for the end.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Text;

    using System.IO;
    /// <summary>
    /// Excel数式構成XYWデータクラス
    /// </summary>
    internal class FormulateXYW :XlsBase
    {
        ///<summary> 始点の行 </summary>
        internal ushort y1;
        ///<summary> 終点の行 </summary>
        internal ushort y2;
        ///<summary> 始点の列 </summary>
        internal byte x1;
        ///<summary> 始点の絶対参照 </summary>
        internal byte abs1;
        ///<summary> 終点の列 </summary>
        internal byte x2;
        ///<summary> 終点の絶対参照 </summary>
        internal byte abs2;
        /// <summary>[開始行(2),終点行(2),始点列(1),始点絶対参照(1),終点列(1),終点絶対参照(1)]の8byte</summary>
        internal const byte RECORD_SIZE = 8;
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public FormulateXYW()
        { }
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">バイナリデータ</param>
        public FormulateXYW(byte[] bytes)
        {
            SetBytes(bytes);
        }
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">バイナリデータ</param>
        /// <param name="index">開始位置</param>
        public FormulateXYW(byte[] bytes, int index)
        {
            // The return value of SetBytes is not kept, so after a short array some fields may be
            // set and others left at zero.
            SetBytes(bytes,index);
        }
        /// <summary>
        ///  VBReport制定フォーマット化
        /// </summary>
        /// <returns>バイナリデータ[開始行(2),終点行(2),始点列(1),始点絶対参照(1),終点列(1),終点絶対参照(1)]</returns>
        internal override byte[] GetBytes()
        {
            using (MemoryStream list = new MemoryStream(RECORD_SIZE))
            {
                try
                {
                    // Rows are written in the platform's byte order at offsets 0 and 2; the four
                    // single bytes follow at offsets 4 to 7 in the order start column, start
                    // absolute byte, end column, end absolute byte.
                    list.Write(BitConverter.GetBytes(y1), 0, 2);
                    list.Write(BitConverter.GetBytes(y2), 0, 2);
                    list.WriteByte(x1);
                    list.WriteByte(abs1);
                    list.WriteByte(x2);
                    list.WriteByte(abs2);
                    return list.ToArray();
                }
                catch
                {
                    return null;
                }
            }
        }
        /// <summary>
        /// データ読込
        /// </summary>
        /// <param name="bytes">byte情報</param>
        /// <returns>成功TRUE</returns>
        internal override bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }
        /// <summary>
        /// データ読込
        /// </summary>
        /// <param name="bytes">byte情報</param>
        /// <param name="index">開始位置</param>
        /// <returns>成功TRUE</returns>
        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            try
            {
                // Offsets relative to index: rows at +0 and +2, start column at +4, start absolute
                // byte at +5, end column at +6, end absolute byte at +7. Reading past the end of
                // the array is caught and reported as false, leaving the fields set so far in
                // place.
                this.y1 = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                this.y2 = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                this.x1 = bytes[index++];
                this.abs1 = bytes[index++];
                this.x2 = bytes[index++];
                this.abs2 = bytes[index];
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}

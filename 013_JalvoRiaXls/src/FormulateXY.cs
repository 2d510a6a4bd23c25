/*
 * Holds one cell reference of a formula as a row, a one-byte column and a one-byte
 * absolute-reference value, and converts it to and from a 4-byte record. The byte-array
 * constructors fill the fields through SetBytes, and GetBytes writes them back in the same order,
 * so a record read at some offset and written again keeps its layout.
 */
namespace JalvoRia.Xls
{
    using System;
    using System.Text;

    using System.IO;
    /// <summary>
    /// Excel数式構成XYデータクラス
    /// </summary>
    internal class FormulateXY :XlsBase
    {
        ///<summary> 行 </summary>
        internal ushort y;
        ///<summary> 列 </summary>
        internal byte x;
        ///<summary> 絶対参照 </summary>
        internal byte abs;
        /// <summary>[Y(2),列(1),絶対参照(1)]の4byte</summary>
        internal const byte RECORD_SIZE = 4;
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public FormulateXY()
        { }
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">バイナリデータ</param>
        public FormulateXY(byte[] bytes)
        {
            // The result of SetBytes is not kept; on a short array the fields read before the
            // failure are set and the rest keep their defaults.
            SetBytes(bytes);
        }
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">バイナリデータ</param>
        /// <param name="index">開始位置</param>
        public FormulateXY(byte[] bytes, int index)
        {
            SetBytes(bytes,index);
        }
        /// <summary>
        ///  VBReport制定フォーマット化
        /// </summary>
        /// <returns>バイナリデータ(Y(2),列(1),絶対参照(1))</returns>
        internal override byte[] GetBytes()
        {
            using (MemoryStream list = new MemoryStream(RECORD_SIZE))
            {
                try
                {
                    // The row takes two bytes in the platform's byte order, followed by the column
                    // byte at offset 2 and the absolute-reference byte at offset 3, giving
                    // RECORD_SIZE bytes in all.
                    list.Write(BitConverter.GetBytes(y), 0, 2);
                    list.WriteByte(x);
                    list.WriteByte(abs);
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
                // Reads the row from index and index+1, the column from index+2 and the
                // absolute-reference byte from index+3; for index 6 that is bytes 6 to 9. An array
                // too short for any of these ends in the catch and returns false, with the earlier
                // fields already assigned.
                this.y = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                this.x = bytes[index++];
                this.abs = bytes[index];
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}

using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BIFF レコードクラスの基底クラス
    /// </summary>
    /// <remarks>
    /// SetBytes keeps the source array and the start position, so that a record's Update can
    /// write its fields back into the bytes it was read from.
    /// </remarks>
    internal class XlsBase
    {
        /// <summary>
        /// レコードデータの開始位置
        /// </summary>
        internal int index;
        /// <summary>
        /// 読み込んだレコードデータ
        /// </summary>
        internal byte[] data;

        internal virtual byte[] GetBytes()
        {
            return data;
        }

        internal virtual bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal virtual bool SetBytes(byte[] bytes, int index)
        {
            this.data = bytes;
            this.index = index;
            return true;
        }

        /// <summary>
        /// 現在の値を読み込み元のデータに書き戻します
        /// </summary>
        protected void WriteBack()
        {
            if (data == null) return;
            byte[] bytes = GetBytes();
            Array.Copy(bytes, 0, data, index, Math.Min(bytes.Length, data.Length - index));
        }
    }
}

/*
 * Holds one record made of a block of rows rwFirst..rwLast and columns colFirst..colLast, a grbit
 * short, a 32-bit chn value and a byte array rgce whose declared length is cce. SetBytes reads
 * these fields in that order from a byte array at a given offset and stores that offset. GetBytes
 * writes them back in the same order into a new array sized to the fixed header plus rgce. Both
 * methods catch their own failures, with SetBytes returning false and GetBytes returning null.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ARRAY クラス (0x0221)
    /// </summary>
    internal class ARRAY : XlsBase
    {
        #region  [Dim]
        internal ushort     rwFirst;
        internal ushort     rwLast;
        internal byte       colFirst;
        internal byte       colLast;
        internal short      grbit;
        internal int        chn;
        internal short      cce;
        internal byte[]     rgce;

        /// <summary>
        /// Fixed part of the record in bytes is two ushorts, two bytes, a short, an int and a
        /// short: 4 + 1 + 1 + 2 + 4 + 2 = 14. rgce follows it.
        /// </summary>
        internal const byte RECORD_SIZE = 2 * 2 + 1 + 1 + 2 + 4 + 2;
        #endregion

        #region  [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public ARRAY() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public ARRAY(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public ARRAY(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region  [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            // The array is sized exactly for the fixed fields plus rgce, so the non-expandable
            // stream below fills it completely. rgce must be set before calling.
            byte[] wData = new byte[ARRAY.RECORD_SIZE + rgce.Length];
            // Passing publiclyVisible as true is what lets GetBuffer hand back wData itself. Any
            // write past the end of the array throws and ends in the null return.
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.rwFirst), 0, BitConverter.GetBytes(this.rwFirst).Length);
                    ms.Write(BitConverter.GetBytes(this.rwLast), 0, BitConverter.GetBytes(this.rwLast).Length);
                    ms.WriteByte(this.colFirst);
                    ms.WriteByte(this.colLast);
                    ms.Write(BitConverter.GetBytes(this.grbit), 0, BitConverter.GetBytes(this.grbit).Length);
                    ms.Write(BitConverter.GetBytes(this.chn), 0, BitConverter.GetBytes(this.chn).Length);
                    ms.Write(BitConverter.GetBytes(this.cce), 0, BitConverter.GetBytes(this.cce).Length);
                    ms.Write(this.rgce, 0, this.rgce.Length);
                    return ms.GetBuffer();
                }
                catch
                {
                    return null;
                }
            }
        }

        internal override bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal override bool SetBytes(byte[] bytes, Int32 index)
        {
            // Records the start offset before the local index is advanced below.
            this.index = index;
            try
            {
                rwFirst = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                rwLast = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                colFirst = bytes[index++];
                colLast = bytes[index++];
                grbit = XlsBitConverter.ToInt16(bytes, index);
                index += 2;
                chn = XlsBitConverter.ToInt32(bytes, index);
                index += 4;
                cce = XlsBitConverter.ToInt16(bytes, index);
                index += 2;
                // Token bytes are clipped to what the buffer holds. With a 20-byte buffer read
                // from 0, the header ends at 14, so cce = 10 gives a 6-byte rgce. A negative cce
                // makes the allocation throw and the method return false, with the earlier fields
                // already overwritten.
                rgce = new byte[Math.Min(cce, bytes.Length - index)];
                Array.Copy(bytes, index, rgce, 0, Math.Min(cce, bytes.Length - index));

                return (true);
            }
            catch
            {
                return false;
            }
        }
        #endregion
    }
}

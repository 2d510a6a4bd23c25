/*
 * Reads and writes a fixed 18-byte record: ushort grbit, short rot, six reserved bytes, shorts
 * cchText and cbRuns, and four more reserved bytes. SetBytes records the start offset and fills
 * the fields in that order, copying into the existing rsv and rsv2 arrays. GetBytes writes the
 * same layout into a new array.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// TXO クラス (0x01B6)
    /// </summary>
    internal class TXO : XlsBase
    {
        #region  [Dim]
        internal ushort grbit;
        internal short  rot;
        internal byte[] rsv = new byte[6];
        internal short  cchText;
        internal short  cbRuns;
        internal byte[] rsv2 = new byte[4];

        /// <summary>
        /// 2 + 2 + 6 + 2 + 2 + 4 = 18.
        /// </summary>
        internal const byte RECORD_SIZE = 18;
        #endregion

        #region  [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public TXO() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public TXO(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public TXO(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region  [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            byte[] wData = new byte[TXO.RECORD_SIZE];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.grbit), 0, BitConverter.GetBytes(this.grbit).Length);
                    ms.Write(BitConverter.GetBytes(this.rot), 0, BitConverter.GetBytes(this.rot).Length);
                    // Each reserved byte is written as the first byte of its short form, which on
                    // little-endian hosts is the byte itself. These six bytes plus the four later
                    // ones bring the total to 18.
                    foreach (byte b in rsv)
                        ms.Write(BitConverter.GetBytes((short)b), 0, 1);
                    ms.Write(BitConverter.GetBytes(this.cchText), 0, BitConverter.GetBytes(this.cchText).Length);
                    ms.Write(BitConverter.GetBytes(this.cbRuns), 0, BitConverter.GetBytes(this.cbRuns).Length);
                    foreach (byte b in rsv2)
                        ms.Write(BitConverter.GetBytes((short)b), 0, 1);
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
            this.index = index;
            try
            {
                grbit = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                rot = XlsBitConverter.ToInt16(bytes, index);
                index += 2;
                // Copies into the existing six-byte array, so rsv keeps its length. A buffer that
                // ends before these bytes makes the copy throw, and the method returns false with
                // grbit and rot already updated.
                Array.Copy(bytes, index, rsv, 0, rsv.Length);
                index += rsv.Length;
                cchText = XlsBitConverter.ToInt16(bytes, index);
                index += 2;
                cbRuns = XlsBitConverter.ToInt16(bytes, index);
                index += 2;
                // The last field ends 18 bytes after the start offset. The input must hold all
                // four of these bytes or the copy throws.
                Array.Copy(bytes, index, rsv2, 0, rsv2.Length);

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

/*
 * Holds a record of a ushort ccv followed by a 256-byte rgch block. SetBytes records the start
 * offset, reads ccv and copies up to 256 following bytes into the existing rgch array. GetBytes
 * writes ccv and all of rgch into a new 258-byte array.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// PALETTE クラス (0x0092)
    /// </summary>
    internal class PALETTE : XlsBase
    {
        #region [Dim]
        internal ushort ccv;  //<=0x38
        /// <summary>
        /// Allocated once here and reused by every SetBytes, so its length stays 256 and GetBytes
        /// always fills the 258-byte array.
        /// </summary>
        internal byte[] rgch = new byte[0x0100];

        internal const short RECORD_SIZE = 2 + 1 * 256;
        #endregion  [Dim]

        #region [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public PALETTE() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public PALETTE(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public PALETTE(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            byte[] wData = new byte[PALETTE.RECORD_SIZE];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.ccv), 0, BitConverter.GetBytes(this.ccv).Length);
                    ms.Write(this.rgch, 0, this.rgch.Length);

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
                ccv = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                // Copies only what the input holds. With 100 bytes after ccv, bytes 100 to 255 of
                // rgch keep their previous contents, which are zero on a new instance.
                Array.Copy(bytes, index, rgch, 0, Math.Min(rgch.Length, bytes.Length - index));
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

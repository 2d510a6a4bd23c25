/*
 * Holds a fixed 8-byte record of four ushorts: dxRowGut, dyColGut, iRowLevelMac and iColLevelMac.
 * SetBytes reads them in that order from a byte array at an offset and records the offset.
 * GetBytes writes them back in the same order, and CopyTo transfers the four values to another
 * instance.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// GUTS クラス (0x0080)
    /// </summary>
    internal class GUTS : XlsBase
    {
        #region [Dim]
        internal ushort dxRowGut;
        internal ushort dyColGut;
        internal ushort iRowLevelMac;
        internal ushort iColLevelMac;
        internal const byte RECORD_SIZE = 2 + 2 + 2 + 2;
        #endregion  [Dim]

        #region [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public GUTS() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public GUTS(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public GUTS(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            // The array is exactly 8 bytes. The stream wraps it, and GetBuffer hands the same
            // array back once the four 2-byte writes have filled it.
            byte[] wData = new byte[GUTS.RECORD_SIZE];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.dxRowGut), 0, BitConverter.GetBytes(this.dxRowGut).Length);
                    ms.Write(BitConverter.GetBytes(this.dyColGut), 0, BitConverter.GetBytes(this.dyColGut).Length);
                    ms.Write(BitConverter.GetBytes(this.iRowLevelMac), 0, BitConverter.GetBytes(this.iRowLevelMac).Length);
                    ms.Write(BitConverter.GetBytes(this.iColLevelMac), 0, BitConverter.GetBytes(this.iColLevelMac).Length);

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
            // The stored index is the start offset, set before the local copy is advanced.
            this.index = index;
            try
            {
                dxRowGut = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                dyColGut = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                iRowLevelMac = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                // With fewer than 8 bytes available from index, a read throws and false is
                // returned. Fields read before that point have already been replaced.
                iColLevelMac = XlsBitConverter.ToUInt16(bytes, index);

                return (true);
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region [Public  メソッド]
        /// <summary>
        /// Copies field values only. destination must already exist, because the ref parameter is
        /// written through and never replaced.
        /// </summary>
        internal void CopyTo(ref GUTS destination)
        {
            destination.dxRowGut = this.dxRowGut;
            destination.dyColGut = this.dyColGut;
            destination.iRowLevelMac = this.iRowLevelMac;
            destination.iColLevelMac = this.iColLevelMac;
        }
        #endregion
    }
}

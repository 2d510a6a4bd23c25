/*
 * Holds one 6-byte entry of three ushorts, iSUPBOOK, itabFirst and itabLast, which can be parsed
 * from bytes, built directly from three values, or copied to another instance. GetBytes serialises
 * all three into a new array. Update writes only itabFirst and itabLast back into the inherited
 * data buffer, stepping over the iSUPBOOK slot at index.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// XTI クラス (0x0017)
    /// </summary>
    internal class XTI : XlsBase
    {
        #region [Dim]
        internal ushort iSUPBOOK;
        internal ushort itabFirst;
        internal ushort itabLast;

        internal const byte RECORD_SIZE = 2 + 2 + 2;
        #endregion

        #region [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public XTI() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public XTI(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public XTI(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        /// <summary>
        /// Sets the three values directly, without any byte buffer or offset.
        /// </summary>
        public XTI(UInt16 iSUPBOOK, UInt16 itabFirst, UInt16 itabLast)
        {
            this.iSUPBOOK = iSUPBOOK;
            this.itabFirst = itabFirst;
            this.itabLast = itabLast;
        }
        #endregion

        #region [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            // The array is exactly 6 bytes, filled by the three 2-byte writes and returned as the
            // same array through GetBuffer.
            byte[] wData = new byte[XTI.RECORD_SIZE];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(this.iSUPBOOK), 0, BitConverter.GetBytes(this.iSUPBOOK).Length);
                    ms.Write(BitConverter.GetBytes(this.itabFirst), 0, BitConverter.GetBytes(this.itabFirst).Length);
                    ms.Write(BitConverter.GetBytes(this.itabLast), 0, BitConverter.GetBytes(this.itabLast).Length);
                    return ms.GetBuffer();
                }
                catch
                {
                    return null;
                }
            }
        }

        internal void Update()
        {
            if (data == null) return;

            Int32 wPosition = index;
            // Skips the first two bytes, leaving iSUPBOOK in data as it is. itabFirst goes to
            // index+2 and itabLast to index+4.
            wPosition += BitConverter.GetBytes(iSUPBOOK).Length;
            Array.Copy(BitConverter.GetBytes(itabFirst), 0, data, wPosition, BitConverter.GetBytes(itabFirst).Length);
            wPosition += BitConverter.GetBytes(itabFirst).Length;
            Array.Copy(BitConverter.GetBytes(itabLast), 0, data, wPosition, BitConverter.GetBytes(itabLast).Length);
        }

        internal override bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal override bool SetBytes(byte[] bytes, Int32 index)
        {
            // The base class receives the buffer and offset before the local index advances
            // through the fields.
            base.SetBytes(bytes, index);
            try
            {
                iSUPBOOK = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                itabFirst = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                // With fewer than 6 bytes from index, a read throws and false is returned, leaving
                // the earlier fields updated.
                itabLast = XlsBitConverter.ToUInt16(bytes, index);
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
        /// Copies the three values into an existing instance. destination must be non-null.
        /// </summary>
        internal void CopyTo(ref XTI destination)
        {
            destination.iSUPBOOK = this.iSUPBOOK;
            destination.itabFirst = this.itabFirst;
            destination.itabLast = this.itabLast;
        }
        #endregion
    }
}

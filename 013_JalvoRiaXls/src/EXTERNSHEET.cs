/*
 * Reads and writes a record made of a ushort count cXTI followed by that many 6-byte XTI entries,
 * each holding the three ushorts iSUPBOOK, itabFirst and itabLast. SetBytes records the start
 * offset and builds rgXTI from the count. GetBytes emits the stored count and then every array
 * element in order. Failures come back as false or null instead of exceptions.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// EXTERNSHEET クラス (0x0017)
    /// </summary>
    internal class EXTERNSHEET : XlsBase
    {
        #region [Dim]
        internal ushort cXTI;
        internal XTI[] rgXTI;

        internal const byte RECORD_SIZE = 2;
        #endregion

        #region [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public EXTERNSHEET() : base()
        {
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public EXTERNSHEET(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public EXTERNSHEET(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            // The size follows the array, not cXTI: two entries give 2 + 6 * 2 = 14 bytes. cXTI is
            // written as stored, so keep it equal to rgXTI.Length when changing entries, since the
            // count and the entries come from different fields.
            byte[] wData = new byte[EXTERNSHEET.RECORD_SIZE + XTI.RECORD_SIZE * rgXTI.Length];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(cXTI), 0, BitConverter.GetBytes(cXTI).Length);
                    foreach(XTI e in rgXTI)
                    {
                        ms.Write(BitConverter.GetBytes(e.iSUPBOOK), 0, BitConverter.GetBytes(e.iSUPBOOK).Length);
                        ms.Write(BitConverter.GetBytes(e.itabFirst), 0, BitConverter.GetBytes(e.itabFirst).Length);
                        ms.Write(BitConverter.GetBytes(e.itabLast), 0, BitConverter.GetBytes(e.itabLast).Length);
                    }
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
                cXTI = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                // A count of zero yields an empty array and a 2-byte record. If the buffer ends
                // inside an entry, the read throws and false is returned, and rgXTI keeps the
                // entries built so far with null slots after them.
                rgXTI = new XTI[cXTI];
                for(Int32 i = 0 ; i < cXTI ; i++)
                {
                    // Entries are filled field by field here rather than through XTI's own
                    // SetBytes.
                    rgXTI[i] = new XTI();
                    rgXTI[i].iSUPBOOK = XlsBitConverter.ToUInt16(bytes, index);
                    index += 2;
                    rgXTI[i].itabFirst = XlsBitConverter.ToUInt16(bytes, index);
                    index += 2;
                    rgXTI[i].itabLast = XlsBitConverter.ToUInt16(bytes, index);
                    index += 2;

                }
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

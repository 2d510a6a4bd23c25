/*
 * Reads and writes a variable-length record: a ushort grbit, bytes chKey and cch, ushorts cce,
 * ixals and itab, four further bytes in etcs, and every remaining input byte in rgch. SetBytes
 * splits the input this way, GetBytes joins the parts into a new array, and Update writes the
 * current values back into the inherited data buffer from index. The default constructor starts
 * etcs as four zero bytes, so a new record serialises to 14 bytes until rgch is set.
 */
using System;
using System.Text;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// NAME クラス (0x0018)
    /// </summary>
    internal class NAME : XlsBase
    {
        #region [Dim]
        internal ushort grbit;
        internal byte chKey;
        internal byte cch;
        internal ushort cce;
        internal ushort ixals;
        internal ushort itab;
        internal byte[] etcs;
        internal byte[] rgch;

        internal const byte RECORD_SIZE = 15;
        #endregion

        #region  [Constructor/Destructor]
        /// <summary>
        /// デフォルトコンストラクタ
        /// </summary>
        public NAME() : base()
        {
            etcs = new byte[4];
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        public NAME(byte[] bytes) : base()
        {
            SetBytes(bytes);
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="bytes">読み込んだバイト配列型データ</param>
        /// <param name="index">読み込んだデータの取得を開始する位置</param>
        public NAME(byte[] bytes, Int32 index) : base()
        {
            SetBytes(bytes, index);
        }
        #endregion

        #region  [XlsBase 関数]
        internal override byte[] GetBytes()
        {
            // The fixed part is 4 ushorts plus 2 bytes, 10 bytes in all, followed by etcs and
            // rgch. With four etcs bytes and a 6-byte rgch, the array is 20 bytes, exactly filled
            // by the writes.
            byte[] wData = new byte[4 * sizeof(ushort) + 2 * sizeof(byte) + (etcs != null ? etcs.Length : 0) + (rgch != null ? rgch.Length : 0)];
            using (MemoryStream ms = new MemoryStream(wData, 0, wData.Length, true, true))
            {
                try
                {
                    ms.Write(BitConverter.GetBytes(grbit), 0, BitConverter.GetBytes(grbit).Length);
                    ms.WriteByte(chKey);
                    ms.WriteByte(cch);
                    ms.Write(BitConverter.GetBytes(cce), 0, BitConverter.GetBytes(cce).Length);
                    ms.Write(BitConverter.GetBytes(ixals), 0, BitConverter.GetBytes(ixals).Length);
                    ms.Write(BitConverter.GetBytes(itab), 0, BitConverter.GetBytes(itab).Length);
                    // Each byte is written as the first byte of its 2-byte short form, which on
                    // little-endian hosts is the byte itself.
                    foreach (byte b in etcs)
                        ms.Write(BitConverter.GetBytes((short)b), 0, 1);
                    if (rgch != null)
                    {
                        foreach (byte b in rgch)
                            ms.Write(BitConverter.GetBytes((short)b), 0, 1);
                    }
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
            // Nothing to patch when no backing buffer is attached.
            if (data == null) return;

            // Writes the same layout as GetBytes in place. etcs and rgch must both be non-null and
            // must fit in data from their offsets onward.
            Int32 wPosition = index;
            Array.Copy(BitConverter.GetBytes(grbit), 0, data, wPosition, BitConverter.GetBytes(grbit).Length);
            wPosition += BitConverter.GetBytes(grbit).Length;
            data[wPosition++] = chKey;
            data[wPosition++] = cch;
            Array.Copy(BitConverter.GetBytes(cce), 0, data, wPosition, BitConverter.GetBytes(cce).Length);
            wPosition += BitConverter.GetBytes(cce).Length;
            Array.Copy(BitConverter.GetBytes(ixals), 0, data, wPosition, BitConverter.GetBytes(ixals).Length);
            wPosition += BitConverter.GetBytes(ixals).Length;
            Array.Copy(BitConverter.GetBytes(itab), 0, data, wPosition, BitConverter.GetBytes(itab).Length);
            wPosition += BitConverter.GetBytes(itab).Length;
            Array.Copy(etcs, 0, data, wPosition, etcs.Length);
            wPosition += etcs.Length;
            Array.Copy(rgch, 0, data, wPosition, rgch.Length);
        }

        internal override bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal override bool SetBytes(byte[] bytes, Int32 index)
        {
            // The base class is given the buffer and offset first, and the local index below is
            // then advanced field by field.
            base.SetBytes(bytes, index);
            try
            {
                grbit = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                chKey = bytes[index++];
                cch = bytes[index++];
                cce = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                ixals = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                itab = XlsBitConverter.ToUInt16(bytes, index);
                index += 2;
                // A parse that gets this far replaces etcs with a new four-byte array.
                etcs = new byte[4];
                for (Int32 i = 0; i < etcs.Length; i++)
                {
                    etcs[i] = bytes[index++];
                }
                // rgch takes everything after the 14 fixed bytes. A 20-byte buffer read from 0
                // gives a 6-byte rgch, and a buffer of exactly 14 bytes gives an empty one.
                // Shorter input fails before this point and returns false.
                rgch = new byte[(bytes.Length - index) / sizeof(byte)];
                for (Int32 i = 0; i < rgch.Length; i++)
                {
                    rgch[i] = bytes[index++];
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

/*
 * Decodes and re-encodes the 8-byte OfficeArt record header that leads each drawing record.
 * SetBytes hands the source buffer to the base class and unpacks the fields from it. Update packs
 * the fields back into that same buffer at the same index, and GetBytes runs Update before
 * returning the buffer.
 */
using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// OfficeArtRecordHeader (8 バイト: ver/inst、fbt、cbLength)
    /// </summary>
    internal class MSOFBH : XlsBase
    {
        internal uint ver;
        internal uint inst;
        internal uint fbt;
        internal uint cbLength;

        internal const int RECORD_SIZE = 8;

        public MSOFBH()
        {
        }

        public MSOFBH(byte[] bytes)
        {
            SetBytes(bytes, 0);
        }

        public MSOFBH(byte[] bytes, int index)
        {
            SetBytes(bytes, index);
        }

        /// <summary>
        /// 読み込んだデータ全体 (ヘッダーを書き戻したもの) を返します
        /// </summary>
        internal override byte[] GetBytes()
        {
            Update();
            return data;
        }

        internal override bool SetBytes(byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            // Fields are cleared first, so a null or too-short buffer leaves an all-zero header
            // and returns false.
            ver = inst = fbt = cbLength = 0;
            if (bytes == null || index < 0 || bytes.Length - index < RECORD_SIZE)
                return false;
            ushort verInst = XlsBitConverter.ToUInt16(bytes, index);
            // The first word packs a 4-bit ver below a 12-bit inst: 0x6E00 gives ver 0 and inst
            // 0x6E0, the PNG value in MSOBI.
            ver = (uint)(verInst & 0x000F);
            inst = (uint)(verInst >> 4);
            fbt = XlsBitConverter.ToUInt16(bytes, index + 2);
            cbLength = XlsBitConverter.ToUInt32(bytes, index + 4);
            return true;
        }

        /// <summary>
        /// ヘッダーを読み込み元のデータに書き戻します (データがなければ 8 バイトを作ります)
        /// </summary>
        internal void Update()
        {
            if (data == null)
            {
                data = new byte[RECORD_SIZE];
                index = 0;
            }
            // inst must fit in 12 bits and ver in 4; anything wider is cut off by the mask and the
            // ushort cast.
            Array.Copy(BitConverter.GetBytes((ushort)((ver & 0x000F) | (inst << 4))), 0, data, index, 2);
            Array.Copy(BitConverter.GetBytes((ushort)fbt), 0, data, index + 2, 2);
            Array.Copy(BitConverter.GetBytes(cbLength), 0, data, index + 4, 4);
        }
    }
}

/*
 * Holds a BIFF8 string as its character count, option byte and raw character bytes, and turns it
 * into bytes and back. CopyTo builds the copy by passing this string's GetBytes output through
 * SetBytes on the destination, creating the destination first when it is null.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BIFF8 の文字列 (XLUnicodeString: 文字数・オプションバイト・文字データ)
    /// </summary>
    internal class BiffString : XlsBase
    {
        /// <summary>文字数</summary>
        internal ushort cch;
        /// <summary>1: UTF-16, 0: 8 ビット</summary>
        internal byte grbit;
        /// <summary>文字データ</summary>
        internal byte[] rgb = new byte[0];

        /// <summary>
        /// cch (2 バイト)、grbit (1 バイト)、文字データの順のバイト列を返します
        /// </summary>
        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(cch); w.Write(grbit);
            if (rgb != null) w.Write(rgb);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            cch = XlsBitConverter.ToUInt16(bytes, index);
            grbit = bytes[index + 2];
            // Bit 0 of grbit doubles the byte count, so cch 5 gives 10 bytes of UTF-16 or 5 of
            // 8-bit text, but no more are taken than remain after the 3-byte header.
            rgb = new byte[Math.Min((grbit & 0x01) != 0 ? cch * 2 : cch, bytes.Length - index - 3)];
            Array.Copy(bytes, index + 3, rgb, 0, rgb.Length);
            return true;
        }

        internal void CopyTo(ref BiffString destination)
        {
            if (destination == null) destination = new BiffString();
            destination.SetBytes(GetBytes(), 0);
        }
    }
}

/*
 * Represents one BLIP store entry as a 36-byte record: two type bytes, a 16-byte identifier, a
 * 16-bit tag, a size, a reference count, and eight trailing bytes kept opaque. A constructor or
 * SetBytes fills the fields, and GetBytes writes them back in the same order, so a parsed entry's
 * 36 bytes are reproduced unchanged.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// OfficeArtFBSE (BLIP ストアの項目、36 バイト)
    /// </summary>
    internal class FBSE : XlsBase
    {
        internal byte btWin32;
        internal byte btMacOS;
        /// <summary>
        /// Fixed at 16 bytes; SetBytes copies into this array instead of replacing it.
        /// </summary>
        internal byte[] rgbUid = new byte[16];
        internal ushort tag;
        internal uint size;
        internal uint cRef;
        /// <summary>
        /// foDelay, unused1, cbName, unused2, unused3: kept as read (0 for a new entry).
        /// </summary>
        private byte[] rest = new byte[8];

        internal const int RECORD_SIZE = 36;

        public FBSE()
        {
        }

        /// <summary>
        /// The SetBytes result is discarded, so a short buffer leaves a zeroed entry.
        /// </summary>
        public FBSE(byte[] bytes, int index)
        {
            SetBytes(bytes, index);
        }

        internal override byte[] GetBytes()
        {
            MemoryStream ms = new MemoryStream(RECORD_SIZE);
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(btWin32); w.Write(btMacOS); w.Write(rgbUid);
            w.Write(tag); w.Write(size); w.Write(cRef); w.Write(rest);
            return ms.ToArray();
        }

        internal override bool SetBytes(byte[] bytes, int index)
        {
            base.SetBytes(bytes, index);
            // The offsets are: types 0-1, rgbUid 2-17, tag 18-19, size 20-23, cRef 24-27 and rest
            // 28-35. With fewer than 36 bytes after index, nothing is read.
            if (bytes == null || index < 0 || bytes.Length - index < RECORD_SIZE)
                return false;
            btWin32 = bytes[index];
            btMacOS = bytes[index + 1];
            Array.Copy(bytes, index + 2, rgbUid, 0, 16);
            tag = XlsBitConverter.ToUInt16(bytes, index + 18);
            size = XlsBitConverter.ToUInt32(bytes, index + 20);
            cRef = XlsBitConverter.ToUInt32(bytes, index + 24);
            Array.Copy(bytes, index + 28, rest, 0, 8);
            return true;
        }
    }
}

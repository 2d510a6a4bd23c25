/*
 * Holds a fixed 12-byte header of two 16-bit and two 32-bit fields and converts it to and from
 * bytes with BitConverter, so byte order follows the machine's. SerializeRecord pairs one such
 * header with a payload array.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    class SerializeHeader
    {
        internal Int16 type;
	    internal Int16 id;
	    internal Int32 ext;
	    internal Int32 len;
        /// <summary>
        /// 12 = 2 + 2 + 4 + 4, the bytes SetBytes reads and GetBytes writes; it also presizes the
        /// stream.
        /// </summary>
        internal const Byte RECORD_SIZE = 0x0c;
        internal Boolean SetBytes(Byte[] bytes)
        {
            return SetBytes(bytes, 0);
        }
        /// <summary>
        /// Reads the four fields in order from index. Returns false on null input or when fewer
        /// than 12 bytes remain from index; fields read before such a failure keep their new
        /// values.
        /// </summary>
        internal Boolean SetBytes(Byte[] bytes, int index)
        {
            if (bytes == null)
            {
                return false;
            }

            try
            {
                type = BitConverter.ToInt16(bytes, index);
                index += 2;
                id = BitConverter.ToInt16(bytes, index);
                index += 2;
                ext = BitConverter.ToInt32(bytes, index);
                index += 4;
                len = BitConverter.ToInt32(bytes, index);

                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Writes type, id, ext and len in that order, so for these field types the result is 12
        /// bytes.
        /// </summary>
        internal Byte[] GetBytes()
        {
            using(MemoryStream m = new MemoryStream(RECORD_SIZE))
            {
                try{
                    m.Write(BitConverter.GetBytes(type), 0, 2);
                    m.Write(BitConverter.GetBytes(id), 0, 2);
                    m.Write(BitConverter.GetBytes(ext), 0, 4);
                    m.Write(BitConverter.GetBytes(len), 0, 4);
                    return m.ToArray();
                }
                catch{
                    return null;
                }
            }
        }
    }

    class SerializeRecord
    {
        internal SerializeHeader hdr = new SerializeHeader();
        internal Byte[] data;
    }
}

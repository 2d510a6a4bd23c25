/*
 * Reads 16 and 32-bit integers from a byte array in little-endian order by shifting bytes,
 * whatever the machine's own byte order.
 */
using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// BIFF データ (リトルエンディアン) の数値変換
    /// </summary>
    internal static class XlsBitConverter
    {
        internal static short ToInt16(byte[] value, int startIndex)
        {
            // For example, bytes FE FF combine to 0xFFFE, and the cast to short turns that into
            // -2.
            return (short)(value[startIndex] | (value[startIndex + 1] << 8));
        }

        internal static ushort ToUInt16(byte[] value, int startIndex)
        {
            return (ushort)(value[startIndex] | (value[startIndex + 1] << 8));
        }

        internal static int ToInt32(byte[] value, int startIndex)
        {
            return value[startIndex] | (value[startIndex + 1] << 8) | (value[startIndex + 2] << 16) | (value[startIndex + 3] << 24);
        }

        internal static uint ToUInt32(byte[] value, int startIndex)
        {
            // ToUInt32 reuses the signed result and reinterprets it, so FF FF FF FF gives
            // 4294967295.
            return (uint)ToInt32(value, startIndex);
        }
    }
}

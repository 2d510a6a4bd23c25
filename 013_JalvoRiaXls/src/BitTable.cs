/*
 * Keeps a packed array of on/off flags, eight per byte, with bit n stored at bit n % 8 of byte n /
 * 8.
 */
using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// ビット単位のフラグテーブル
    /// </summary>
    internal class BitTable
    {
        internal int bitCount;
        internal int byteCount;
        internal byte[] data;

        internal void SetBitSize(int size)
        {
            bitCount = size;
            // Rounds up: 10 bits need (10 + 7) / 8 = 2 bytes. The new array drops any earlier
            // flags.
            byteCount = (size + 7) / 8;
            data = new byte[byteCount];
        }

        internal void SetBit(int no, bool on)
        {
            // Out-of-range numbers are ignored.
            if (no < 0 || no >= bitCount) return;
            if (on) data[no / 8] |= (byte)(1 << (no % 8));
            else data[no / 8] &= (byte)~(1 << (no % 8));
        }

        internal void ClearBit(int no)
        {
            SetBit(no, false);
        }

        internal void CopyTo(ref BitTable destination)
        {
            destination.bitCount = bitCount;
            destination.byteCount = byteCount;
            destination.data = data == null ? null : (byte[])data.Clone();
        }
    }
}

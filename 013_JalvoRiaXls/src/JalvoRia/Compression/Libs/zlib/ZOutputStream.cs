/*
 * Writes data in the zlib format. The constructor writes the two-byte header, Write adds each byte
 * to a running Adler-32 sum and passes the data to a DeflateStream over the same output, and Close
 * ends the deflate data and appends the sum. Close does its work once; after it the deflate stream
 * is null, so Write and Flush no longer work.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace JalvoRia.Compression.Libs.zlib
{
    /// <summary>
    /// zlib 形式 (RFC 1950) で圧縮して書き込むストリーム
    /// </summary>
    internal class ZOutputStream
    {
        /// <summary>書込み先</summary>
        private Stream output;
        /// <summary>DEFLATE 圧縮 (ヘッダとチェックサムは自前で書く)</summary>
        private DeflateStream deflate;
        /// <summary>非圧縮データの Adler-32 (s1, s2)</summary>
        private uint adlerA = 1, adlerB = 0;

        /// <param name="output">圧縮データの書込み先</param>
        /// <param name="level">圧縮レベル (-1: 既定)</param>
        internal ZOutputStream(Stream output, int level)
        {
            this.output = output;
            // CMF 0x78 (deflate, 32K window), FLG の FLEVEL: 0 最速 .. 2 既定 .. 3 最大
            int flevel = level < 0 || level == 6 ? 2 : level < 2 ? 0 : level < 6 ? 1 : 3;
            int flg = flevel << 6;
            // FCHECK makes the 16-bit header a multiple of 31. For FLEVEL 2, flg starts at 128 and
            // 0x7880 mod 31 is 3, so 28 is added and the header is 78 9C.
            flg += 31 - (0x78 * 256 + flg) % 31;
            output.WriteByte(0x78);
            output.WriteByte((byte)flg);
            // The output is left open so Close can still write the checksum after disposing this
            // stream.
            deflate = new DeflateStream(output,
                level == 0 ? CompressionLevel.NoCompression : level > 0 && level < 6 ? CompressionLevel.Fastest : CompressionLevel.Optimal,
                true);
        }

        internal void Write(byte[] buffer, int offset, int count)
        {
            for (int i = offset; i < offset + count; i++)
            {
                adlerA = (adlerA + buffer[i]) % 65521;
                adlerB = (adlerB + adlerA) % 65521;
            }
            deflate.Write(buffer, offset, count);
        }

        internal void Flush()
        {
            deflate.Flush();
        }

        internal void Close()
        {
            if (deflate == null) return;
            deflate.Dispose();
            deflate = null;
            // The sum is written high byte first; with no data written it stays 1 and the trailer
            // is 00 00 00 01.
            uint adler = (adlerB << 16) | adlerA;
            output.WriteByte((byte)(adler >> 24));
            output.WriteByte((byte)(adler >> 16));
            output.WriteByte((byte)(adler >> 8));
            output.WriteByte((byte)adler);
            output.Flush();
        }
    }
}

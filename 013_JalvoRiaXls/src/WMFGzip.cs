/*
 * Unpacks a gzip-wrapped metafile in three steps. LoadGzpFile reads the file into memory, GzpToRaw
 * inflates it, and SaveRawFile writes the result, each returning 0 on success. Each step uses the
 * array the previous step filled, so they must run in that order.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace JalvoRia.Xls
{
    /// <summary>
    /// gzip 形式で圧縮されたメタファイルを展開して保存します
    /// </summary>
    internal class WMFGzip
    {
        /// <summary>読み込んだ gzip データ</summary>
        private byte[] gzipData;
        /// <summary>展開したデータ</summary>
        private byte[] rawData;

        /// <summary>gzip ファイルを読み込みます (0: 成功)</summary>
        internal int LoadGzpFile(string fileName)
        {
            try
            {
                gzipData = File.ReadAllBytes(fileName);
            }
            catch
            {
                return -1;
            }
            return 0;
        }

        /// <summary>読み込んだデータを展開します (0: 成功)</summary>
        internal int GzpToRaw()
        {
            byte[] gz = gzipData;
            // ID1 ID2 CM(8: deflate) FLG MTIME(4) XFL OS: the caller writes this 10-byte header with FLG 0
            const int pos = 10;
            // Only the magic bytes 1F 8B and compression method 8 are checked. A 10-byte input
            // passes this check, but it inflates to nothing and returns -2.
            if (gz == null || gz.Length < pos || gz[0] != 0x1F || gz[1] != 0x8B || gz[2] != 8)
            {
                return -1;
            }

            // 末尾 (CRC32・サイズ) が無い、または欠けていてもよい: DEFLATE の終わりかデータの終わりまで展開する
            MemoryStream raw = new MemoryStream();
            try
            {
                // The DEFLATE data starts right after the fixed 10-byte header.
                using (DeflateStream inflate = new DeflateStream(new MemoryStream(gz, pos, gz.Length - pos), CompressionMode.Decompress))
                {
                    byte[] buffer = new byte[4096];
                    int n;
                    while ((n = inflate.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        raw.Write(buffer, 0, n);
                    }
                }
            }
            catch
            {
                // 途中で切れたデータ: 展開できた分を使う
            }
            // An input that inflated to no bytes at all counts as a failure, even when no
            // exception was thrown.
            if (raw.Length == 0)
            {
                return -2;
            }
            rawData = raw.ToArray();
            return 0;
        }

        /// <summary>展開したデータを保存します (0: 成功)</summary>
        internal int SaveRawFile(string fileName)
        {
            if (rawData == null) return -1;
            try
            {
                File.WriteAllBytes(fileName, rawData);
            }
            catch
            {
                return -1;
            }
            return 0;
        }
    }
}

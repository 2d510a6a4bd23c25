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
            // ID1 ID2 CM(8: deflate) FLG MTIME(4) XFL OS
            if (gz == null || gz.Length < 10 || gz[0] != 0x1F || gz[1] != 0x8B || gz[2] != 8)
            {
                return -1;
            }
            byte flg = gz[3];
            int pos = 10;
            if ((flg & 0x04) != 0) pos = pos + 2 <= gz.Length ? pos + 2 + (gz[pos] | (gz[pos + 1] << 8)) : -1; // FEXTRA
            if ((flg & 0x08) != 0) pos = SkipString(gz, pos);  // FNAME
            if ((flg & 0x10) != 0) pos = SkipString(gz, pos);  // FCOMMENT
            if ((flg & 0x02) != 0 && pos >= 0) pos += 2;       // FHCRC
            if (pos < 0 || pos > gz.Length)
            {
                return -1;
            }

            // 末尾 (CRC32・サイズ) が無い、または欠けていてもよい: DEFLATE の終わりかデータの終わりまで展開する
            MemoryStream raw = new MemoryStream();
            try
            {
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
            if (raw.Length == 0)
            {
                return -2;
            }
            rawData = raw.ToArray();
            return 0;
        }

        /// <summary>0 終端の文字列を読み飛ばした位置 (-1: 終端なし)</summary>
        private static int SkipString(byte[] data, int pos)
        {
            if (pos < 0 || pos >= data.Length) return -1;
            int end = Array.IndexOf(data, (byte)0, pos);
            return end < 0 ? -1 : end + 1;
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

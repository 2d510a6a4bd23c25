using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// gzip 形式で圧縮されたメタファイルを展開して保存します
    /// </summary>
    internal class WMFGzip
    {
        /// <summary>gzip ファイルを読み込みます (0: 成功)</summary>
        internal int LoadGzpFile(string fileName)
        {
            throw new NotImplementedException();
        }

        /// <summary>読み込んだデータを展開します (0: 成功)</summary>
        internal int GzpToRaw()
        {
            throw new NotImplementedException();
        }

        /// <summary>展開したデータを保存します (0: 成功)</summary>
        internal int SaveRawFile(string fileName)
        {
            throw new NotImplementedException();
        }
    }
}

using System;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 一時ファイル
    /// </summary>
    internal class TemporaryFile
    {
        /// <summary>一時ファイルを作成します</summary>
        internal void Create(bool isDeleteOnClose)
        {
            throw new NotImplementedException();
        }

        internal void Write(byte[] buffer, int count)
        {
            throw new NotImplementedException();
        }

        internal void Write(byte[] buffer, int offset, int count)
        {
            throw new NotImplementedException();
        }

        internal void Close()
        {
            throw new NotImplementedException();
        }

        internal string GetFileName()
        {
            throw new NotImplementedException();
        }
    }
}

/*
 * Creates a file in the temp folder, writes bytes to it, and on Close releases it and optionally
 * deletes it. Create must run before either Write overload, because both write through the stream
 * that Create opens.
 */
using System;
using System.IO;

namespace JalvoRia.Xls
{
    /// <summary>
    /// 一時ファイル
    /// </summary>
    internal class TemporaryFile
    {
        private string fileName;
        private FileStream stream;
        private bool isDeleteOnClose;

        /// <summary>一時ファイルを作成します</summary>
        internal void Create(bool isDeleteOnClose)
        {
            this.isDeleteOnClose = isDeleteOnClose;
            fileName = Path.GetTempFileName();
            stream = new FileStream(fileName, FileMode.Create, FileAccess.Write);
        }

        internal void Write(byte[] buffer, int count)
        {
            Write(buffer, 0, count);
        }

        internal void Write(byte[] buffer, int offset, int count)
        {
            stream.Write(buffer, offset, count);
        }

        internal void Close()
        {
            // A second Close returns at once because the stream is already null. GetFileName still
            // returns the name even after the file has been deleted.
            if (stream == null) return;
            stream.Dispose();
            stream = null;
            if (isDeleteOnClose) File.Delete(fileName);
        }

        internal string GetFileName()
        {
            return fileName;
        }
    }
}

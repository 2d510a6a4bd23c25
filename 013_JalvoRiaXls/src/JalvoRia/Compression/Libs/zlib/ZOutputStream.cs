using System;
using System.IO;

namespace JalvoRia.Compression.Libs.zlib
{
    /// <summary>
    /// zlib 形式 (RFC 1950) で圧縮して書き込むストリーム
    /// </summary>
    internal class ZOutputStream
    {
        /// <param name="output">圧縮データの書込み先</param>
        /// <param name="level">圧縮レベル (-1: 既定)</param>
        internal ZOutputStream(Stream output, int level)
        {
            throw new NotImplementedException();
        }

        internal void Write(byte[] buffer, int offset, int count)
        {
            throw new NotImplementedException();
        }

        internal void Flush()
        {
            throw new NotImplementedException();
        }

        internal void Close()
        {
            throw new NotImplementedException();
        }
    }
}

using System;
using System.IO;
using System.Runtime.InteropServices.ComTypes;

namespace JalvoRia.Ole
{
    /// <summary>
    /// 複合ファイル (OLE 構造化ストレージ) のストレージ
    /// </summary>
    internal interface IStorage
    {
        /// <summary>ストリームを作成します (grfMode は OleStorage.STGM の値)</summary>
        void CreateStream(string pwcsName, uint grfMode, uint reserved1, uint reserved2, out Stream ppstm);
        /// <summary>ストリームまたはストレージを削除します</summary>
        void DestroyElement(string pwcsName);
        /// <summary>ストレージの情報を取得します</summary>
        void Stat(out STATSTG pstatstg, uint grfStatFlag);
    }

    /// <summary>
    /// 複合ファイルのストレージとストリームを扱う基底クラス
    /// </summary>
    internal class OleStorage : IDisposable
    {
        /// <summary>ストレージのアクセスモード (ole32 の STGM の値)</summary>
        [Flags]
        internal enum STGM : uint
        {
            READ = 0x00000000,
            WRITE = 0x00000001,
            READWRITE = 0x00000002,
            SHARE_EXCLUSIVE = 0x00000010,
            CREATE = 0x00001000,
        }

        /// <summary>シークの基準位置</summary>
        internal enum STREAM_SEEK
        {
            SET = 0,
            CUR = 1,
            END = 2,
        }

        /// <summary>開いているストレージ</summary>
        protected IStorage storage;
        /// <summary>開いているストリーム</summary>
        protected Stream stream;

        internal static int CLSIDFromString(string lpsz, out Guid pclsid)
        {
            throw new NotImplementedException();
        }

        internal static int WriteClassStg(IStorage pStg, Guid rclsid)
        {
            throw new NotImplementedException();
        }

        internal static int StgOpenStorage(string pwcsName, IStorage pstgPriority, STGM grfMode, IntPtr snbExclude, uint reserved, out IStorage ppstgOpen)
        {
            throw new NotImplementedException();
        }

        internal virtual bool CreateStorage(string pwcsName)
        {
            throw new NotImplementedException();
        }

        internal virtual bool OpenStorage(string pwcsName)
        {
            throw new NotImplementedException();
        }

        internal virtual bool OpenStream(string pwcsName)
        {
            throw new NotImplementedException();
        }

        internal virtual bool LoadMemory()
        {
            throw new NotImplementedException();
        }

        internal virtual void CloseStream()
        {
            throw new NotImplementedException();
        }

        internal virtual void CloseStorage(bool isCommit)
        {
            throw new NotImplementedException();
        }

        internal virtual int WriteStream(byte[] buffer, int count)
        {
            throw new NotImplementedException();
        }

        internal virtual int ReadStream(byte[] buffer, int count)
        {
            throw new NotImplementedException();
        }

        internal virtual long Seek()
        {
            throw new NotImplementedException();
        }

        internal virtual long Seek(long position)
        {
            throw new NotImplementedException();
        }

        internal virtual long Seek(long offset, int origin)
        {
            throw new NotImplementedException();
        }

        internal virtual long Seek(long offset, SeekOrigin origin)
        {
            throw new NotImplementedException();
        }

        internal virtual long Length
        {
            get { throw new NotImplementedException(); }
        }

        public void Dispose()
        {
            throw new NotImplementedException();
        }
    }
}

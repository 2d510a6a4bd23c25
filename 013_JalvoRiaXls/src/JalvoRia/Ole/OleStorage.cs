/*
 * Wraps an OpenMcdf RootStorage behind a small COM-style IStorage and static helpers that return
 * HRESULT-style ints, with 0 for success. An instance holds one storage and at most one open
 * stream. OpenStorage or CreateStorage sets the storage, and OpenStream opens a stream in its
 * root. Reads then go to that stream or, after LoadMemory, to a byte copy of it, and Seek and
 * Length follow whichever is active. CloseStream drops both the stream and the copy. CloseStorage
 * flushes and commits when asked and disposes the root. Dispose does both without committing.
 */
using System;
using System.IO;
using System.Runtime.InteropServices.ComTypes;
using OpenMcdf;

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
            /// <summary>
            /// READ is zero, so it cannot be tested as a bit; StgOpenStorage looks only at WRITE
            /// and READWRITE to choose the access.
            /// </summary>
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

        /// <summary>HRESULT: 失敗</summary>
        private const int E_FAIL = unchecked((int)0x80004005);
        /// <summary>HRESULT: CLSID の文字列が不正</summary>
        private const int CO_E_CLASSSTRING = unchecked((int)0x800401F3);

        /// <summary>LoadMemory で読み込んだストリームの内容</summary>
        private byte[] memory;
        /// <summary>memory 上の現在位置</summary>
        private long memoryPosition;

        internal static int CLSIDFromString(string lpsz, out Guid pclsid)
        {
            // Returns 0 when the string parses as a GUID; otherwise it returns CO_E_CLASSSTRING,
            // with pclsid left as Guid.Empty.
            return Guid.TryParse(lpsz, out pclsid) ? 0 : CO_E_CLASSSTRING;
        }

        /// <summary>
        /// pStg must be a storage made by this class; for any other IStorage the cast throws.
        /// </summary>
        internal static int WriteClassStg(IStorage pStg, Guid rclsid)
        {
            ((CompoundFile)pStg).root.CLSID = rclsid;
            return 0;
        }

        internal static int StgOpenStorage(string pwcsName, IStorage pstgPriority, STGM grfMode, IntPtr snbExclude, uint reserved, out IStorage ppstgOpen)
        {
            ppstgOpen = null;
            // For example, READWRITE (2) opens for read and write. READ with SHARE_EXCLUSIVE
            // (0x10) opens read-only, since SHARE_EXCLUSIVE is not tested.
            FileAccess access = (grfMode & (STGM.WRITE | STGM.READWRITE)) != 0 ? FileAccess.ReadWrite : FileAccess.Read;
            try
            {
                // Only a writable open is transacted, so its changes wait for a commit; a
                // read-only open uses no mode flags.
                ppstgOpen = new CompoundFile(RootStorage.Open(pwcsName, FileMode.Open, access,
                    access == FileAccess.Read ? StorageModeFlags.None : StorageModeFlags.Transacted));
            }
            catch (Exception ex)
            {
                // A failure comes back as a negative HRESULT: the exception's own value when it is
                // negative, else E_FAIL.
                return ex.HResult < 0 ? ex.HResult : E_FAIL;
            }
            return 0;
        }

        internal virtual bool CreateStorage(string pwcsName)
        {
            try
            {
                // The new version 3 file is transacted, so what is written waits for the commit in
                // CloseStorage.
                storage = new CompoundFile(RootStorage.Create(pwcsName, OpenMcdf.Version.V3, StorageModeFlags.Transacted));
            }
            catch
            {
                return false;
            }
            return true;
        }

        internal virtual bool OpenStorage(string pwcsName)
        {
            FileStream file = null;
            try
            {
                // The file is opened read-only but shares read and write, so it can be read while
                // another process has it open for writing. On failure the file stream is disposed
                // here.
                file = new FileStream(pwcsName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                storage = new CompoundFile(RootStorage.Open(file, StorageModeFlags.None));
            }
            catch
            {
                if (file != null) file.Dispose();
                return false;
            }
            return true;
        }

        internal virtual bool OpenStream(string pwcsName)
        {
            CfbStream cfbStream;
            CompoundFile file = storage as CompoundFile;
            // Only streams directly in the root are looked up. When no storage is open or the name
            // is not found, the current stream stays open and false is returned.
            if (file == null || !file.root.TryOpenStream(pwcsName, out cfbStream))
            {
                return false;
            }
            // The old stream and any loaded copy are closed only once the new stream has been
            // found.
            CloseStream();
            stream = cfbStream;
            return true;
        }

        internal virtual bool LoadMemory()
        {
            if (stream == null) return false;
            try
            {
                // The whole stream is read into one array sized by Length. The loop is needed
                // because Read may return fewer bytes than asked; if the stream ends early, the
                // rest of the array stays zero.
                byte[] buffer = new byte[stream.Length];
                stream.Position = 0;
                int read = 0;
                int n;
                while (read < buffer.Length && (n = stream.Read(buffer, read, buffer.Length - read)) > 0)
                {
                    read += n;
                }
                // From here on, ReadStream, Seek and Length use this copy, starting at 0, while
                // the stream itself stays open until CloseStream.
                memory = buffer;
                memoryPosition = 0;
            }
            catch
            {
                return false;
            }
            return true;
        }

        internal virtual void CloseStream()
        {
            if (stream != null)
            {
                stream.Dispose();
                stream = null;
            }
            memory = null;
            memoryPosition = 0;
        }

        internal virtual void CloseStorage(bool isCommit)
        {
            CompoundFile file = storage as CompoundFile;
            // The storage is cleared before anything can throw, and the root is disposed in
            // finally, so the instance counts as closed even if the commit fails.
            storage = null;
            if (stream != null)
            {
                // The stream is flushed before the root commits, so its writes are part of the
                // commit.
                if (isCommit) stream.Flush();
                stream.Dispose();
                stream = null;
            }
            if (file == null) return;
            try
            {
                // CanCommit is false for a read-only root, which is then only disposed.
                if (isCommit && file.root.CanCommit)
                {
                    file.root.Commit();
                }
            }
            finally
            {
                file.root.Dispose();
            }
        }

        internal virtual int WriteStream(byte[] buffer, int count)
        {
            try
            {
                // Writes from the start of buffer. Any exception, including having no open stream,
                // is reported as 0 bytes written.
                stream.Write(buffer, 0, count);
            }
            catch
            {
                return 0;
            }
            return count;
        }

        internal virtual int ReadStream(byte[] buffer, int count)
        {
            if (memory == null)
            {
                return stream == null ? 0 : stream.Read(buffer, 0, count);
            }
            // For example, a 100-byte copy at position 90 with count 20 returns 10 bytes, and the
            // next call returns 0.
            int n = (int)Math.Min(count, memory.Length - memoryPosition);
            if (n <= 0) return 0;
            Array.Copy(memory, memoryPosition, buffer, 0, n);
            memoryPosition += n;
            return n;
        }

        internal virtual long Seek()
        {
            return Seek(0, SeekOrigin.Begin);
        }

        internal virtual long Seek(long position)
        {
            return Seek(position, SeekOrigin.Begin);
        }

        internal virtual long Seek(long offset, int origin)
        {
            // origin is cast straight to SeekOrigin, so the STREAM_SEEK values 0, 1 and 2 act as
            // Begin, Current and End.
            return Seek(offset, (SeekOrigin)origin);
        }

        internal virtual long Seek(long offset, SeekOrigin origin)
        {
            // Returns -1 when neither a loaded copy nor a stream is open.
            if (memory == null && stream == null) return -1;
            long position = offset;
            if (origin == SeekOrigin.Current) position += memory != null ? memoryPosition : stream.Position;
            else if (origin == SeekOrigin.End) position += Length;
            // Positions from 0 up to and including Length are allowed; outside that range, -1 is
            // returned and the position is unchanged. For example, Seek(-10, SeekOrigin.End) on a
            // 100-byte stream moves to 90.
            if (position < 0 || position > Length) return -1;
            if (memory != null) memoryPosition = position;
            else stream.Position = position;
            return position;
        }

        internal virtual long Length
        {
            // The length is 0 when neither a copy nor a stream is open.
            get { return memory != null ? memory.Length : stream != null ? stream.Length : 0; }
        }

        public void Dispose()
        {
            CloseStream();
            // Dispose never commits, so pending transacted changes are not committed unless
            // CloseStorage(true) was called first.
            CloseStorage(false);
        }

        /// <summary>OpenMcdf のルートストレージによる IStorage</summary>
        private sealed class CompoundFile : IStorage
        {
            internal readonly RootStorage root;

            internal CompoundFile(RootStorage root)
            {
                this.root = root;
            }

            public void CreateStream(string pwcsName, uint grfMode, uint reserved1, uint reserved2, out Stream ppstm)
            {
                // With STGM.CREATE, an existing entry of the same name is deleted first, so the
                // new stream replaces it.
                if ((grfMode & (uint)STGM.CREATE) != 0 && root.ContainsEntry(pwcsName))
                {
                    root.Delete(pwcsName);
                }
                ppstm = root.CreateStream(pwcsName);
            }

            public void DestroyElement(string pwcsName)
            {
                root.Delete(pwcsName);
            }

            public void Stat(out STATSTG pstatstg, uint grfStatFlag)
            {
                EntryInfo info = root.EntryInfo;
                pstatstg = new STATSTG();
                pstatstg.pwcsName = info.Name;
                pstatstg.type = 1; // STGTY_STORAGE
                // cbSize is taken from the root entry's length.
                pstatstg.cbSize = info.Length;
                pstatstg.clsid = root.CLSID;
            }
        }
    }
}

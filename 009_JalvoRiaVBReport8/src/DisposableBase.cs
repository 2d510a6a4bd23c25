/*
 * Gives derived wrappers the usual Dispose pattern: Dispose runs the virtual Dispose(true) and
 * skips finalization, and overrides check and set the protected disposed flag so their release
 * runs once.
 */
using System;

namespace JalvoRia.VBReport8
{
    /// <summary>
    /// Dispose継承クラス
    /// </summary>
    public class DisposableBase : IDisposable
    {
        protected bool disposed;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                disposed = true;
            }
        }
    }
}

/*
 * Wraps an enhanced-metafile handle so that disposing the wrapper deletes the handle through gdi32
 * on Windows. The handle is read through HENHMETAFILE, which returns zero once the wrapper is
 * disposed.
 */
using System;
using System.Runtime.InteropServices;

namespace JalvoRia.VBReport8 { 
      public class Henhmetafile : IDisposable {

                        [DllImport("gdi32.dll")]
                  private static extern bool DeleteEnhMetaFile(IntPtr hEnhMetaFile);

                 
                  protected bool disposed = false;
                  /// <summary>
                  /// Zero stands for no handle, and Release sets it back to zero after deleting.
                  /// </summary>
                  private IntPtr metafile = IntPtr.Zero;
                 
                  public Henhmetafile() {
                  metafile = IntPtr.Zero;
                  }
                  public Henhmetafile(IntPtr hEnhMetafile) {
                  metafile = hEnhMetafile;
                  }
                 
                  /// <summary>
                  /// Calls Dispose(true) and then suppresses finalization; a second call finds
                  /// disposed set and does nothing.
                  /// </summary>
                  public void Dispose() {
                  Dispose(true);

                  GC.SuppressFinalize(this);
            }
                  protected virtual void Dispose(bool disposing) {
            if(!disposed) {
                      // The handle is released only on the disposing path; a call with false just
                      // marks the object disposed.
                      if(disposing) {
                        Release();
                      }
                      disposed = true;
                }
            }

                  public IntPtr HENHMETAFILE {
                get{return metafile;}
            }

                  private void Release() {
                // A zero handle means there is nothing to delete, as in the parameterless
                // constructor.
                // Only Windows' gdi32 owns the handle; Mono's libgdiplus lacks DeleteEnhMetaFile.
                if(metafile!=IntPtr.Zero && Environment.OSVersion.Platform == PlatformID.Win32NT) {
                          DeleteEnhMetaFile(metafile);
                }
                metafile = IntPtr.Zero;
                  }
            }
}

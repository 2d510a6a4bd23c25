/*
 * Backs up and restores files with System.IO.Compression. A directory is packed into a .zip, or
 * into a gzip stream when the target name ends in .gz. For .gz targets, a directory is first
 * zipped into a temporary "<source>.zipwork" file beside it, and that file is then gzipped, so the
 * .gz holds a zip archive; a source that is not a directory is gzipped as a single file. Restoring
 * a .gz only un-gzips to one file, so a directory backup comes back as that zip file, while other
 * archives are extracted into a freshly emptied directory. Each operation returns false on any
 * exception, and with Async set it runs on a thread-pool task and reports through a callback
 * instead.
 */
using System;
using System.IO;
using System.IO.Compression;

using System.Threading.Tasks;

namespace BeVersCS
{
    /// <summary>
    /// BeZip
    /// </summary>
    public class BeZip
    {
        /// <summary>
        /// OnCompressionFinished event handler arguments.
        /// </summary>
        /// <param name="bSuccess">Success or not.</param>
        public delegate void CompressionFinished(bool bSuccess);
        /// <summary>
        /// OnDecompressionFinished event handler arguments
        /// </summary>
        /// <param name="bSuccess">Success or not.</param>
        public delegate void DecompressionFinished(bool bSuccess);

        /// <summary>
        /// OnCompressionFinished event handler.
        /// </summary>
        public CompressionFinished OnCompressionFinished = null;
        /// <summary>
        /// OnDecompressionFinished event handler.
        /// </summary>
        public DecompressionFinished OnDecompressionFinished = null;

        /// <summary>
        /// Backup.
        /// </summary>
        /// <param name="sourceDirectoryName">Source directory name</param>
        /// <param name="destinationArchiveFileName">To be a GZip or Zip compressed file name</param>
        /// <param name="nCompressionLevel">Compression level
        /// CompressionLevel.Optimal = 0,
        /// CompressionLevel.Fastest = 1,
        /// CompressionLevel.NoCompression = 2.
        /// </param>
        /// <param name="includeBaseDirectory">Whether to include the directory itself or not.</param>
        /// <param name="Async">Asycn flag</param>
        /// <returns></returns>
        public bool ZipCompression(string sourceDirectoryName, string destinationArchiveFileName, int nCompressionLevel, bool includeBaseDirectory, bool Async)
        {
            // On the asynchronous path true only means the task was started; the real result goes
            // to OnCompressionFinished.
            if (Async)
            {
                var task = Task.Run(() =>
                {
                    ZipCompressionAsyncRun(sourceDirectoryName, destinationArchiveFileName, nCompressionLevel, includeBaseDirectory);
                });
                return true;
            }

            // Maps 0 to Optimal, 1 to Fastest and 2 to NoCompression, as listed above. The level
            // affects only the zip step; the gzip step uses GZipStream's default.
            var compressionLevel = (CompressionLevel)nCompressionLevel;
            try
            {
                // ZipFile.CreateFromDirectory throws IOException if the destination exists, so any
                // earlier archive is deleted first and a new backup replaces the previous one.
                if (File.Exists(destinationArchiveFileName))
                {
                    File.Delete(destinationArchiveFileName);
                }

                // The extension check ignores case, so "backup.GZ" also takes the gzip path.
                if (Path.GetExtension(destinationArchiveFileName).Equals(".gz", StringComparison.OrdinalIgnoreCase))
                {
                    string tmpgzFilename;

                    string tmpzipFile = "";
                    if (Directory.Exists(sourceDirectoryName))
                    {
                        tmpzipFile = sourceDirectoryName;

                        // Removes trailing backslashes so the temporary file sits beside the
                        // folder rather than inside it: "C:\data\" gives "C:\data.zipwork".
                        if (tmpzipFile.EndsWith("\\"))
                        {
                            tmpzipFile = tmpzipFile.TrimEnd('\\');
                        }
                        tmpzipFile += ".zipwork";

                        tmpgzFilename = tmpzipFile;
                        // A leftover temporary file from an earlier run is removed first, because
                        // CreateFromDirectory would fail on it.
                        if (File.Exists(tmpgzFilename))
                        {
                            File.Delete(tmpgzFilename);
                        }
                        ZipFile.CreateFromDirectory(sourceDirectoryName, tmpgzFilename, compressionLevel, includeBaseDirectory);
                    }
                    else
                    {
                        // When the source is not a directory, the path is gzipped directly as one
                        // file. If that file does not exist either, the FileStream below throws
                        // and the method returns false.
                        tmpgzFilename = sourceDirectoryName;
                    }

                    using (var sourceStream = new FileStream(tmpgzFilename, FileMode.Open, FileAccess.Read))
                    {
                        using (var gzFileStream = new FileStream(destinationArchiveFileName, FileMode.Create))
                        {
                            using (var compressionStream = new GZipStream(gzFileStream, CompressionMode.Compress))
                            {
                                // Disposing the GZipStream before the inner file stream writes the
                                // gzip trailer into the file, which is why the using blocks are
                                // nested in this order.
                                sourceStream.CopyTo(compressionStream);
                            }
                        }
                    }

                    // tmpzipFile stays empty when the source was a file, so the caller's source
                    // file is not deleted here.
                    if (tmpzipFile != "" && File.Exists(tmpzipFile))
                    {
                        File.Delete(tmpzipFile);
                    }
                }
                else
                {
                    // Any non-.gz destination receives a plain zip archive of the directory.
                    ZipFile.CreateFromDirectory(sourceDirectoryName, destinationArchiveFileName, compressionLevel, includeBaseDirectory);
                }
            }
            catch (ArgumentNullException ex)
            {
                // The more specific exceptions must come before IOException and Exception, or the
                // compiler rejects the later catches. Every branch returns false, so callers only
                // learn that the backup failed.
                ex.ToString();
                return false;
            }
            catch (ArgumentException ex)
            {
                ex.ToString();
                return false;
            }
            catch (PathTooLongException ex)
            {
                ex.ToString();
                return false;
            }
            catch (DirectoryNotFoundException ex)
            {
                ex.ToString();
                return false;
            }
            catch (IOException ex)
            {
                ex.ToString();
                return false;
            }
            catch (UnauthorizedAccessException ex)
            {
                ex.ToString();
                return false;
            }
            catch (NotSupportedException ex)
            {
                ex.ToString();
                return false;
            }
            catch (Exception ex)
            {
                ex.ToString();
                return false;
            }

            return true;
        }

        /// <summary>
        /// Backup in asynchronous.
        /// </summary>
        /// <param name="sourceDirectoryName">Source directory name</param>
        /// <param name="destinationArchiveFileName">To be a gzip or zip compressed file</param>
        /// <param name="nCompressionLevel">Compression level
        /// CompressionLevel.Optimal = 0,
        /// CompressionLevel.Fastest = 1,
        /// CompressionLevel.NoCompression = 2.
        /// </param>
        /// <param name="includeBaseDirectory">Whether to include the directory itself or not.</param>
        public void ZipCompressionAsyncRun(string sourceDirectoryName, string destinationArchiveFileName,
                                       int nCompressionLevel, bool includeBaseDirectory)
        {
            // Runs on the pool thread started by ZipCompression, so OnCompressionFinished is
            // invoked there, not on the caller's thread.
            bool bRet = ZipCompression(sourceDirectoryName, destinationArchiveFileName, nCompressionLevel, includeBaseDirectory, false);

            if (this.OnCompressionFinished != null)
            {
                this.OnCompressionFinished(bRet);
            }

            return;
        }


        /// <summary>
        /// Restore.
        /// </summary>
        /// <param name="sourceArchiveFileName">Source compressed file name of the gzip or zip</param>
        /// <param name="destinationDirectoryName">Extracted destination directory name or when decompressing a gzip, 
        ///                                        the decompressed file path.</param>
        /// <param name="Async">Asycn flag</param>
        public bool ZipDecompression(string sourceArchiveFileName, string destinationDirectoryName, bool Async)
        {
            // Returns true as soon as the task is started; the outcome is delivered to
            // OnDecompressionFinished.
            if (Async)
            {
                var task = Task.Run(() =>
                {
                    ZipDeompressionAsyncRun(sourceArchiveFileName, destinationDirectoryName);
                });
                return true;
            }

            try
            {
                // For a .gz source, destinationDirectoryName is treated as the path of the output
                // file, not as a directory.
                if (Path.GetExtension(sourceArchiveFileName).Equals(".gz", StringComparison.OrdinalIgnoreCase))
                {
                    // Any existing file at that path is removed before writing.
                    if (File.Exists(destinationDirectoryName))
                    {
                        File.Delete(destinationDirectoryName);
                    }

                    using (var sourceStream = new FileStream(sourceArchiveFileName, FileMode.Open, FileAccess.Read))
                    {
                        using (var gzFileStream = new FileStream(destinationDirectoryName, FileMode.Create))
                        {
                            using (var compressionStream = new GZipStream(sourceStream, CompressionMode.Decompress))
                            {
                                // Copies the decompressed bytes to the output file. No zip
                                // extraction follows, so a .gz made from a directory yields the
                                // intermediate zip archive at this path.
                                compressionStream.CopyTo(gzFileStream);
                            }
                        }
                    }
                    return true;
                }

                // An existing destination directory is deleted recursively, with all its contents,
                // before extraction, so a restore discards anything already there.
                // ExtractToDirectory would otherwise fail on files that already exist.
                if (Directory.Exists(destinationDirectoryName))
                {
                    Directory.Delete(destinationDirectoryName, true);
                }

                ZipFile.ExtractToDirectory(sourceArchiveFileName, destinationDirectoryName);
            }
            catch (ArgumentNullException ex)
            {
                // FileNotFoundException and the other IOException subclasses are caught before
                // IOException, and a corrupt archive surfaces as InvalidDataException. Every
                // branch returns false.
                ex.ToString();
                return false;
            }
            catch (ArgumentException ex)
            {
                ex.ToString();
                return false;
            }
            catch (PathTooLongException ex)
            {
                ex.ToString();
                return false;
            }
            catch (DirectoryNotFoundException ex)
            {
                ex.ToString();
                return false;
            }
            catch (UnauthorizedAccessException ex)
            {
                ex.ToString();
                return false;
            }
            catch (NotSupportedException ex)
            {
                ex.ToString();
                return false;
            }
            catch (FileNotFoundException ex)
            {
                ex.ToString();
                return false;
            }
            catch (InvalidDataException ex)
            {
                ex.ToString();
                return false;
            }
            catch (IOException ex)
            {
                ex.ToString();
                return false;
            }
            catch (Exception ex)
            {
                ex.ToString();
                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs on the task started by ZipDecompression with Async set, and passes the synchronous
        /// result to OnDecompressionFinished on that pool thread.
        /// </summary>
        public void ZipDeompressionAsyncRun(string sourceArchiveFileName, string destinationDirectoryName)
        {
            bool bRet = ZipDecompression(sourceArchiveFileName, destinationDirectoryName, false);

            if (this.OnDecompressionFinished != null)
            {
                this.OnDecompressionFinished(bRet);
            }

            return;
        }

    }
}

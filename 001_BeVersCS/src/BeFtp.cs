/*
 * Moves lists of files between a local Windows folder and an FTP server using FtpWebRequest, with
 * one binary-mode request per file. FtpUpload and FtpDownload do the work synchronously and return
 * whether every file was transferred. With Async set, each starts itself again on a thread-pool
 * task, returns true at once, and reports the real result through OnUploadFinished or
 * OnDownloadFinished. Before uploading, it can walk the server path level by level, listing each
 * directory with NLST and creating any missing one with MKD. A failure on any file stops the loop
 * and returns false, and files already transferred stay where they are.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Windows.Forms;

using System.Threading.Tasks;

namespace BeVersCS
{
    /// <summary>
    /// Keeps no connection state between calls. The only members shared across calls are the two
    /// completion callbacks, which are read only after the background transfer ends, so they must
    /// be set by then to receive a result.
    /// </summary>
    public class BeFtp
    {
        /// <summary>
        /// OnUploadFinished event handler arguments.
        /// </summary>
        /// <param name="bSuccess">Success or not.</param>
        public delegate void UploadFinished(bool bSuccess);

        /// <summary>
        /// OnDownloadFinished event handler arguments.
        /// </summary>
        /// <param name="bSuccess">Success or not.</param>
        public delegate void DownloadFinished(bool bSuccess);


        /// <summary>
        /// OnUploadFinished event handler.
        /// </summary>
        public UploadFinished OnUploadFinished = null;

        /// <summary>
        /// OnDownloadFinished event handler.
        /// </summary>
        public DownloadFinished OnDownloadFinished = null;


        /// <summary>
        /// FTP file upload.
        /// System.Net.WebRequestMethods.Ftp.UploadFile = "STOR"
        /// </summary>
        /// <param name="UploadFilePath">Upload local file path list</param>
        /// <param name="FtpServer">Upload FTP server URL</param>
        /// <param name="UserName">User ID</param>
        /// <param name="Password">Password</param>
        /// <param name="PassiveMode">Passive flag</param>
        /// <param name="Async">Asycn flag</param>
        /// <param name="DirectryCheck">Whether to check the existence of the directory.</param>
        /// <returns></returns>
        public bool FtpUpload(List<string> UploadFilePath, string FtpServer, string UserName, string Password,
                                bool PassiveMode, bool Async, bool DirectryCheck)
        {
            // On the asynchronous path the task is neither kept nor awaited, so true here only
            // means the work was started; the outcome arrives later through OnUploadFinished.
            if (Async)
            {
                var task = Task.Run(() =>
                {
                    // Calls back into FtpUpload with Async false, so this nested call takes the
                    // synchronous path instead of starting another task.
                    FtpUploadAsyncRun(UploadFilePath, FtpServer, UserName, Password, PassiveMode, DirectryCheck);
                });
                return true;
            }

            Stream UploadStream = null;
            FtpWebResponse Response = null;

            FileStream fileStream = null;

            // FTP directory path 
            string remoteHostPath = FtpServer;
            if (remoteHostPath.Substring(remoteHostPath.Length - 1).CompareTo("/") != 0)
            {
                remoteHostPath += "/";
            }

            // Check directory
            try
            {
                // Check whether the directory exists.
                if (DirectryCheck)
                {
                    NetworkCredential cred = new NetworkCredential(UserName, Password);
                    // False means some directory level could not be created. Any other server
                    // error thrown by the NLST check lands in the catch below and also returns
                    // false.
                    if (!DirectryCheckAndMake(cred, remoteHostPath))
                    {
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
                if (fileStream != null)
                {
                    fileStream.Close();
                    fileStream.Dispose();
                }
                if (UploadStream != null)
                {
                    UploadStream.Close();
                    UploadStream.Dispose();
                }
                if (Response != null)
                {
                    Response.Close();
                }
                return false;
            }

            // file upload
            try
            {
                // An empty list uploads nothing and returns true. Files are sent in list order,
                // and a failure partway leaves the earlier files on the server.
                int nFiles = UploadFilePath.Count;
                for (int nLoop = 0; nLoop < nFiles; nLoop++)
                {
                    string strFileName = System.IO.Path.GetFileName(UploadFilePath[nLoop]);

                    FtpWebRequest ftpReq = (FtpWebRequest)System.Net.WebRequest.Create(new Uri(remoteHostPath + strFileName));
                    ftpReq.Credentials = new NetworkCredential(UserName, Password);
                    ftpReq.Method = System.Net.WebRequestMethods.Ftp.UploadFile;    // STOR
                    // With KeepAlive false the control connection closes after each file, so every
                    // file logs in afresh.
                    ftpReq.KeepAlive = false;
                    // Binary mode sends the bytes unchanged, with no line-ending conversion.
                    ftpReq.UseBinary = true;
                    ftpReq.UsePassive = PassiveMode;

                    // The local file is opened before the data connection, so a missing local file
                    // fails before the remote file is touched.
                    fileStream = new FileStream(UploadFilePath[nLoop], FileMode.Open, FileAccess.Read);

                    // Opens the data connection for the STOR command; the local file is already
                    // open at this point.
                    UploadStream = ftpReq.GetRequestStream();

                    // A 2 MiB (2097152-byte) copy buffer, allocated anew for each file.
                    byte[] buffer = new byte[2097152];
                    while (true)
                    {
                        // Read returns 0 only at end of file. Shorter reads are written as they
                        // come, using readSize rather than the buffer length.
                        int readSize = fileStream.Read(buffer, 0, buffer.Length);
                        if (readSize == 0)
                        {
                            break;
                        }
                        UploadStream.Write(buffer, 0, readSize);
                    }
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;

                    // Closing the request stream ends the data connection for this file. Both
                    // streams are set to null so the catch block does not close them a second
                    // time.
                    UploadStream.Close();
                    UploadStream.Dispose();
                    UploadStream = null;
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
                if (fileStream != null)
                {
                    fileStream.Close();
                    fileStream.Dispose();
                }
                if (UploadStream != null)
                {
                    UploadStream.Close();
                    UploadStream.Dispose();
                }
                if (Response != null)
                {
                    Response.Close();
                }
                return false;
            }
            return true;

        }

        /// <summary>
        /// FTP file upload asynchronous execution.
        /// </summary>
        /// <param name="UploadFilePath">Upload local file path list</param>
        /// <param name="FtpServer">Upload FTP server URL</param>
        /// <param name="UserName">User ID</param>
        /// <param name="Password">Password</param>
        /// <param name="PassiveMode">Passive flag</param>
        /// <param name="DirectryCheck">Whether to check the existence of the directory.</param>
        public void FtpUploadAsyncRun(List<string> UploadFilePath, string FtpServer, string UserName, string Password,
                                       bool PassiveMode, bool DirectryCheck)
        {
            // Runs on the thread-pool task started by FtpUpload, so the callback below is invoked
            // on that thread, not on the caller's. A WinForms handler has to marshal to the UI
            // thread before touching controls.
            bool bRet = FtpUpload(UploadFilePath, FtpServer, UserName, Password, PassiveMode, false, DirectryCheck);

            if (this.OnUploadFinished != null)
            {
                this.OnUploadFinished(bRet);
            }

            return;
        }



        /// <summary>
        /// DirectryCheckAndMake
        /// </summary>
        /// <param name="cred"></param>
        /// <param name="uri"></param>
        /// <returns></returns>
        private bool DirectryCheckAndMake(NetworkCredential cred, string uri)
        {
            // If the full path already lists, nothing needs to be created.
            if (DirectryExists(cred, uri))
            {
                return true;
            }

            var dirStartPos = uri.IndexOf("//") + 2;
            var slashPos = uri.IndexOf("/", dirStartPos);
            while (slashPos >= 0)
            {
                var parent = uri.Substring(0, slashPos + 1);
                if (DirectryExists(cred, parent) == false)
                {
                    // Stops at the first level that cannot be created; any levels already made are
                    // left in place.
                    if (DirectryMake(cred, parent) == false)
                    {
                        return false;
                    }
                }
                // Moves past the slash just handled so the next prefix is one directory deeper.
                dirStartPos = slashPos + 1;
                slashPos = uri.IndexOf("/", dirStartPos);
            }

            return true;
        }

        /// <summary>
        /// Returns TRUE if it exists.
        /// </summary>
        /// <returns>Returns TRUE if it exists.</returns>
        private bool DirectryExists(NetworkCredential cred, string uri)
        {
            WebResponse Response = null;

            WebRequest request = WebRequest.Create(uri);
            // Setting Proxy to null sends the listing straight to the server rather than through a
            // configured proxy.
            request.Proxy = null;
            request.Credentials = cred;
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory;    // NLST

            try
            {
                Response = request.GetResponse();
            }
            catch (WebException ex)
            {
                if (ex.Status == WebExceptionStatus.ProtocolError)
                {
                    // FTP reply 550 (file unavailable) is read as "directory does not exist". Any
                    // other failure is rethrown for the caller's catch block to handle.
                    if (((FtpWebResponse)ex.Response).StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
                    {
                        return false;
                    }
                }
                throw;
            }
            finally
            {
                // Closes the listing response on every path, including the false return and the
                // rethrow.
                if (Response != null)
                {
                    Response.Close();
                }
            }

            return true;
        }

        /// <summary>
        /// Returns true if directory creation succeeds.
        /// </summary>
        /// <returns>Returns true if directory creation succeeds.</returns>
        private bool DirectryMake(NetworkCredential cred, string uri)
        {
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(new Uri(uri));
                request.Credentials = cred;
                request.KeepAlive = false;
                // This request uses active mode regardless of the PassiveMode value given to
                // FtpUpload.
                request.UsePassive = false;
                request.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory;    // MKD    

                // GetResponse sends MKD and throws WebException if the server refuses; the empty
                // using block only disposes the response.
                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {

                }
            }
            catch (WebException)
            {
                // Any WebException counts as failure; other exception types propagate to the
                // caller.
                return false;
            }

            return true;

        }


        /// <summary>
        /// FTP file download.
        /// </summary>
        /// <param name="LocalDirPath">Local directory for saving the downloaded file.</param>
        /// <param name="DownloadFileName">Download file name (full path).</param>
        /// <param name="FtpServer">FTP server URL</param>
        /// <param name="UserName">User ID</param>
        /// <param name="Password">Password</param>
        /// <param name="PassiveMode">Passive flag</param>
        /// <param name="Async">Asycn flag</param>
        /// <returns>True is returned if successful; otherwise false is returned.</returns>
        public bool FtpDownload(string LocalDirPath, List<string> DownloadFileName, string FtpServer,
                                 string UserName, string Password, bool PassiveMode, bool Async)
        {
            // On the asynchronous path the method returns true immediately; the actual result is
            // passed later to OnDownloadFinished.
            if (Async == true)
            {
                var task = Task.Run(() =>
                {
                    FtpDownloadAsyncRun(LocalDirPath, DownloadFileName, FtpServer, UserName, Password, PassiveMode);
                });
                return true;
            }

            FtpWebResponse Response = null;
            Stream ReadStream = null;

            FileStream WriteStream = null;

            try
            {
                // FTP directory path 
                string remoteHostPath = FtpServer;
                // Adds a trailing slash so each list entry can be appended to the server URL.
                if (remoteHostPath.Substring(remoteHostPath.Length - 1).CompareTo("/") != 0)
                {
                    remoteHostPath += "/";
                }

                // local directory path 
                string localPath = LocalDirPath;
                // Adds a backslash so the file name can be appended: "C:\dl" becomes "C:\dl\".
                if (localPath.Substring(localPath.Length - 1).CompareTo("\\") != 0)
                {
                    localPath += "\\";
                }

                int nFiles = DownloadFileName.Count;
                for (int nLoop = 0; nLoop < nFiles; nLoop++)
                {
                    string strFileName = System.IO.Path.GetFileName(DownloadFileName[nLoop]);
                    FtpWebRequest DownloadRequest = (FtpWebRequest)System.Net.WebRequest.Create(new System.Uri(remoteHostPath + DownloadFileName[nLoop]));
                    DownloadRequest.Credentials = new NetworkCredential(UserName, Password);
                    DownloadRequest.Method = System.Net.WebRequestMethods.Ftp.DownloadFile;    // RETR
                    DownloadRequest.KeepAlive = false;
                    DownloadRequest.UseBinary = true;
                    DownloadRequest.UsePassive = PassiveMode;

                    // GetResponse sends RETR and throws WebException when the server returns an
                    // error reply; the catch turns that into false.
                    Response = (FtpWebResponse)DownloadRequest.GetResponse();
                    ReadStream = Response.GetResponseStream();

                    // FileMode.Create replaces any existing local file with the same name.
                    WriteStream = new FileStream(localPath + strFileName, FileMode.Create, FileAccess.Write);

                    if (WriteStream != null)
                    {
                        byte[] buffer = new byte[2097152];
                        while (true)
                        {
                            int readSize = ReadStream.Read(buffer, 0, buffer.Length);
                            if (readSize == 0)
                            {
                                break;
                            }
                            WriteStream.Write(buffer, 0, readSize);
                        }
                        WriteStream.Close();
                        WriteStream.Dispose();
                    }
                    WriteStream = null;
                    ReadStream.Close();
                    ReadStream.Dispose();
                    ReadStream = null;

                    // Writes the server's final status reply for this file to the console.
                    Console.WriteLine("{0}: {1}", Response.StatusCode, Response.StatusDescription);
                    Response.Close();
                    Response = null;
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
                if (WriteStream != null)
                {
                    WriteStream.Close();
                    WriteStream.Dispose();
                }
                if (ReadStream != null)
                {
                    ReadStream.Close();
                    ReadStream.Dispose();
                }
                if (Response != null)
                {
                    Response.Close();
                }
                return false;
            }
            return true;

        }

        /// <summary>
        /// FTP file download asynchronous execution.
        /// </summary>
        /// <param name="LocalDirPath">Local directory for saving the downloaded file.</param>
        /// <param name="DownloadFileName">Download file name (full path).</param>
        /// <param name="FtpServer">FTP server URL</param>
        /// <param name="UserName">User ID</param>
        /// <param name="Password">Password</param>
        /// <param name="PassiveMode">Passive flag</param>
        public void FtpDownloadAsyncRun(string LocalDirPath, List<string> DownloadFileName, string FtpServer,
                                       string UserName, string Password, bool PassiveMode)
        {
            // Runs on the task started by FtpDownload, so OnDownloadFinished is called on that
            // pool thread with the synchronous result.
            bool bRet = FtpDownload(LocalDirPath, DownloadFileName, FtpServer, UserName, Password, PassiveMode, false);

            if (this.OnDownloadFinished != null)
            {
                this.OnDownloadFinished(bRet);
            }

            return;
        }

    }
}

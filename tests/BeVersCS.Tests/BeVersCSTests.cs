/*
 * Exercises BeZip and BeFtp against a fresh temporary folder whose source tree has Japanese file
 * and folder names. Each test runs a call once synchronously and once with its finished handler,
 * then checks the restored or transferred text. Handler runs go through Wait, which blocks until
 * the handler reports. The FTP test starts a local pyftpdlib server through /usr/bin/python3 on a
 * free port and kills it when done.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using BeVersCS;
using Xunit;

public class BeVersCSTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so each test gets its own folder.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "bevers-" + Guid.NewGuid().ToString("N"));

    public BeVersCSTests()
    {
        Directory.CreateDirectory(Path.Combine(dir, "src", "サブ"));
        File.WriteAllText(Path.Combine(dir, "src", "ファイル.txt"), "日本語テキスト");
        File.WriteAllText(Path.Combine(dir, "src", "サブ", "b.txt"), "hello");
    }

    /// <summary>
    /// Only IOException is swallowed, so a folder that is still in use stays behind without failing
    /// the test.
    /// </summary>
    public void Dispose() { try { Directory.Delete(dir, true); } catch (IOException) { } }

    string P(params string[] parts) => Path.Combine(dir, Path.Combine(parts));

    /// <summary>
    /// The callback handed to start stores the reported result and signals the event. The test
    /// fails if nothing is reported within 30 seconds; otherwise the reported value is returned.
    /// </summary>
    static bool Wait(Action<Action<bool>> start)
    {
        bool result = false;
        var done = new ManualResetEvent(false);
        start(ok => { result = ok; done.Set(); });
        Assert.True(done.WaitOne(30000));
        return result;
    }

    [Fact]
    public void ZipBackupAndRestoreKeepJapaneseNamesSyncAndAsync()
    {
        var zip = new BeZip();
        Assert.True(zip.ZipCompression(P("src"), P("a.zip"), 0, false, false));
        // The handler is assigned before the call so that it is in place when the run reports.
        Assert.True(Wait(cb => { zip.OnDecompressionFinished = ok => cb(ok); zip.ZipDecompression(P("a.zip"), P("out"), true); }));
        Assert.Equal("日本語テキスト", File.ReadAllText(P("out", "ファイル.txt")));
        Assert.Equal("hello", File.ReadAllText(P("out", "サブ", "b.txt")));

        Assert.True(Wait(cb => { zip.OnCompressionFinished = ok => cb(ok); zip.ZipCompression(P("src"), P("b.zip"), 1, true, true); }));
        // The second archive has the source folder's own name as its top entry, so files come back
        // under out2/src.
        Assert.True(zip.ZipDecompression(P("b.zip"), P("out2"), false));
        Assert.True(File.Exists(P("out2", "src", "ファイル.txt")));

        // A missing archive gives false, not an exception.
        Assert.False(zip.ZipDecompression(P("missing.zip"), P("out3"), false));
    }

    [Fact]
    public void GzipOfAFileAndOfAFolder()
    {
        var zip = new BeZip();
        // A single file with a .gz target restores to the same text.
        Assert.True(zip.ZipCompression(P("src", "ファイル.txt"), P("one.gz"), 0, false, false));
        Assert.True(zip.ZipDecompression(P("one.gz"), P("one.txt"), false));
        Assert.Equal("日本語テキスト", File.ReadAllText(P("one.txt")));

        // A folder is zipped to a work file, gzipped, and the work file removed; the restore gives the zip back.
        Assert.True(zip.ZipCompression(P("src"), P("folder.gz"), 0, false, false));
        Assert.False(File.Exists(P("src.zipwork")));
        // The gzip restore yields the zip, which needs a second extraction.
        Assert.True(zip.ZipDecompression(P("folder.gz"), P("folder.zip"), false));
        Assert.True(zip.ZipDecompression(P("folder.zip"), P("restored"), false));
        Assert.Equal("hello", File.ReadAllText(P("restored", "サブ", "b.txt")));
    }

    [Fact]
    public void FtpUploadIntoNewFolderAndDownload()
    {
        Directory.CreateDirectory(P("ftproot"));
        // Binding to port 0 makes the OS pick a free port, which is released again for the server
        // to take.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        using (var server = Process.Start(new ProcessStartInfo("/usr/bin/python3",
            $"-m pyftpdlib -i 127.0.0.1 -p {port} -w -u user -P pass -d \"{P("ftproot")}\"") { UseShellExecute = false, RedirectStandardError = true }))
        {
            server.ErrorDataReceived += (s, e) => { };
            // Standard error is read and discarded so that the server never blocks on a full pipe.
            server.BeginErrorReadLine();
            try
            {
                // Polls up to 50 times at 100 ms until the server accepts connections.
                for (int i = 0; i < 50 && !Listening(port); i++) Thread.Sleep(100);
                string url = $"ftp://127.0.0.1:{port}/a/b";
                var ftp = new BeFtp();
                var files = new List<string> { P("src", "ファイル.txt"), P("src", "サブ", "b.txt") };
                // Folders a and b do not exist yet, and the file check below shows that the upload
                // created them.
                Assert.True(ftp.FtpUpload(files, url, "user", "pass", true, false, true));
                Assert.Equal("hello", File.ReadAllText(P("ftproot", "a", "b", "b.txt")));
                // A missing local file makes the upload fail, and the b.txt already on the server
                // stays as it was.
                Assert.False(ftp.FtpUpload(new List<string> { P("nothere", "b.txt") }, url, "user", "pass", true, false, true));
                Assert.Equal("hello", File.ReadAllText(P("ftproot", "a", "b", "b.txt")));

                Directory.CreateDirectory(P("dl"));
                Assert.True(ftp.FtpDownload(P("dl"), new List<string> { "ファイル.txt" }, url, "user", "pass", true, false));
                Assert.Equal("日本語テキスト", File.ReadAllText(P("dl", "ファイル.txt")));
                Assert.True(Wait(cb => { ftp.OnDownloadFinished = ok => cb(ok); ftp.FtpDownload(P("dl"), new List<string> { "b.txt" }, url, "user", "pass", true, true); }));
                Assert.Equal("hello", File.ReadAllText(P("dl", "b.txt")));
                Assert.True(Wait(cb => { ftp.OnUploadFinished = ok => cb(ok); ftp.FtpUpload(new List<string> { P("src", "サブ", "b.txt") }, url + "/c", "user", "pass", true, true, true); }));
                Assert.True(File.Exists(P("ftproot", "a", "b", "c", "b.txt")));

                // A wrong password, an absent remote file and a wrong-password upload each give
                // false.
                Assert.False(ftp.FtpDownload(P("dl"), new List<string> { "b.txt" }, url, "user", "wrong", true, false));
                Assert.False(ftp.FtpDownload(P("dl"), new List<string> { "nothere.txt" }, url, "user", "pass", true, false));
                Assert.False(ftp.FtpUpload(files, $"ftp://127.0.0.1:{port}/c", "user", "wrong", true, false, true));
            }
            finally { server.Kill(); }
        }
    }

    static bool Listening(int port)
    {
        // A refused connection means the server is not listening yet.
        try { using (var c = new TcpClient("127.0.0.1", port)) return true; }
        catch (SocketException) { return false; }
    }
}

/*
 * Runs one BeZip or BeFtp operation picked by the first argument and turns its outcome into the
 * exit code. The async flag may appear anywhere, in either spelling, and is removed before any
 * position is read. Each operation reports through a finished callback that stores the result and
 * sets an event. In async mode Main waits on that event; otherwise it uses the value the start
 * call returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BeVersCS;

// The caller's part for BeVersCS: backup/restore with BeZip, upload/download with BeFtp.
//   zip <folder|file> <archive.zip|.gz> [async]      unzip <archive> <folder|file> [async]
//   upload <ftp-url> <user> <password> <file>... [--async]
//   download <ftp-url> <user> <password> <local-folder> <name>... [--async]
static class Program
{
    static int Main(string[] args)
    {
        // Filtering the flag out keeps positions aligned, e.g. "zip dir out.zip async" becomes
        // zip, dir, out.zip.
        bool async = args.Contains("async") || args.Contains("--async");
        var commandArgs = args.Where(x => x != "async" && x != "--async").ToArray();
        // The event starts unset, and the callback writes result before Set, so the value read
        // after WaitOne is the reported one.
        var done = new ManualResetEvent(false);
        bool result = false;
        Action<bool> finished = ok => { result = ok; done.Set(); };
        bool started;
        switch (commandArgs.Length > 0 ? commandArgs[0] : "")
        {
            case "zip":
                var zip = new BeZip { OnCompressionFinished = ok => finished(ok) };
                started = zip.ZipCompression(commandArgs[1], commandArgs[2], 0, false, async);
                break;
            case "unzip":
                var unzip = new BeZip { OnDecompressionFinished = ok => finished(ok) };
                started = unzip.ZipDecompression(commandArgs[1], commandArgs[2], async);
                break;
            case "upload":
                var up = new BeFtp { OnUploadFinished = ok => finished(ok) };
                started = up.FtpUpload(new List<string>(commandArgs.Skip(4)), commandArgs[1], commandArgs[2], commandArgs[3], true, async, true);
                break;
            case "download":
                var down = new BeFtp { OnDownloadFinished = ok => finished(ok) };
                started = down.FtpDownload(commandArgs[4], new List<string>(commandArgs.Skip(5)), commandArgs[1], commandArgs[2], commandArgs[3], true, async);
                break;
            default:
                Console.Error.WriteLine("usage: zip|unzip|upload|download ... (see Program.cs)");
                return 2;
        }
        // A start that returns false skips the wait and exits with 1 from the returned value.
        if (async && started)
        {
            done.WaitOne();
            Console.WriteLine("callback: " + result);
            return result ? 0 : 1;
        }
        Console.WriteLine("result: " + started);
        return started ? 0 : 1;
    }
}

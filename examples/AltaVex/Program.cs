/*
 * Command-line driver that exercises the licence client, the seat-picking dialog, the Shift-JIS
 * file helpers and the RSA helpers, and prints each result to the console. Main picks a command
 * from the first argument. It starts a local service host only for the licence and activate
 * commands, and closes it in a finally block. Each command returns its own exit code.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Text;
using System.Windows.Forms;
using AltaVex;
using AltaVex.ServiceReference1;
using LicenceServerStandIn;

// The caller's part for AltaVex. The licence commands start the refusing licence-server stand-in on the address in
// App.config (add "noserver" to leave it off); GetPCInfo answers through the WMI stand-in.
//   licence [noserver]                    every ConnectClass call, with the code's answers
//   activate <file> [noserver]            Activate and CheckActivate with this PC's info; tells whether <file> exists
//   seats <appId> [usershow] <lineup,option,licenceID,used,count[,user]>...   the seat dialog; prints the pick
//   sjis <file> <line>...                 Shift-JIS file, binary, clone, FindSearchEX and path helpers
//   rsa <text>                            RSA key pair, encrypt, decrypt
static class Program
{
    const int AppId = (int)ConnectClass.APP_ID.ASSISTZ;

    /// <summary>
    /// Looks up the non-public nested LS_RESULT enum by reflection, so result codes print as
    /// "number name". A number with no member prints with an empty name.
    /// </summary>
    static string Code(int n)
    {
        var names = typeof(ConnectClass).GetNestedType("LS_RESULT", System.Reflection.BindingFlags.NonPublic);
        return n + " " + Enum.GetName(names, n);
    }

    /// <summary>
    /// Needed for the Windows Forms dialog that Seats opens with ShowDialog.
    /// </summary>
    [STAThread]
    static int Main(string[] args)
    {
        // UTF-8 without a byte-order mark, so Japanese text such as lineup names and Shift-JIS
        // round-trip output prints readably.
        Console.OutputEncoding = new UTF8Encoding(false);
        string cmd = args.Length > 0 ? args[0] : "";
        // The host runs only for licence and activate, and only when no argument is "noserver".
        // The finally block closes it even if a command throws.
        ServiceHost server = (cmd == "licence" || cmd == "activate") && !args.Contains("noserver") ? RefusingLicenceServer.Start() : null;
        try
        {
            switch (cmd)
            {
                case "licence": Licence(); return 0;
                case "activate": return Activate(args[1]);
                case "seats": return Seats(args.Skip(1).ToArray());
                case "sjis": return Sjis(args[1], args.Skip(2).ToList());
                case "rsa": return Rsa(args[1]);
            }
            Console.Error.WriteLine("usage: licence|activate|seats|sjis|rsa ... (see Program.cs)");
            return 2;
        }
        finally
        {
            if (server != null) server.Close();
        }
    }

    static void Licence()
    {
        var cc = new ConnectClass();
        Uri uri = new ChannelFactory<IService1>("wsHttpBinding_IService").Endpoint.Address.Uri;
        string root = uri.GetLeftPart(UriPartial.Authority) + "/";
        int lineup = -1, option = 0, y = 0, m = 0, d = 0;
        string[] ids = null, users = null, lineups = null;
        Console.WriteLine("IsConstructSuccess: " + cc.IsConstructSuccess());
        Console.WriteLine("Login: " + Code(cc.Login(AppId, "user", "password", ref lineup, ref option)));
        Console.WriteLine("Login2 " + root + ": " + Code(cc.Login2(root, AppId, "user", "password", 0, ref lineup, ref option)));
        Console.WriteLine("lineup, option: " + lineup + ", " + option);
        Console.WriteLine("CheckConnect: " + cc.CheckConnect());
        Console.WriteLine("CheckConnectEx: " + Code(cc.CheckConnectEx()));
        Console.WriteLine("ReLogin: " + cc.ReLogin("user", "password"));
        Console.WriteLine("ReLoginEx: " + Code(cc.ReLoginEx("user", "password")));
        Console.WriteLine("GetLimitedDate: " + Code(cc.GetLimitedDate(ref y, ref m, ref d)) + " " + y + "/" + m + "/" + d);
        Console.WriteLine("GetActiveUserList: " + cc.GetActiveUserList(AppId, ref ids, ref users, ref lineups));
        Console.WriteLine("DisconnectLicenceUser: " + Code(cc.DisconnectLicenceUser(AppId)));
        // Logoff comes last, after every call that needs the logged-in session.
        cc.Logoff();
        Console.WriteLine("Logoff: done");
    }

    static int Activate(string file)
    {
        var cc = new ConnectClass();
        string[] info = null;
        cc.GetPCInfo(ref info);
        Console.WriteLine("IsVirtualPC: " + cc.IsVirtualPC());
        Console.WriteLine("GetPCInfo:\n  " + string.Join("\n  ", info));
        // The PC info fields are joined with tabs into the hardware string that Activate and
        // CheckActivate both receive.
        string hw = string.Join("\t", info);
        int unit = 0;
        int a = cc.Activate(AppId, "user", "password", hw, file, ref unit);
        Console.WriteLine("Activate: " + a + ", unit " + unit + ", file exists: " + File.Exists(file));
        int c = cc.CheckActivate(AppId, "user", "password", hw, file);
        Console.WriteLine("CheckActivate: " + c + ", file exists: " + File.Exists(file));
        // Exit code is 1 when either call returned 0, and 0 otherwise.
        return a == 0 || c == 0 ? 1 : 0;
    }

    static int Seats(string[] a)
    {
        int appId = int.Parse(a[0]);
        bool userShow = a.Contains("usershow");
        // Each remaining argument is one seat row split on commas. Example: "3,0,L1,1,5" means
        // lineup 3, option 0, licence L1, 1 used, 5 in total.
        var rows = a.Skip(1).Where(x => x != "usershow").Select(x => x.Split(',')).ToArray();
        var form = new SelLineupForm(appId);
        if (userShow)
        {
            // As ConnectClass.GetLineup fills it: parallel arrays, user names shown beside the counts.
            form.setUserShowTooMode(true);
            // Parallel arrays in the order lineup, option, used (r[3]), count (r[4]), user (empty
            // when the sixth field is missing), then licence ID (r[2]).
            form.SetLineup(rows.Length, rows.Select(r => int.Parse(r[0])).ToArray(), rows.Select(r => int.Parse(r[1])).ToArray(),
                rows.Select(r => int.Parse(r[3])).ToArray(), rows.Select(r => int.Parse(r[4])).ToArray(),
                rows.Select(r => r.Length > 5 ? r[5] : string.Empty).ToArray(), rows.Select(r => r[2]).ToArray(), null);
        }
        else
        {
            // As ConnectClass.LicenceActivation fills it: one LicenceClass a seat.
            form.SetLineup(rows.Select(r => new LicenceClass { LineupID = int.Parse(r[0]), OptionFlag = int.Parse(r[1]),
                LicenceID = r[2], UseCount = int.Parse(r[3]), Count = int.Parse(r[4]) }).ToList());
        }
        DialogResult result = form.ShowDialog();
        // On OK, the picked index is used as a row index into the arguments to print that row's
        // licence ID.
        Console.WriteLine("dialog: " + result + ", SelectLineup: " + form.SelectLineup
            + (result == DialogResult.OK ? ", licence " + rows[form.SelectLineup][2] : ""));
        return result == DialogResult.OK ? 0 : 1;
    }

    static int Sjis(string file, List<string> lines)
    {
        // Each line gets CRLF appended before saving, so the round-trip check below compares
        // against the same CRLF-terminated text.
        csSZlib.SaveTextFileAll(file, lines.Select(l => l + "\r\n").ToList());
        byte[] raw = csSZlib.LoadBinaryAll(file);
        // Shows the total byte count and the first eight bytes in hex, to check the file's
        // encoding.
        Console.WriteLine("Shift-JIS bytes: " + raw.Length + " (" + BitConverter.ToString(raw.Take(8).ToArray()) + " ...)");
        var text = new StringBuilder();
        csSZlib.LoadTextFileAll(file, ref text);
        Console.WriteLine("LoadTextFileAll: " + text.ToString().Replace("\r\n", " | "));
        Console.WriteLine("LoadTextFileAllToArray after \"" + lines[0] + "\": " + string.Join(" | ", csSZlib.LoadTextFileAllToArray(file, lines[0])));
        Console.WriteLine("round trip: " + (text.ToString() == string.Concat(lines.Select(l => l + "\r\n"))));
        byte[] copy = null;
        csSZlib.SendFile(file + ".copy", raw);
        csSZlib.RequestReceiveFile(file + ".copy", ref copy);
        Console.WriteLine("SendFile/RequestReceiveFile: " + copy.SequenceEqual(raw));
        var clone = (List<string>)csSZlib.DeepClone(lines);
        Console.WriteLine("DeepClone: " + (clone != lines && clone.SequenceEqual(lines)));
        string joined = string.Join(",", lines);
        // Runs to lines.Count inclusive, one field index past the last field, to show what the
        // helpers return beyond the end.
        for (int i = 0; i <= lines.Count; i++)
            Console.WriteLine("FindSearchEX(" + i + "): \"" + csSZlib.FindSearchEX(joined, ',', i) + "\"  toEnd: \"" + csSZlib.FindSearchEXtoEnd(joined, ',', i) + "\"");
        for (int mode = 0; mode <= 5; mode++)
            Console.WriteLine("FileCutter(" + mode + "): \"" + csSZlib.FileCutter(file, mode) + "\"");
        // Exit code 0 only when the text read back equals the written lines with their CRLFs.
        return text.ToString() == string.Concat(lines.Select(l => l + "\r\n")) ? 0 : 1;
    }

    static int Rsa(string text)
    {
        string pub = null, pri = null;
        Console.WriteLine("EncryptFilerPrepareRSA: " + csZiplib2013.EncryptFilerPrepareRSA());
        Console.WriteLine("EncryptFilerPrepareRSAGetKey: " + csZiplib2013.EncryptFilerPrepareRSAGetKey(ref pub, ref pri));
        // Prints only the first 60 characters, so the key string must be at least that long.
        Console.WriteLine("public key: " + pub.Substring(0, 60) + "...");
        string sealedText = csZiplib2013.EncryptDataRSA(text, pub);
        Console.WriteLine("EncryptDataRSA: " + sealedText);
        string plain = csZiplib2013.DecryptDataRSA(sealedText, pri);
        Console.WriteLine("DecryptDataRSA: " + plain);
        // Exit code 0 only when decryption gives back the original text.
        return plain == text ? 0 : 1;
    }
}

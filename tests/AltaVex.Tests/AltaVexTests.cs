using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using AltaVex;
using AltaVex.ServiceReference1;
using LicenceServerStandIn;
using Xunit;

public class AltaVexTests : IDisposable
{
    const int AppId = (int)ConnectClass.APP_ID.ASSISTZ;
    /// <summary>
    /// A new Guid for each instance keeps parallel or repeated runs from sharing files.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "altavex-" + Guid.NewGuid().ToString("N"));

    public AltaVexTests() { Directory.CreateDirectory(dir); }

    public void Dispose() { Directory.Delete(dir, true); }

    [Fact]
    public void LicenceCallsAreRefusedByTheServerAndAnswerNoServerWithoutOne()
    {
        var cc = new ConnectClass();
        int lineup = -1, option = 0, y = 0, m = 0, d = 0;
        string[] ids = null, users = null, lineups = null;
        var server = RefusingLicenceServer.Start();
        try
        {
            Assert.Equal(-2, cc.Login(AppId, "user", "password", ref lineup, ref option));  // ERROR_SESSIN_OVER
            Assert.Equal(-2, cc.Login2("net.tcp://127.0.0.1:8732/", AppId, "user", "password", 0, ref lineup, ref option));
            // A refused login leaves the lineup argument at its starting value of -1.
            Assert.Equal(-1, lineup);
            Assert.False(cc.CheckConnect());
            Assert.Equal(-11, cc.CheckConnectEx());  // ERROR_NO_SESSION: the refusal closed the session
            Assert.False(cc.ReLogin("user", "password"));
            Assert.Equal(-2, cc.ReLoginEx("user", "password"));
            Assert.Equal(-1, cc.GetLimitedDate(ref y, ref m, ref d));
            Assert.False(cc.GetActiveUserList(AppId, ref ids, ref users, ref lineups));
            Assert.Equal(-11, cc.DisconnectLicenceUser(AppId));
            cc.Logoff();
        }
        finally { server.Close(); }

        // After server.Close nothing listens, so the same call now gives -1 rather than the -2 of
        // a refusal. The order of the two blocks is what tells these two codes apart.
        Assert.Equal(-1, cc.Login(AppId, "user", "password", ref lineup, ref option));  // ERROR_NO_SERVER
        Assert.Equal(-1, cc.ReLoginEx("user", "password"));
        // With no server running, CheckConnectEx still reports that there is no session.
        Assert.Equal(-11, cc.CheckConnectEx());
    }

    [Fact]
    public void ActivationIsRefusedAndLeavesNoFile()
    {
        var cc = new ConnectClass();
        string[] info = null;
        // The entries of info are joined with tabs below to form the PC-info string that Activate
        // and CheckActivate take.
        cc.GetPCInfo(ref info);
        string file = Path.Combine(dir, "licence.act");
        int unit = 0;
        var server = RefusingLicenceServer.Start();
        try
        {
            Assert.Equal(-8, cc.Activate(AppId, "user", "password", string.Join("\t", info), file, ref unit));
            Assert.Equal(-8, cc.CheckActivate(AppId, "user", "password", string.Join("\t", info), file));
            Assert.False(File.Exists(file));
        }
        finally { server.Close(); }
        // With the server closed and empty PC info, -6 is expected, and no activation file may
        // appear.
        Assert.Equal(-6, cc.Activate(AppId, "user", "password", "", file, ref unit));
        Assert.False(File.Exists(file));
    }

    [Fact]
    public void AnswersAndBinaryBlocksAreFoundByTheCountsOfEarlierRequests()
    {
        // The expected values trace like this: request 0 counts 2 answers ("a", "b"), so request
        // 1's answer starts at index 0+2=2, which is "1,3". Read as offset 1 and length 3, it
        // selects bytes 8, 7, 6 from m_ByteData. Request 2 has no answer and gives "".
        var param = new CompositeType
        {
            m_OperationRequest = new[] { "SUCCESS,2", "SUCCESS,1" },
            m_ResponseAnswers = new[] { "a", "b", "1,3" },
            m_ByteData = new byte[] { 9, 8, 7, 6, 5 },
        };
        Assert.Equal("a", ConnectClass.GetResponeAnswerFromRequests(param, 0));
        Assert.Equal("1,3", ConnectClass.GetResponeAnswerFromRequests(param, 1));
        Assert.Equal("", ConnectClass.GetResponeAnswerFromRequests(param, 2));
        Assert.Equal(new byte[] { 8, 7, 6 }, ConnectClass.GetBinaryDataFromRequests(param, 1, 0));
        param.m_ResponseAnswers = new[] { "a" };
        // With only one answer left, index 2 is out of range, so no block is returned.
        Assert.Null(ConnectClass.GetBinaryDataFromRequests(param, 1, 0));
    }

    /// <summary>
    /// ShowDialog blocks in its own message loop. The row selection and the button click are
    /// therefore queued with BeginInvoke from Shown, and they run once the dialog is up. Row -1
    /// presses Cancel instead of OK. The form is returned so the test can inspect its list
    /// afterwards.
    /// </summary>
    static (DialogResult, int, SelLineupForm) Pick(SelLineupForm form, int row)
    {
        form.Shown += (s, e) => form.BeginInvoke((Action)(() =>
        {
            var list = (ListView)form.Controls["listView1"];
            if (row >= 0) list.Items[row].Selected = true;
            ((Button)form.Controls[row >= 0 ? "btnOK" : "btnCancel"]).PerformClick();
        }));
        return (form.ShowDialog(), form.SelectLineup, form);
    }

    [Fact]
    public void SeatDialogReturnsThePickedSeatAlsoInShowUserMode()
    {
        var seats = new List<LicenceClass>
        {
            new LicenceClass { LicenceID = "L-1", LineupID = 1, OptionFlag = 5, UseCount = 3, Count = 5 },
            new LicenceClass { LicenceID = "L-2", LineupID = 3, OptionFlag = 0, UseCount = 1, Count = 1 },
        };
        var plain = new SelLineupForm(AppId);
        plain.SetLineup(seats);
        var (result, picked, form) = Pick(plain, 1);
        Assert.Equal(DialogResult.OK, result);
        Assert.Equal(1, picked);
        var list = (ListView)form.Controls["listView1"];
        Assert.Equal("STANDARD <開発版> [土量]", list.Items[0].Text);
        // The second seat has Count 1 and UseCount 1, so it shows 0 remaining with (1/1).
        Assert.Equal("残り 0 (1/1)", list.Items[1].SubItems[1].Text);

        var users = new SelLineupForm((int)ConnectClass.APP_ID.ASSIST7);
        // In this mode each row gains a third column with the user or terminal name, which is
        // checked on the second row below.
        users.setUserShowTooMode(true);
        users.SetLineup(2, new[] { 2, 4 }, new[] { 3, 16 }, new[] { 1, 0 }, new[] { 2, 0 }, new[] { "", "山田の端末" }, new[] { "L-3", "L-4" }, null);
        (result, picked, form) = Pick(users, 1);
        Assert.Equal(DialogResult.OK, result);
        Assert.Equal(1, picked);
        list = (ListView)form.Controls["listView1"];
        Assert.Equal(new[] { "森林版[林地台帳]", "残り 0 (0/0)", "山田の端末" }, list.Items[1].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(x => x.Text));
        Assert.True(list.Columns.Cast<ColumnHeader>().Sum(c => c.Width) <= list.ClientRectangle.Width);  // the user column is in view
    }

    [Fact]
    public void SeatDialogTakesTheExpiredEditionAndCancelGivesNoSeat()
    {
        // ASSIST7's lineup 0 (the expired restricted edition) is accepted without a licence ID; Cancel gives no seat.
        var expired = new SelLineupForm((int)ConnectClass.APP_ID.ASSIST7);
        expired.SetLineup(1, new[] { 0 }, new[] { 0 }, new[] { 0 }, new[] { 1 }, new[] { "" }, new[] { "" }, new[] { 1 });
        var (result, picked, form) = Pick(expired, 0);
        Assert.Equal(DialogResult.OK, result);
        Assert.Equal("期限切れ制限版(Rascal)（期限切れ制限版）", ((ListView)form.Controls["listView1"]).Items[0].Text);
        var cancelled = new SelLineupForm(AppId);
        cancelled.SetLineup(new List<LicenceClass> { new LicenceClass { LicenceID = "L-1", LineupID = 1 } });
        (result, picked, form) = Pick(cancelled, -1);
        Assert.Equal(DialogResult.Cancel, result);
        Assert.Equal(-1, picked);
    }

    [Fact]
    public void JapaneseRoundTripsThroughAShiftJisFile()
    {
        string file = Path.Combine(dir, "帳票.txt");
        // Each line carries its own CRLF. Half-width katakana and the circled digit need code page
        // 932 rather than plain Shift-JIS ASCII.
        var lines = new List<string> { "[開始]\r\n", "森林簿,林班12\r\n", "ｶﾅと漢字①\r\n" };
        Assert.True(csSZlib.SaveTextFileAll(file, lines));
        // The file must hold exactly the code page 932 bytes of the joined lines, with no
        // byte-order mark and no added line breaks.
        Assert.Equal(Encoding.GetEncoding(932).GetBytes(string.Concat(lines)), csSZlib.LoadBinaryAll(file));
        var text = new StringBuilder();
        Assert.True(csSZlib.LoadTextFileAll(file, ref text));
        Assert.Equal(string.Concat(lines), text.ToString());
        // The marker line is skipped. The last CRLF leaves a trailing empty element.
        Assert.Equal(new[] { "森林簿,林班12", "ｶﾅと漢字①", "" }, csSZlib.LoadTextFileAllToArray(file, "[開始]"));
        // Without a marker, all 3 lines plus the trailing empty element come back, which makes 4.
        Assert.Equal(3, csSZlib.LoadTextFileAllToArray(file, null).Length - 1);

        byte[] copy = null;
        Assert.True(csSZlib.SendFile(file + ".copy", csSZlib.LoadBinaryAll(file)));
        Assert.True(csSZlib.RequestReceiveFile(file + ".copy", ref copy));
        // In code page 932 the last line takes 12 bytes: 1+1 for the two katakana, 2 each for the
        // four double-byte characters, and 2 for CRLF.
        Assert.Equal("ｶﾅと漢字①\r\n", csSZlib.ShiftJisMemoryToUnicode(copy.Skip(copy.Length - 12).ToArray()));
        var clone = (List<string>)csSZlib.DeepClone(lines);
        Assert.NotSame(lines, clone);
        Assert.Equal(lines, clone);

        // Missing files give false or null rather than an exception.
        Assert.False(csSZlib.LoadTextFileAll(file + ".none", ref text));
        Assert.Null(csSZlib.LoadBinaryAll(file + ".none"));
        Assert.Null(csSZlib.LoadTextFileAllToArray(file + ".none", null));
        Assert.False(csSZlib.RequestReceiveFile(file + ".none", ref copy));
    }

    [Fact]
    public void FieldsAndPathPartsAreCutOut()
    {
        // Fields are counted from 0. An empty field and a field past the end both give "".
        Assert.Equal("林班12", csSZlib.FindSearchEX("森林簿,林班12,,小班", ',', 1));
        Assert.Equal("", csSZlib.FindSearchEX("森林簿,林班12,,小班", ',', 2));
        Assert.Equal("", csSZlib.FindSearchEX("森林簿,林班12", ',', 5));
        // This returns everything from field 1 to the end, later separators included.
        Assert.Equal("林班12,,小班", csSZlib.FindSearchEXtoEnd("森林簿,林班12,,小班", ',', 1));
        string path = @"c:\データ\帳票.v1.txt";
        // Only the last extension is cut, so ".v1" stays part of the name.
        Assert.Equal("帳票.v1", csSZlib.FileCutter(path, csSZlib.FCCUT3_FILEONLY));
        Assert.Equal(".txt", csSZlib.FileCutter(path, csSZlib.FCCUT3_EXTONLY));
        Assert.Equal("帳票.v1.txt", csSZlib.FileCutter(path, csSZlib.FCCUT3_FILEEXT));
        Assert.Equal(@"c:\データ\帳票.v1", csSZlib.FileCutter(path, csSZlib.FCCUT3_CUTEXT));
        // A path with forward slashes still comes back ending in a backslash. A bare file name has
        // no path, so it gives "".
        Assert.Equal("/tmp/x\\", csSZlib.FileCutter("/tmp/x/a.txt", csSZlib.FCCUT3_PATHONLY));
        Assert.Equal("", csSZlib.FileCutter("a.txt", csSZlib.FCCUT3_PATHONLY));
    }

    [Fact]
    public void RsaKeyPairEncryptsAndDecrypts()
    {
        string pub = null, pri = null, pub2 = null, pri2 = null;
        // Each call makes a new key pair, which GetKey then hands out as text.
        Assert.True(csZiplib2013.EncryptFilerPrepareRSA());
        Assert.True(csZiplib2013.EncryptFilerPrepareRSAGetKey(ref pub, ref pri));
        string sealedText = csZiplib2013.EncryptDataRSA("ログイン,2024/05/01 12:00:00", pub);
        Assert.Equal("ログイン,2024/05/01 12:00:00", csZiplib2013.DecryptDataRSA(sealedText, pri));
        Assert.True(csZiplib2013.EncryptFilerPrepareRSA());
        csZiplib2013.EncryptFilerPrepareRSAGetKey(ref pub2, ref pri2);
        Assert.NotEqual(pub, pub2);
        // Text sealed with the first public key must not come back readable with the second pair's
        // private key.
        Assert.NotEqual("ログイン,2024/05/01 12:00:00", csZiplib2013.DecryptDataRSA(sealedText, pri2));
        // Empty input gives null rather than an exception.
        Assert.Null(csZiplib2013.DecryptDataRSA("", pri));
        Assert.Null(csZiplib2013.EncryptDataRSA(new string('x', 200), pub));  // longer than one RSA block
    }
}

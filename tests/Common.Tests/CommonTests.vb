Imports Common

' The SQL jobs run the example against the SQL Server stand-in that test.sh starts (stubs/SqlServer/start.sh).
Public Class CommonTests

    ''' <summary>
    ''' The example executable is looked for in the test binaries' folder.
    ''' </summary>
    Private Shared ReadOnly binDir As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function RunExample(ByVal dir As String, ByVal ParamArray args() As String) As String
        ' Each argument is wrapped in quotes so that spaces survive. The executable runs under
        ' mono with the given working directory.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(dir, "Common.Example.exe") & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = dir}
        Using p As Process = Process.Start(info)
            ' Reading all output before WaitForExit means a full pipe cannot stall the child
            ' process.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A nonzero exit code fails the test, with the output as the message.
            Assert.True(p.ExitCode = 0, output)
            ' Line endings are normalized so the expected text can use vbLf only.
            Return output.Replace(vbCrLf, vbLf)
        End Using
    End Function

    <Fact>
    Public Sub SqlRunsInTransactionsProceduresAndFailsOnABadStatement()
        ' A name with an apostrophe checks that parameters carry quotes unchanged. Expected: 2
        ' committed, 2 deleted, then 0 left inside the transaction, 2 after rollback, and the
        ' procedure's row as id 3, the only name starting with "p".
        Dim output As String = RunExample(binDir, "sql", "Alice", "O'Brien")
        ' Only the text before "error " is compared exactly, because the error message comes last.
        Assert.Equal(
            "committed: 2" & vbLf & "deleted in transaction: 2" & vbLf & "left in transaction: 0" & vbLf & "after rollback: 2" & vbLf &
            "filled: 3" & vbLf & "  1 Alice" & vbLf & "  2 O'Brien" & vbLf & "  3 procedure" & vbLf & "read: procedure" & vbLf &
            "has_member(Alice): True" & vbLf & "has_member(nobody): False" & vbLf,
            output.Substring(0, output.IndexOf("error ")))
        ' The bad statement must surface as SqlException number 208.
        Assert.Contains("error 208: relation ""no_such_table"" does not exist", output)
    End Sub

    <Fact>
    Public Sub CredentialsMoveIntoEncryptedSettingsAndStillConnect()
        ' A private copy is used because encrypt rewrites the config next to the executable.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "common-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each name As String In {"Common.Example.exe", "Common.Example.exe.config", "Common.dll"}
            File.Copy(Path.Combine(binDir, name), Path.Combine(dir, name))
        Next
        Dim saved As String = RunExample(dir, "encrypt", "sa", "StandIn-Pass1")
        ' After encrypt, the saved connection string no longer contains the user id or password.
        Assert.StartsWith("DBConnectionString = Data Source=127.0.0.1;Connect Timeout=5" & vbLf, saved)
        Dim config As String = File.ReadAllText(Path.Combine(dir, "Common.Example.exe.config"))
        Assert.DoesNotContain("StandIn-Pass1", config)
        ' The password is stored as Base64 of at least 12 characters instead of in clear text.
        Assert.Matches("key=""DBConnectionStringPW"" value=""[A-Za-z0-9+/=]{12,}""", config)
        ' connect must rebuild the full string with the pair appended and log in as that user.
        Assert.Equal("Data Source=127.0.0.1;Connect Timeout=5;User ID=sa;password=StandIn-Pass1" & vbLf & "logged in as sa" & vbLf,
                     RunExample(dir, "connect"))
        ' A pair that does not match what is asked for stays, and nothing is saved.
        RunExample(dir, "encrypt", "other", "x")
        ' The whole config text must be unchanged after the pair that does not match.
        Assert.Equal(config, File.ReadAllText(Path.Combine(dir, "Common.Example.exe.config")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub DataSourceThatAnswersAndOneThatDoesNot()
        Assert.True(SqlAccess.chkDataSource("Data Source=127.0.0.1;User ID=sa"))
        ' A protocol prefix, an instance name or a port is not part of the host that is pinged.
        Assert.True(SqlAccess.chkDataSource("Data Source=tcp:localhost\SQLEXPRESS,1433;User ID=sa"))
        ' The reserved .invalid domain never resolves, so this must report False.
        Assert.False(SqlAccess.chkDataSource("Data Source=nosuchhost.invalid;User ID=sa"))
    End Sub

    <Fact>
    Public Sub IniFileKeepsSectionsAndOverwritesKeys()
        Dim ini As String = Path.GetTempFileName()
        ' Starting file: FrmA has one key followed by a blank line, and FrmB has one key.
        File.WriteAllText(ini, "[FrmA]" & vbLf & "Other=1" & vbLf & vbLf & "[FrmB]" & vbLf & "SaveDefaultPath=/b" & vbLf)
        ConfigOperation.IniFileWrite("SaveCsvDefaultPath", "FrmA", "/tmp/a.csv", ini)
        ' The lowercase "frmb" still finds [FrmB], so its key is overwritten rather than added.
        ConfigOperation.IniFileWrite("SaveDefaultPath", "frmb", "/tmp/b.xlsx", ini)
        ' FrmC does not exist, so it is appended with its key.
        ConfigOperation.IniFileWrite("Key", "FrmC", "c", ini)
        Assert.Equal("/tmp/a.csv", ConfigOperation.IniFileRead("savecsvdefaultpath", "FrmA", ini))
        Assert.Equal("/tmp/b.xlsx", ConfigOperation.IniFileRead("SaveDefaultPath", "FrmB", ini))
        ' A key from FrmB is not visible under FrmA.
        Assert.Equal("", ConfigOperation.IniFileRead("SaveDefaultPath", "FrmA", ini))
        ' The new FrmA key lands after Other=1 and before the blank line. The FrmB line keeps its
        ' position, and FrmC comes last.
        Assert.Equal({"[FrmA]", "Other=1", "SaveCsvDefaultPath=/tmp/a.csv", "", "[FrmB]", "SaveDefaultPath=/tmp/b.xlsx", "[FrmC]", "Key=c"},
                     File.ReadAllLines(ini))
        File.Delete(ini)
        ' With the file deleted, the read falls back to "".
        Assert.Equal("", ConfigOperation.IniFileRead("Key", "FrmC", ini))
    End Sub

    <Fact>
    Public Sub AgeGoesUpOnTheBirthday()
        ' 20250401 - 19950402 = 299999, and 299999 \ 10000 = 29.
        Assert.Equal(29, Utility.CalculateAge(#1995/04/02#, #2025/04/01#))
        ' 20250402 - 19950402 = 300000, which gives 30 on the birthday itself.
        Assert.Equal(30, Utility.CalculateAge(#1995/04/02#, #2025/04/02#))
        ' 20250228 - 20240229 = 9999, which gives 0 because February 29 is not reached in a
        ' non-leap year.
        Assert.Equal(0, Utility.CalculateAge(#2024/02/29#, #2025/02/28#))
    End Sub

End Class

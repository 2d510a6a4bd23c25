' Builds SQL Server connection strings and runs commands for the rest of the program. The shared
' constructor resolves the system string and a second string once from app settings; when a base
' string lacks a user ID or password, it decrypts them from the settings named key+"ID" and
' key+"PW". Overloads that get neither a connection string nor a connection or transaction use the
' system string. Callers can open short-lived connections through the ExecuteNonQuery,
' ExecuteScalar, ExecuteReader and Fill wrappers, pass in their own connection or transaction, or
' run stored procedures described by StoredProcedureArg. setEncryptConnectionString moves plain
' credentials out of a stored string into the encrypted settings that getDecryptConnectionString
' reads back.
#Region " 使用する名前空間 "

Imports Common.Security.Cryptography
Imports System.Configuration
Imports System.Net.NetworkInformation
Imports System.Data.SqlClient

#End Region

Public Class SqlAccess

#Region " メンバ変数 "

    ''' <summary>
    ''' Set once by the shared constructor and read by every overload that is given no connection
    ''' string, connection or transaction.
    ''' </summary>
    Private Shared m_ConnectionString As String = String.Empty     '' システム用DB接続情報
    ''' <summary>
    ''' Read only through ConnectionStringGMS; callers pass that value to the overloads that take a
    ''' connection string.
    ''' </summary>
    Private Shared m_ConnectionString_GMS As String = String.Empty '' GMS-API用DB接続情報

    ''' <summary>
    ''' コマンドのタイムアウト時間（デフォルトは30分）
    ''' </summary>
    Private Shared cmdTimeout As Integer = 1800

    ''' <summary>
    ''' 接続可能なデータソースリスト
    ''' </summary>
    Private Shared canConnectionDataSources As New List(Of String)

    ''' <summary>
    ''' 暗号・復号用のキー
    ''' (変えてもいいけど暗号化した文字列は全て再暗号化必須)
    ''' </summary>
    Private Const cryptKey As String = "YOUR_CRYPT_KEY"

#End Region

#Region " プロパティ "

    ''' <summary>
    ''' Value is in seconds, so the default 1800 means 30 minutes. Because the field is shared, a
    ''' change affects every later command in the process, but only in the methods that assign
    ''' CommandTimeout; the reader and scalar wrappers and the first runStoredProcedure keep the
    ''' command default.
    ''' </summary>
    Public Shared Property TimeOut() As Integer
        Get
            Return cmdTimeout
        End Get
        Set(ByVal value As Integer)
            cmdTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Instance property over a shared field, so a set through any instance replaces the system
    ''' string for every caller.
    ''' </summary>
    Private Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed when the shared constructor runs; settings saved later by setEncryptConnectionString
    ''' are not reflected here.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionStringGMS() As String
        Get
            Return m_ConnectionString_GMS
        End Get
    End Property

#End Region

#Region " コンストラクタ "

    ''' <summary>
    ''' 静的コンストラクタ
    ''' </summary>
    Shared Sub New()
        '' 初期処理
        m_ConnectionString = getDecryptConnectionString("DBConnectionString")
        ' Runs once per application domain, before the first use of any shared member, so later
        ' edits to the settings are not seen by either field.
        m_ConnectionString_GMS = getDecryptConnectionString("DBConnectionString_GMS")
    End Sub

#End Region '接続文字列定義、コンストラクタ

#Region " 接続処理 "

    ''' <summary>
    ''' 接続オブジェクトを生成します。
    ''' </summary>
    ''' <returns>接続オブジェクト</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateConnection() As SqlClient.SqlConnection
        ' The connection is returned unopened; the caller owns it and must open and dispose it.
        Return New SqlClient.SqlConnection(m_ConnectionString)
    End Function

    ''' <summary>
    ''' 接続オブジェクトを生成します。
    ''' </summary>
    ''' <returns>接続オブジェクト</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateConnection(ByVal aConnectString As String) As SqlClient.SqlConnection
        ' Same as the overload above but with any string, for example ConnectionStringGMS.
        Return New SqlClient.SqlConnection(aConnectString)
    End Function

    ''' <summary>
    ''' トランザクションオブジェクトを生成します。
    ''' </summary>
    ''' <returns>トランザクションオブジェクト</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateTransaction() As SqlClient.SqlTransaction
        ' The opened connection is reachable only as the returned transaction's Connection, so the
        ' caller must close that connection after commit or rollback.
        Dim Connection As New SqlClient.SqlConnection(m_ConnectionString)
        Connection.Open()
        Return Connection.BeginTransaction()
    End Function

    ''' <summary>
    ''' トランザクションオブジェクトを生成します。
    ''' </summary>
    ''' <returns>トランザクションオブジェクト</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateTransaction(ByVal aConnectString As String) As SqlClient.SqlTransaction
        ' Same ownership rule as above: close the returned transaction's Connection when done.
        Dim Connection As New SqlClient.SqlConnection(aConnectString)
        Connection.Open()
        Return Connection.BeginTransaction()
    End Function

    ''' <summary>
    ''' キー名に紐づいた復号化した接続文字列を取得します。
    ''' 暗号化されていなそうであれば、暗号化して格納します
    ''' </summary>
    ''' <param name="key">接続文字列キー名</param>
    ''' <returns>取得した接続文字列</returns>
    Public Shared Function getDecryptConnectionString(ByVal key As String) As String
        Dim ret As String
        Dim IDret As String
        Dim PWret As String

        ' A missing key is treated as an empty string, so the result still gets credentials
        ' appended, e.g. ";User ID=abc;password=xyz".
        ret = ConfigOperation.AppConfigRead(key)
        ret = If(ret, "")
        ret = ret.TrimEnd

        '' ID,パスワードがなければ web.configから暗号化されたIDとPWを取得
        If ret.ToUpper.IndexOf("USER ID") < 0 Then
            ' Detection is a case-insensitive substring test, so "USER ID" appearing anywhere in
            ' the string, even inside a value, skips the lookup of key+"ID".
            IDret = ""
            Dim encryptedId As String = ConfigOperation.AppConfigRead(key & "ID")
            encryptedId = If(encryptedId, "")
            If encryptedId <> "" Then
                Try
                    ' A failed decrypt is swallowed and leaves IDret empty, so the result ends
                    ' with "User ID=" instead of raising here.
                    IDret = DESCrypt.DecryptString(encryptedId, cryptKey)
                Catch ex As Exception
                    ' 復号化失敗時
                End Try
            End If
            ' The trailing ";" is trimmed before appending to avoid an empty segment: "Data
            ' Source=db;" with ID "abc" becomes "Data Source=db;User ID=abc".
            ret = ret.TrimEnd(";"c) & ";User ID=" & IDret
        End If

        ' Same pattern for key+"PW"; only the word PASSWORD is recognized, matched
        ' case-insensitively.
        If ret.ToUpper.IndexOf("PASSWORD") < 0 Then
            PWret = ""
            Dim encryptedPw As String = ConfigOperation.AppConfigRead(key & "PW")
            encryptedPw = If(encryptedPw, "")
            If encryptedPw <> "" Then
                Try
                    PWret = DESCrypt.DecryptString(encryptedPw, cryptKey)
                Catch ex As Exception
                    ' 復号化失敗時
                End Try
            End If
            ret = ret.TrimEnd(";"c) & ";password=" & PWret
        End If


        ' Keyword casing in the appended pairs does not matter, because SqlClient parses
        ' connection-string keywords case-insensitively.
        Return ret

    End Function

    ''' <summary>
    ''' キー名に暗号化して保存された接続文字列に紐づいたIDとパスワードを暗号化を解除はせず、
    ''' 新規のキーとして暗号用のキー名と暗号化された文字列を保存します
    ''' </summary>
    ''' <param name="key">接続文字列キー名</param>
    ''' <param name="id">暗号化されたIDとして認識されている文字列</param>
    ''' <param name="pw">暗号化されたパスワードとして認識されている文字列</param>
    Public Shared Sub setEncryptConnectionString(ByVal key As String, ByVal id As String, ByVal pw As String)
        Dim conStr As String

        ' id and pw are matched as plain text in the stored string and encrypted here. Both must
        ' be non-null, since their ToUpper calls run outside the Try blocks.
        conStr = ConfigOperation.AppConfigRead(key)
        conStr = If(conStr, "")
        conStr = conStr.TrimEnd

        Dim encryptId As String = ""
        Dim encryptPw As String = ""

        '' 複合化して保存する文字列の中にIDとパスワードが含まれていたらそれを取り除いたうえで
        '' その文字列をIDやパスワードとは別のキーを指定して保存する
        Dim idIdx As Integer = (conStr + ";").ToUpper.IndexOf("USER ID=" + id.ToUpper + ";")
        ' IndexOf matched upper-cased text, so the value is checked again with exact case. The
        ' offset 8 is the length of "USER ID=".
        If idIdx >= 0 AndAlso conStr.Substring(idIdx + 8, id.Length) = id Then
            Try
                encryptId = DESCrypt.EncryptString(id, cryptKey)
                ' The pair is cut from "User ID=" through its ";". In the example, the part before
                ' it is "Data Source=db;" and the rest is "User ID=abc;Password=xyz", whose ";" is
                ' at 11, so conStr becomes "Data Source=db;Password=xyz".
                Dim conStrBeforeId As String = conStr.Substring(0, idIdx)
                Dim conStrFromId As String = conStr.Substring(idIdx)
                Dim semiclnIdx As Integer = conStrFromId.ToUpper.IndexOf(";")
                If semiclnIdx >= 0 Then
                    conStr = conStrBeforeId + conStrFromId.Substring(semiclnIdx + 1)
                Else
                    ' No ";" after the pair means it was the last one, so the separator left on
                    ' conStrBeforeId is trimmed. "Data Source=db;User ID=abc" becomes "Data Source=db".
                    conStr = conStrBeforeId.TrimEnd(";"c)
                End If
            Catch ex As Exception
                ' The encryption comes before the removal, so if it throws, conStr is left
                ' untouched and no ID setting is written.
                encryptId = ""
            End Try
        End If

        ' Searches the string already stripped of the ID pair; the offset 9 is the length of
        ' "PASSWORD=". Continuing the example, pwIdx is 15.
        Dim pwIdx As Integer = (conStr + ";").ToUpper.IndexOf("PASSWORD=" + pw.ToUpper + ";")
        If pwIdx >= 0 AndAlso conStr.Substring(pwIdx + 9, pw.Length) = pw Then
            Try
                encryptPw = DESCrypt.EncryptString(pw, cryptKey)
                Dim conStrBeforePw As String = conStr.Substring(0, pwIdx)
                Dim conStrFromPw As String = conStr.Substring(pwIdx)
                Dim semiclnIdx As Integer = conStrFromPw.ToUpper.IndexOf(";")
                If semiclnIdx >= 0 Then
                    conStr = conStrBeforePw + conStrFromPw.Substring(semiclnIdx + 1)
                Else
                    ' "Password=xyz" has no ";" after it, so conStr becomes "Data Source=db;" with
                    ' the ";" trimmed, giving "Data Source=db".
                    conStr = conStrBeforePw.TrimEnd(";"c)
                End If
            Catch ex As Exception
                encryptPw = ""
            End Try
        End If

        ' Nothing is written when neither pair was found. Calling this again after a successful
        ' run therefore does nothing, since the plain pairs are gone.
        If encryptId <> "" OrElse encryptPw <> "" Then
            Dim objConfig As System.Configuration.Configuration
            ' Opens the executable's own configuration file. Each entry is removed before it is
            ' added so that an existing value is replaced rather than combined with the new one.
            objConfig = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

            If encryptId <> "" Then
                objConfig.AppSettings.Settings.Remove(key + "ID")
                objConfig.AppSettings.Settings.Add(key + "ID", encryptId)
            End If

            If encryptPw <> "" Then
                objConfig.AppSettings.Settings.Remove(key + "PW")
                objConfig.AppSettings.Settings.Add(key + "PW", encryptPw)
            End If

            ' The base entry is rewritten without the credentials, so getDecryptConnectionString
            ' then finds neither keyword and reads the encrypted entries instead.
            objConfig.AppSettings.Settings.Remove(key)
            objConfig.AppSettings.Settings.Add(key, conStr)

            ' 保存
            objConfig.Save(ConfigurationSaveMode.Modified)
            ' Makes later reads of appSettings see the saved values; the shared strings built by
            ' the constructor are not rebuilt.
            ConfigurationManager.RefreshSection("appSettings")
        End If

    End Sub

    ''' <summary>
    ''' 初回接続時にデータソースに接続できるかどうかをチェックします
    ''' (そもそも生きてなかったらコネクションのタイムアウトが長くなって処理に時間がかかる)
    ''' </summary>
    ''' <returns>接続可能ならtrue,不能ならfalseを返す</returns>
    Public Shared Function chkDataSource() As Boolean
        ' Checks the data source of the system string.
        Return chkDataSource(m_ConnectionString)
    End Function

    ''' <summary>
    ''' 初回接続時にデータソースに接続できるかどうかをチェックします
    ''' (そもそも生きてなかったらコネクションのタイムアウトが長くなって処理に時間がかかる)
    ''' </summary>
    ''' <param name="connectionString">調べる接続文字列</param>
    ''' <returns>接続可能ならtrue,不能ならfalseを返す</returns>
    Public Shared Function chkDataSource(ByVal connectionString As String) As Boolean
        '' データソースの解析
        Dim connectDataSource As String = ""
        ' Splits on ";" and then "="; only segments with exactly one "=" and the exact upper-cased
        ' keyword "DATA SOURCE" count, with no trimming. The last match wins. With no match, the
        ' host stays empty, Ping.Send throws and the Catch returns False.
        Dim connectionStrings() As String = connectionString.Split(";"c)
        For Each connectionStr As String In connectionStrings
            Dim item() As String = connectionStr.Split("="c)
            If item.Length = 2 AndAlso item(0).ToUpper = "DATA SOURCE" Then
                connectDataSource = item(1) & ""
            End If
        Next

        '' 既に一度参照されているデータソースであれば、
        '' 接続できるデータソースである、として保存されているのでそのまま終わる
        For Each dataSource As String In canConnectionDataSources
            ' The cache is compared by exact string and only grows, so a data source that answered
            ' once returns True on every later call.
            If dataSource = connectDataSource Then
                Return True
            End If
        Next

        Try
            '' 初出のデータソースであればpingを送る
            '' プロトコル接頭辞・インスタンス名・ポート番号を除いたホスト名を取得する
            Dim pingHost As String = connectDataSource.Trim()
            Dim colonIdx As Integer = pingHost.IndexOf(":"c)
            ' Strips a protocol prefix, e.g. "tcp:db01\SQLEXPRESS,1433" becomes
            ' "db01\SQLEXPRESS,1433".
            If colonIdx > 0 AndAlso Array.IndexOf(New String() {"TCP", "NP", "LPC", "ADMIN"}, pingHost.Substring(0, colonIdx).Trim().ToUpper) >= 0 Then
                pingHost = pingHost.Substring(colonIdx + 1)
            End If
            ' Cuts at the first "\" or "," to leave the host, e.g. "db01". Leading backslashes go
            ' first, so "\\host\pipe" yields "host".
            pingHost = pingHost.TrimStart("\"c).Split("\"c, ","c)(0).Trim()
            Dim pinger As New Ping
            ' Uses Ping's default timeout and needs an ICMP echo answer; a host that does not
            ' answer ping yields False even if the database itself is reachable.
            Dim reply As PingReply = pinger.Send(pingHost)
            If reply.Status = IPStatus.Success Then
                '' 接続先である場合初回用のリストに載せる
                canConnectionDataSources.Add(connectDataSource)
            Else
                '' 失敗したら終わる
                Return False
            End If

            ' Only successful pings are cached, so a failing source is pinged again on every call.
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region " ストアドプロシージャの実行 "

    ''' <summary>
    ''' ストアドプロシージャを呼び出します。
    ''' ※復帰値はありません
    ''' </summary>
    ''' <param name="aConnectString">接続文字列</param>
    ''' <param name="procedureNm">対象のプロシージャ名</param>
    ''' <param name="arrArg">対象のプロシージャへの引数</param>
    Public Shared Sub runStoredProcedure(ByVal aConnectString As String, ByVal procedureNm As String, ByVal arrArg() As StoredProcedureArg)
        ' Uses the caller's string. The command keeps its default timeout because CommandTimeout
        ' is not assigned here.
        Dim Connection As New SqlConnection(aConnectString)

        Try
            Connection.Open()

            Dim Command As New SqlCommand()
            Command.Connection = Connection
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = procedureNm
            Command.Parameters.Clear()

            For Each arg As StoredProcedureArg In arrArg
                ' CObj makes this bind to SqlParameter(String, Object), so argType first becomes
                ' the Value. It is then overwritten by argVal, and the type is inferred from that
                ' String value. arrArg must not be Nothing; an empty array calls the procedure
                ' with no arguments.
                Command.Parameters.Add(New SqlParameter(arg.keyOrder, CObj(arg.argType)))
                ' Each parameter is looked up again by keyOrder, so names must be unique within
                ' arrArg.
                Command.Parameters(arg.keyOrder).Direction = ParameterDirection.Input
                Command.Parameters(arg.keyOrder).Value = arg.argVal
            Next arg

            'ストアドプロシージャ呼出
            Dim DataReader As SqlDataReader = Command.ExecuteReader()
            ' The reader is never read, so result sets from the procedure are ignored.
            Command.Dispose()
        Catch ex As Exception
            Throw
        Finally
            ' Close and Dispose run only when the connection is not Closed; after a failed Open
            ' they are skipped.
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' タイムアウト用のストアドプロシージャを呼び出します。
    ''' </summary>
    ''' <param name="procedureNm">対象のプロシージャ名</param>
    ''' <param name="arrArg">対象のプロシージャへの引数</param>
    ''' <remarks></remarks>
    Public Shared Function runStoredProcedure(procedureNm As [String], ByVal arrArg() As StoredProcedureArg) As Boolean
        ' Uses the system string and the shared timeout; returns True only when the procedure's
        ' RETURN value is exactly 1.
        Dim Connection As New SqlConnection(m_ConnectionString)

        Try
            Connection.Open()

            Dim Command As New SqlCommand()

            Command.Connection = Connection
            Command.CommandTimeout = cmdTimeout
            ' Sent as a plain text batch on the same connection before CommandType changes, so the
            ' session setting is in force for the procedure call that follows.
            Command.CommandText = "SET ARITHABORT ON"
            Command.ExecuteNonQuery()
            Command.CommandType = CommandType.StoredProcedure

            Command.CommandText = procedureNm
            Command.Parameters.Clear()

            For Each arg As StoredProcedureArg In arrArg
                Command.Parameters.Add(New SqlParameter(arg.keyOrder, CObj(arg.argType)))
                Command.Parameters(arg.keyOrder).Direction = ParameterDirection.Input
                Command.Parameters(arg.keyOrder).Value = arg.argVal
            Next arg

            ' Receives the procedure's RETURN status. A procedure that never executes RETURN
            ' yields 0, so the method returns False.
            Command.Parameters.Add("ReturnValue", SqlDbType.Int)
            Command.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            'ストアドプロシージャ呼出
            Dim DataReader As SqlDataReader = Command.ExecuteReader()
            ' Return and output parameter values are filled only after the reader is closed, so
            ' this must happen before ReturnValue is read.
            DataReader.Close()

            Dim succeeded As Boolean = False

            Dim retPara As Integer = Command.Parameters("ReturnValue").Value

            '戻り値が1の場合成功
            If retPara = 1 Then
                succeeded = True
            End If
            Command.Dispose()
            Return succeeded
        Catch ex As Exception
            Throw
        Finally
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' ストアドプロシージャへ渡す引数を定義したクラスです。
    ''' </summary>
    Public Class StoredProcedureArg
        ''' <summary>
        ''' プロシージャの引数順番
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property keyOrder As String = String.Empty
        ''' <summary>
        ''' プロシージャに渡す引数のデータタイプ（Nvarchar、varcharとか）
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property argType As String = String.Empty
        ''' <summary>
        ''' プロシージャに渡す引数の値
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property argVal As String = String.Empty
    End Class

#End Region

#Region " Char & Like & Date & DateTime 変換 "

    ''' <summary>
    ''' 値を文字型に変換します。
    ''' (COMP用)
    ''' </summary>
    ''' <param name="value">文字列</param>
    Public Shared Function SqlChar(ByVal value As String) As String
        Dim ret As String

        ret = value
        ret = If(ret, "")

        ' Builds a quoted T-SQL literal by doubling single quotes and dropping CR and LF: O'Brien
        ' becomes 'O''Brien', and Nothing becomes ''.
        ret = ret.Replace("'", "''")
        ret = ret.Replace(vbCrLf, "")
        ret = ret.Replace(vbCr, "")
        ret = ret.Replace(vbLf, "")
        Return "'" & ret & "'"
    End Function

    ''' <summary>
    ''' 値を文字型に変換します。
    ''' (COMP用)
    ''' </summary>
    ''' <param name="value">文字列</param>
    Public Shared Function SqlCharCrlfOk(ByVal value As String) As String
        Dim ret As String

        ret = value
        ret = If(ret, "")

        ' Same quoting as SqlChar but keeps line breaks inside the literal.
        ret = ret.Replace("'", "''")
        Return "'" & ret & "'"
    End Function

    ''' <summary>
    ''' 値を文字型（TRIM後）に変換します。
    ''' </summary>
    ''' <param name="Value">文字列</param>
    Public Shared Function SqlTrimChar(ByVal Value As String) As String
        Dim ret As String

        ret = Value
        ret = If(ret, "")
        ' Only trailing whitespace is removed: "  ab  " becomes '  ab' after quoting.
        ret = ret.TrimEnd()
        Return SqlChar(ret)
    End Function

    ''' <summary>
    ''' 文字列をlike演算子用に変換します。
    ''' 
    ''' </summary>
    ''' <param name="Value">変換する文字列</param>
    ''' <returns>変換後の文字列
    ''' "["→"[[]"
    ''' "%"→"[%]"として返します。
    ''' </returns>
    Public Shared Function SqlLike(ByVal Value As String) As String
        Dim ret As String
        ' "[" must be escaped first, or the brackets added for "%" and "_" would be escaped again.
        ' For example, "10%_[x" becomes "10[%][_][[]x". The result has no quotes and its single
        ' quotes are not doubled, so it still needs SqlChar before going into SQL text.
        ret = Value & String.Empty 'system.dbnull -> string.emptyとして扱ってほしいため
        ret = ret.Replace("[", "[[]")
        ret = ret.Replace("%", "[%]")
        ret = ret.Replace("_", "[_]")

        Return ret
    End Function

    ''' <summary>
    ''' 値を日付型(YYYYMMDD)に変換します。
    ''' </summary>
    Public Shared Function SqlDateChar(ByVal value As DateTime) As String

        If IsDBNull(value) = True Then
            Return "NULL"
        End If
        ' In a custom format, "/" is the current culture's date separator, so the output depends
        ' on the thread culture.
        Return "'" & value.ToString("yyyy/MM/dd") & "'"
    End Function

    ''' <summary>
    ''' 値を日付型(YYYYMMDD hh:mm:ss)に変換します。
    ''' </summary>
    Public Shared Function SqlDateTimeChar(ByVal value As DateTime) As String

        If IsDBNull(value) = True Then
            Return "NULL"
        End If
        ' HH gives 24-hour time; fractions of a second are dropped.
        Return "'" & value.ToString("yyyy/MM/dd HH:mm:ss") & "'"
    End Function

#End Region

#Region " SqlCommand & SqlDataAdapter のラッパーメソッド "

    ' SqlCommand のラッパー
    Public Shared Function ExecuteNonQuery(ByVal cmdText As String) As Integer
        ' The connection exists only for this call.
        Return ExecuteNonQuery(cmdText, m_ConnectionString)
    End Function
    Public Shared Function ExecuteNonQuery(ByVal cmdText As String, ByVal ConnectionString As String) As Integer
        ' The Using block closes the connection once the row count has been returned.
        Using Connection As New SqlClient.SqlConnection(ConnectionString)
            Connection.Open()
            Return ExecuteNonQuery(cmdText, Connection)
        End Using
    End Function
    Public Shared Function ExecuteNonQuery(ByVal cmdText As String, ByVal Connection As SqlClient.SqlConnection) As Integer
        ' The connection must already be open; it stays open and remains the caller's.
        Using Command As New SqlClient.SqlCommand(cmdText, Connection)
            Command.CommandTimeout = cmdTimeout
            Return Command.ExecuteNonQuery()
        End Using
    End Function
    Public Shared Function ExecuteNonQuery(ByVal cmdText As String, ByVal Transaction As SqlClient.SqlTransaction) As Integer
        ' The command is bound to the caller's transaction, which SqlClient requires for any
        ' command on a connection with a pending transaction.
        Using Command As New SqlClient.SqlCommand(cmdText, Transaction.Connection, Transaction)
            Command.CommandTimeout = cmdTimeout
            Return Command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' The returned reader holds an open connection; the caller must close the reader to release
    ''' it.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal cmdText As String) As SqlClient.SqlDataReader
        Return ExecuteReader(cmdText, m_ConnectionString)
    End Function

    Public Shared Function ExecuteReader(ByVal cmdText As String, ByVal ConnectionString As String) As SqlClient.SqlDataReader
        Dim Connection As New SqlClient.SqlConnection(ConnectionString)
        Connection.Open()
        Try
            Using Command As New SqlClient.SqlCommand(cmdText, Connection)
                ' CloseConnection ties the connection to the reader, so closing the reader closes
                ' the connection opened here. The Catch closes it only when the command fails,
                ' because otherwise the reader owns it.
                Return Command.ExecuteReader(CommandBehavior.CloseConnection)
            End Using
        Catch
            Connection.Close()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Query文を実行します。
    ''' </summary>
    ''' <param name="cmdText">Query文</param>
    ''' <param name="Connection">DBコネクション</param>
    ''' <returns>Queryを実行したrecords</returns>
    ''' <remarks>Queryを実行します。</remarks>
    Public Shared Function ExecuteReader(ByVal cmdText As String, ByVal Connection As SqlClient.SqlConnection) As SqlClient.SqlDataReader
        Using Command As New SqlClient.SqlCommand(cmdText, Connection)
            ' Closing this reader leaves the caller's connection open. While the reader is open,
            ' that connection can run no other command unless MARS is enabled.
            Return Command.ExecuteReader()
        End Using
    End Function
    Public Shared Function ExecuteReader(ByVal cmdText As String, ByVal Transaction As SqlClient.SqlTransaction) As SqlClient.SqlDataReader
        Using Command As New SqlClient.SqlCommand(cmdText, Transaction.Connection, Transaction)
            Return Command.ExecuteReader()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first column of the first row: Nothing when there are no rows, and DBNull when
    ''' that value is NULL.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal cmdText As String) As Object
        Return ExecuteScalar(cmdText, m_ConnectionString)
    End Function
    Public Shared Function ExecuteScalar(ByVal cmdText As String, ByVal ConnectionString As String) As Object
        Using Connection As New SqlClient.SqlConnection(ConnectionString)
            Connection.Open()
            ' The connection is closed after the scalar is read.
            Return ExecuteScalar(cmdText, Connection)
        End Using
    End Function
    Public Shared Function ExecuteScalar(ByVal cmdText As String, ByVal Connection As SqlClient.SqlConnection) As Object
        Using Command As New SqlClient.SqlCommand(cmdText, Connection)
            Return Command.ExecuteScalar()
        End Using
    End Function
    Public Shared Function ExecuteScalar(ByVal cmdText As String, ByVal Transaction As SqlClient.SqlTransaction) As Object
        Using Command As New SqlClient.SqlCommand(cmdText, Transaction.Connection, Transaction)
            Return Command.ExecuteScalar()
        End Using
    End Function

    ' SqlDataAdapter のラッパー
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataTable As DataTable) As Integer
        ' The return value is the number of rows added or refreshed. Rows are appended to
        ' dataTable, which is not cleared first.
        Return Fill(cmdText, dataTable, m_ConnectionString)
    End Function
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataTable As DataTable, ByVal ConnectionString As String) As Integer
        Using Connection As New SqlClient.SqlConnection(ConnectionString)
            Connection.Open()
            Return Fill(cmdText, dataTable, Connection)
        End Using
    End Function
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataTable As DataTable, ByVal Connection As SqlClient.SqlConnection) As Integer
        Using Command As New SqlClient.SqlCommand(cmdText, Connection)
            Command.CommandTimeout = cmdTimeout
            ' Because the connection is already open, the adapter leaves it open after Fill.
            Dim DataAdapter As New SqlClient.SqlDataAdapter(Command)
            Return DataAdapter.Fill(dataTable)
        End Using
    End Function
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataTable As DataTable, ByVal Transaction As SqlClient.SqlTransaction) As Integer
        Using Command As New SqlClient.SqlCommand(cmdText, Transaction.Connection, Transaction)
            Using DataAdapter As New SqlClient.SqlDataAdapter(Command)
                ' Setting the timeout after the adapter is built still applies, since the adapter
                ' uses this same command object.
                Command.CommandTimeout = cmdTimeout
                Return DataAdapter.Fill(dataTable)
            End Using
        End Using
    End Function

    Public Shared Function Fill(ByVal cmdText As String, ByVal dataSet As DataSet) As Integer
        ' Each result set of cmdText fills one table; tables named Table, Table1 and so on are
        ' created when not already present.
        Return Fill(cmdText, dataSet, m_ConnectionString)
    End Function
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataSet As DataSet, ByVal ConnectionString As String) As Integer
        Using Connection As New SqlClient.SqlConnection(ConnectionString)
            Connection.Open()
            Return Fill(cmdText, dataSet, Connection)
        End Using
    End Function
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataSet As DataSet, ByVal Connection As SqlClient.SqlConnection) As Integer
        Using Command As New SqlClient.SqlCommand(cmdText, Connection)
            Command.CommandTimeout = cmdTimeout
            Using DataAdapter As New SqlClient.SqlDataAdapter(Command)
                Return DataAdapter.Fill(dataSet)
            End Using
        End Using
    End Function
    Public Shared Function Fill(ByVal cmdText As String, ByVal dataSet As DataSet, ByVal Transaction As SqlClient.SqlTransaction) As Integer
        Using Command As New SqlClient.SqlCommand(cmdText, Transaction.Connection, Transaction)
            ' Runs inside the caller's transaction, like the transaction overloads of
            ' ExecuteNonQuery.
            Command.CommandTimeout = cmdTimeout
            Using DataAdapter As New SqlClient.SqlDataAdapter(Command)
                Return DataAdapter.Fill(dataSet)
            End Using
        End Using
    End Function

#End Region

End Class

Imports System.Configuration
Imports System.Data.SqlClient
Imports Common

' The caller's part for Common.SqlAccess, against the connection string DBConnectionString in App.config:
'   sql <name>...              a members table filled in a transaction (commit and rollback), Fill, ExecuteReader,
'                              ExecuteScalar, both runStoredProcedure forms and a bad statement
'   encrypt <user id> <password>   moves the pair out of DBConnectionString into encrypted settings
'   connect                    the decrypted connection string, and who SqlAccess logs in as with it
'   ping [<connection string>] chkDataSource
Module Program

    ''' <summary>
    ''' The return value is the process exit code: 0 after a known command, and 2 with the usage
    ''' text otherwise. Exceptions are not caught here.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        ' When there are no arguments, "" falls through to the usage case.
        Select Case If(args.Length > 0, args(0), "")
            Case "sql"
                RunSql(args.Skip(1).ToArray())
            Case "encrypt"
                ' args(1) and args(2) are read without a length check, so encrypt needs both the
                ' user id and the password.
                SqlAccess.setEncryptConnectionString("DBConnectionString", args(1), args(2))
                ' The configuration is read again from disk, so the printed values are what
                ' setEncryptConnectionString saved.
                Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
                For Each key As String In {"DBConnectionString", "DBConnectionStringID", "DBConnectionStringPW"}
                    ' The null-conditional prints an empty value for a key that is absent.
                    Console.WriteLine(key & " = " & config.AppSettings.Settings(key)?.Value)
                Next
            Case "connect"
                Console.WriteLine(SqlAccess.getDecryptConnectionString("DBConnectionString"))
                Console.WriteLine("logged in as " & SqlAccess.ExecuteScalar("SELECT CURRENT_USER").ToString())
            Case "ping"
                ' Given a connection string, that string is checked. Otherwise the parameterless
                ' overload is called.
                Console.WriteLine(If(args.Length > 1, SqlAccess.chkDataSource(args(1)), SqlAccess.chkDataSource()))
            Case Else
                Console.WriteLine("usage: sql <name>... | encrypt <user id> <password> | connect | ping [<connection string>]")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The table is dropped and recreated on every run, so ids restart at 1 and the output can be
    ''' compared exactly.
    ''' </summary>
    Sub RunSql(ByVal names() As String)
        ' The table and the procedures are the caller's; the procedures are written in the dialect of the
        ' stand-in's database (PostgreSQL functions; an integer result is the procedure's RETURN value).
        SqlAccess.ExecuteNonQuery("DROP TABLE IF EXISTS members")
        SqlAccess.ExecuteNonQuery("CREATE TABLE members (id int PRIMARY KEY, name varchar(50) NOT NULL)")
        SqlAccess.ExecuteNonQuery("CREATE OR REPLACE FUNCTION add_member(id int, name varchar) RETURNS void " &
                                  "AS 'INSERT INTO members VALUES ($1, $2)' LANGUAGE sql")
        SqlAccess.ExecuteNonQuery("CREATE OR REPLACE FUNCTION has_member(name varchar) RETURNS int " &
                                  "AS 'SELECT count(*)::int FROM members WHERE members.name = $1' LANGUAGE sql")

        Dim tran As SqlTransaction = SqlAccess.CreateTransaction()
        ' The caller owns the transaction's connection and closes it after Commit or Rollback.
        Dim connection As SqlConnection = tran.Connection
        For i As Integer = 0 To names.Length - 1
            Using command As New SqlCommand("INSERT INTO members (id, name) VALUES (@id, @name)", connection, tran)
                ' Ids are 1-based positions in names, which leaves names.Length + 1 free for the
                ' row the procedure adds.
                command.Parameters.AddWithValue("@id", i + 1)
                ' Parameters carry values such as a name containing an apostrophe without any
                ' escaping.
                command.Parameters.AddWithValue("@name", names(i))
                command.ExecuteNonQuery()
            End Using
        Next
        tran.Commit()
        connection.Close()
        ' This count runs outside any transaction, so it shows only committed rows.
        Console.WriteLine("committed: " & SqlAccess.ExecuteScalar("SELECT COUNT(*) FROM members").ToString())

        tran = SqlAccess.CreateTransaction()
        connection = tran.Connection
        ' Both calls pass tran, so the count sees the uncommitted delete. The count after Rollback
        ' shows the rows restored.
        Console.WriteLine("deleted in transaction: " & SqlAccess.ExecuteNonQuery("DELETE FROM members", tran))
        Console.WriteLine("left in transaction: " & SqlAccess.ExecuteScalar("SELECT COUNT(*) FROM members", tran).ToString())
        tran.Rollback()
        connection.Close()
        Console.WriteLine("after rollback: " & SqlAccess.ExecuteScalar("SELECT COUNT(*) FROM members").ToString())

        ' This overload takes an explicit connection string. keyOrder names each argument and
        ' argType gives its SQL type.
        SqlAccess.runStoredProcedure(SqlAccess.getDecryptConnectionString("DBConnectionString"), "add_member",
            {New SqlAccess.StoredProcedureArg With {.keyOrder = "id", .argType = "int", .argVal = CStr(names.Length + 1)},
             New SqlAccess.StoredProcedureArg With {.keyOrder = "name", .argType = "varchar", .argVal = "procedure"}})

        Dim table As New DataTable()
        Console.WriteLine("filled: " & SqlAccess.Fill("SELECT id, name FROM members ORDER BY id", table))
        For Each row As DataRow In table.Rows
            Console.WriteLine("  " & row("id") & " " & row("name"))
        Next
        ' The Using block closes the reader. Only names starting with "p" are read.
        Using reader As SqlDataReader = SqlAccess.ExecuteReader("SELECT name FROM members WHERE name LIKE 'p%' ORDER BY id")
            While reader.Read()
                Console.WriteLine("read: " & reader.GetString(0))
            End While
        End Using

        ' With no names, the empty string is queried in place of a first name.
        For Each name As String In {If(names.Length > 0, names(0), ""), "nobody"}
            Console.WriteLine("has_member(" & name & "): " & SqlAccess.runStoredProcedure("has_member",
                {New SqlAccess.StoredProcedureArg With {.keyOrder = "name", .argType = "varchar", .argVal = name}}))
        Next

        Try
            ' An unknown table makes ExecuteReader throw SqlException, so no reader is ever
            ' returned to close.
            SqlAccess.ExecuteReader("SELECT * FROM no_such_table")
        Catch ex As SqlException
            Console.WriteLine("error " & ex.Number & ": " & ex.Message)
        End Try
    End Sub

End Module

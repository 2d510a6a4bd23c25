/*
 * Wraps one OLE DB connection to a database file. The constructor only builds the connection
 * string, so Open must run before GetDataTable2, which binds each command to this connection and
 * fills a new DataTable. Dispose closes the connection.
 */
using System;
using System.Data;
using System.Data.OleDb;

namespace CSBeFrameworkT.Class
{
    /// <summary>
    /// MDBファイルへの接続を持ち、コマンドの結果を DataTable で返す。
    /// </summary>
    public class OleDbWrapperT : IDisposable
    {
        private OleDbConnection m_Connection;

        public OleDbWrapperT(string mdbPath)
        {
            m_Connection = new OleDbConnection();
            m_Connection.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + mdbPath;
        }

        public void Open()
        {
            m_Connection.Open();
        }

        public DataTable GetDataTable2(OleDbCommand command)
        {
            // Any connection the command already had is replaced by this one.
            command.Connection = m_Connection;
            DataTable table = new DataTable();
            new OleDbDataAdapter(command).Fill(table);
            return table;
        }

        public void Dispose()
        {
            m_Connection.Close();
        }
    }
}

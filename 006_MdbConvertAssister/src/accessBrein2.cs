/*
 * Reads and writes one table of an Access database file through OLE DB. It supports clearing the
 * table, discovering its columns, inserting, fetching and updating single records matched on up to
 * seven key columns, bulk insert, update and delete inside a transaction, and reading rows back as
 * comma-joined text. SetDbParameter must run first, because nearly all database methods build
 * their connection string from the stored path and type through GetConnectionString, then open,
 * use and close their own connection. Failures come back as the returned text, usually an
 * exception's ToString, and most methods also set err_code: -1 when the connection won't open, -2
 * when a statement fails, and -5 when some rows of a batch failed. GetFields fills the header list
 * that SetAssistDatabaseRecord later uses as its column list. The nested classes carry field
 * descriptions, record values and key selections, and the AST_EXT_ numbers index the key arrays.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data;

namespace MdbConvertAssister
{
    /// <summary>
    /// One instance holds one table's connection settings plus the results of the last read, so
    /// calls on the same instance share m_OutputArray, m_record_count and m_MdbFieldHeadders.
    /// </summary>
    public class accessBrein2
    {

        /// <summary>
        /// DBTYPE_ values are compared against m_DBType. Only DBTYPE_JET makes GetConnectionString
        /// produce a provider string and makes the query builders produce SQL. The other values
        /// lead to a fixed non-provider literal or an empty string, so Open or the statement fails
        /// and the exception text is returned.
        /// </summary>
        public static int DBTYPE_NONDB = 0;
        public static int DBTYPE_JET = 1;
        public static int DBTYPE_SQLSERVER2005 = 2;
        public static int DBTYPE_POSTGRESQL = 3;

        /// <summary>
        /// Used as the Data Source in the connection string, and passed directly to the wrapper in
        /// GetAssistDatabaseRecordAllsDB3.
        /// </summary>
        private string m_SourceDBPath;
        private string m_DBName;
        /// <summary>
        /// Concatenated as-is into the text of every INSERT, UPDATE, DELETE and SELECT built here,
        /// so it must already be a valid table reference.
        /// </summary>
        private string m_TableName;
        private string m_SerialField;
        /// <summary>
        /// Holds one of the DBTYPE_ values. The constructor and SetDbParameterFree set it to
        /// DBTYPE_NONDB.
        /// </summary>
        private int m_DBType;

        /// <summary>
        /// Stays null until GetFields or GetOneRecord assigns a new list. GetRecord and
        /// GetArrayRecord index into it, so calling them before either of those throws.
        /// </summary>
        private System.Collections.ArrayList m_OutputArray;
        /// <summary>
        /// Public step marker. Several methods reset it to 0, and GetOneRecord raises it to 1, 2
        /// and then 3 as its steps succeed, so its value after a failure shows the last step
        /// reached.
        /// </summary>
        public int m_ErrLevel;
        /// <summary>
        /// Written only by GetOneRecord, from the size of m_OutputArray. GetFields replaces
        /// m_OutputArray without touching it, so after GetFields it can disagree with the list.
        /// </summary>
        private int m_record_count;

        /// <summary>
        /// MDBフィールドのヘッダーセット
        /// </summary>
        protected System.Collections.ArrayList m_MdbFieldHeadders;


        public void testFinc()
        {
            global::System.Collections.ArrayList list = new global::System.Collections.ArrayList();
            list.Add("123");
        }

        /// <summary>
        /// DBの設定を行う。
        /// </summary>
        public void SetDbParameter(string dbpath, string dbname, string logtable, int dbtype, string serlalField)
        {
            // Only stores the values and opens nothing, so a wrong path or table name surfaces at
            // the next Open or statement as returned exception text. dbtype should be one of the
            // DBTYPE_ constants.
            m_SourceDBPath = dbpath; m_DBName = dbname; m_TableName = logtable; m_DBType = dbtype;
            m_SerialField = serlalField;
        }

        /// <summary>
        /// DBの設定を無しにする。
        /// </summary>
        public void SetDbParameterFree()
        {
            // Blanks the settings and sets the type to none. GetConnectionString then returns an
            // empty string, and every later Open fails with its exception text returned.
            m_SourceDBPath = ""; m_DBName = ""; m_TableName = ""; m_DBType = DBTYPE_NONDB;
            m_SerialField = "";
        }

        /// <summary>
        /// レコード数取得
        /// </summary>
        public int GetRecordCount()
        {
            // Row count from the most recent GetOneRecord. It is 0 after construction and is also
            // reset to 0 at the start of each GetOneRecord.
            return m_record_count;
        }

        public string GetArrayRecord(int index)
        {
            // Casts the stored entry to string. An index at or past the list's Count throws
            // ArgumentOutOfRangeException, and a null list throws NullReferenceException.
            return (string)m_OutputArray[index];
        }

        /// <summary>
        /// レコード取得
        /// </summary>
        public string GetRecord(int index)
        {
            // Same lookup as GetArrayRecord: the entry at index in m_OutputArray, cast to string.
            return (string)m_OutputArray[index];
        }

        public accessBrein2()
        {
            // Starts with no database type, no output list and zero counters. Any database call
            // made before SetDbParameter therefore gets an empty connection string and returns the
            // Open exception text.
            m_DBType = DBTYPE_NONDB;
            m_OutputArray = null;
            m_ErrLevel = 0;
            m_record_count = 0;
        }

        /// <summary>
        /// Builds the connection string used by nearly every method. The type stored by
        /// SetDbParameter decides the branch, and an unmatched type leaves the string empty.
        /// </summary>
        private string GetConnectionString()
        {
            String connectionString = "";
            if (this.m_DBType == DBTYPE_JET)
            {
                // Example: with m_SourceDBPath "sample.mdb", the result is
                // "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=sample.mdb".
                connectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + this.m_SourceDBPath;
            }
            else if (this.m_DBType == DBTYPE_SQLSERVER2005)
            {
                connectionString = "!まだ";
            }
            else if (this.m_DBType == DBTYPE_POSTGRESQL)
            {
                connectionString = "!まだ";
            }

            // Returns "" for DBTYPE_NONDB or any unrecognised number, and OleDbConnection.Open
            // rejects that.
            return connectionString;
        }

        /// <summary>
        /// ログテーブルをリセットする（全レコード削除）
        /// </summary>
        /// <returns>エラーメッセージ</returns>
        public String TableReset()
        {
            // Success is signalled by returning the empty string, so callers test the result's
            // length rather than a code.
            m_ErrLevel = 0;
            string error_mes = "";

            // If Open throws, the exception text is returned at once; no statement has run and
            // nothing needs closing.
            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                return error_mes;
            }
            //---
            System.Int32 errorLevel = 0;
            try
            {
                // With no WHERE clause, the statement removes every row of m_TableName. The
                // affected-row count from ExecuteNonQuery is discarded, so an already empty table
                // also counts as success.
                OleDbCommand deleteCommand = new OleDbCommand("delete from " + this.m_TableName, connection); /* */
                deleteCommand.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                // errorLevel is never changed from 0 in this method, so the appended suffix is
                // always "  dameErrlev:0".
                error_mes = e.ToString() + "  dameErrlev:" + errorLevel.ToString();
            }

            // Reached after success and after a caught delete failure alike, because the delete
            // exception is handled above.
            connection.Close();

            return error_mes;
        }

        // -------------------------------------------------------------
        public String SetAssistDatabaseRecord(System.Collections.ArrayList pAssistMDBAlls)
        {
            // Precondition: GetFields has already run on this instance, because the column names
            // come from m_MdbFieldHeadders. If it is still null, the Count access throws inside
            // the per-record try, and that exception text is returned.
            m_ErrLevel = 0;
            string error_mes = "";

            // The one connection stays open across the whole loop, and each record is inserted
            // with its own INSERT command and no transaction.
            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                return error_mes;
            }
            //---
            System.Int32 errorLevel = 0;

            // 実際の書き込み
            foreach (CSAssistSyoyuData pData in pAssistMDBAlls)
            {
                // Each record is attempted separately, but the catch below stops the loop, so
                // records after the first failure are never tried.
                try
                {
                    OleDbCommand oleDbCommand = null;
                    int a;
                    // insert into T002 All Filed(FIELD2) values(数値,数値,数値...)

                    int array_count = m_MdbFieldHeadders.Count;
                    string columnList = "";
                    string placeholders = "";
                    // Builds the column list and a "?" per column in the same pass, so the two
                    // always have equal counts. Example: headers A, B, C give "insert into
                    // T(A,B,C) values(?,?,?)".
                    for (a = 0; a < array_count; a++)
                    {
                        if (a != 0)
                        {
                            columnList = columnList + ",";
                            placeholders = placeholders + ",";
                        }
                        string fieldName = (string)m_MdbFieldHeadders[a];
                        columnList = columnList + fieldName;
                        placeholders = placeholders + "?";
                    }
                    // The command text is identical for every record but is rebuilt for each one.
                    // Only its parameters differ.
                    oleDbCommand = new OleDbCommand("insert into " + this.m_TableName +
                        "(" + columnList +
                        ") values(" + placeholders + ")", connection); /* */
                    // OLE DB binds "?" markers by position, so the a-th value must belong to the
                    // a-th header. The parameter name is only a label. Each value is cast to
                    // string, so every column is sent as text, and a record with fewer values than
                    // headers throws and is caught.
                    for (a = 0; a < array_count; a++)
                    {
                        string fieldName = (string)m_MdbFieldHeadders[a];
                        string value = (string)pData.m_OneRecordDatas[a];
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, value));
                    }

                    oleDbCommand.ExecuteNonQuery();
                }
                catch (Exception e)
                {
                    // The first failing record ends the loop. Rows inserted before it stay in the
                    // table, because no transaction wraps the loop.
                    error_mes = e.ToString() + "  dameErrlev:" + errorLevel.ToString();
                    break;
                }
            }

            connection.Close();

            return error_mes;
        }



        /// <summary>
        /// Clears the caller's field list, then fills it with one entry per column of m_TableName
        /// in column order. The column names also go into m_MdbFieldHeadders for
        /// SetAssistDatabaseRecord. Returns "" on success; on failure returns exception text with
        /// err_code -1 for Open and -2 for the query.
        /// </summary>
        public String GetFields(CSAssistFieldInfos fields, ref System.Int32 err_code)
        {
            // Clearing first keeps columns from an earlier table out of the result, even when this
            // call then fails.
            fields.Free();
            err_code = 0;
            OleDbCommand oleDbCommand = null;
            string strOut = "";
            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();

            // Both lists are replaced before Open is tried, so even a failed call leaves
            // m_OutputArray and m_MdbFieldHeadders empty rather than holding old data.
            m_OutputArray = new System.Collections.ArrayList();
            m_MdbFieldHeadders = new System.Collections.ArrayList();

            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                err_code = -1;
                return e.ToString();
            }
            //---

            string strSQL = "";
            // SQL is built only for the Jet type. Otherwise strSQL stays empty, ExecuteReader
            // throws, and err_code becomes -2.
            if (m_DBType == DBTYPE_JET)
            {
                // TOP 1 keeps the read cheap. FieldCount comes from the result's schema, so even
                // an empty table reports all of its columns.
                strSQL = "SELECT top 1 * FROM " + m_TableName;
            }
            System.Data.OleDb.OleDbDataReader dataReader = null;
            oleDbCommand = new OleDbCommand(strSQL, connection);

            try
            {
                dataReader = oleDbCommand.ExecuteReader();
            }
            catch (Exception e)
            {
                err_code = -2;
                // The connection must be closed here because this early return skips the close at
                // the end.
                connection.Close();
                return e.ToString();
            }

            Int32 i, nMax;

            nMax = dataReader.FieldCount;
            for (i = 0; i < nMax; i++)
            {
                CSAssistFieldInfoOne field = new CSAssistFieldInfoOne();

                // This first GetFieldType result is discarded; the next line calls it again and
                // keeps the text.
                dataReader.GetFieldType(i);
                // Stores the .NET type's full name, for example "System.String" for a text column
                // or "System.Int32" for a long-integer column.
                string typeName = dataReader.GetFieldType(i).ToString();
                field.m_type = typeName;
                string fieldName = dataReader.GetName(i);
                field.m_name = fieldName;
                fields.m_datas.Add(field);
                // The header order matches column order, which is the order
                // SetAssistDatabaseRecord uses both for its column list and for indexing each
                // record's values.
                m_MdbFieldHeadders.Add(fieldName);
            }

            dataReader.Close();
            connection.Close();

            // strOut is never assigned, so a successful call always returns "".
            return strOut;
        }


        public String GetOneRecord(int index)
        {
            // Steps through m_ErrLevel 0, 1, 2 and 3, and on success leaves each read row's first
            // column, as text ending in a comma, in m_OutputArray.
            m_ErrLevel = 0;
            OleDbCommand oleDbCommand = null;
            string strOut = "";
            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();

            // The output list is replaced before Open, so a failed call leaves it empty.
            m_OutputArray = new System.Collections.ArrayList();

            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                // On Open failure the exception text is returned and m_record_count keeps its
                // previous value, because it is reset only further down.
                return e.ToString();
            }
            //---

            m_ErrLevel = 1;
            string strSQL = "";

            m_ErrLevel = 2;
            m_record_count = 0;
            // Statements are built only for the Jet type. For any other type the text stays empty
            // and ExecuteReader fails.
            if (m_DBType == DBTYPE_JET)
            {
                strSQL = "select * from 所有者情報 where インデックス = '0000001'";    // JET
                // This assignment replaces the previous one, so the statement that runs takes the
                // single row with the greatest QRDATE from logtable, not from m_TableName.
                strSQL = "select top 1 * from logtable  order by \"QRDATE\" DESC";    // JET
            }
            System.Data.OleDb.OleDbDataReader dataReader = null;
            oleDbCommand = new OleDbCommand(strSQL, connection);

            try
            {
                // m_ErrLevel reaches 3 only when the reader opens; a failure here leaves it at 2.
                dataReader = oleDbCommand.ExecuteReader();
                m_ErrLevel = 3;
            }
            catch (Exception e)
            {
                // Closed before the early return, since the close at the end is skipped on this
                // path.
                connection.Close();
                return e.ToString();
            }
            Int32 i, nMax;

            nMax = dataReader.FieldCount;
            for (i = 0; i < nMax; i++)
            {
                dataReader.GetFieldType(i);
                string typeName = dataReader.GetFieldType(i).ToString();
                string fieldName = dataReader.GetName(i);
            }

            // Each row adds one string made of column 0 read as Int32 followed by a comma; a value
            // of 42 gives "42,". GetInt32 throws if that column is null or not an integer, and no
            // handler here catches it, so the exception reaches the caller.
            while (dataReader.Read())
            {
                string dataAll = "";
                dataAll = dataAll + "" + dataReader.GetInt32(0).ToString() + ",";
                m_OutputArray.Add(dataAll);
            }

            // Because of TOP 1, this is 0 or 1.
            m_record_count = m_OutputArray.Count;

            dataReader.Close();
            connection.Close();

            return strOut;
        }


        // -------------------------------------------------------------
        public String SetAssistDatabaseRecordAs(
            CSAssistOneLineWrite pAssistMDBOne,
            ref System.Int32 err_code)
        {
            // Inserts one record described by pAssistMDBOne. Each field entry supplies its column
            // name, its declared type and the matching value. Returns "" with err_code 0 on
            // success.
            err_code = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                // err_code -1 means the connection never opened, so nothing was written.
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---

            try
            {
                OleDbCommand oleDbCommand = null;
                int a;
                // insert into T002 All Filed(FIELD2) values(数値,数値,数値...)

                int array_count = pAssistMDBOne.m_datas.Count;
                string columnList = "";
                string placeholders = "";
                // Builds "A,B" and "?,?" from each field's m_Head in list order. An empty m_datas
                // gives "insert into T() values()", which the provider rejects, so err_code
                // becomes -2.
                for (a = 0; a < array_count; a++)
                {
                    if (a != 0)
                    {
                        columnList = columnList + ",";
                        placeholders = placeholders + ",";
                    }
                    string fieldName = ((CSAssistOneLineWriteOfField)pAssistMDBOne.m_datas[a]).m_Head;
                    columnList = columnList + fieldName;
                    placeholders = placeholders + "?";
                }
                oleDbCommand = new OleDbCommand("insert into " + this.m_TableName +
                    "(" + columnList +
                    ") values(" + placeholders + ")", connection); /* */
                // Parameters are added in the same order as the columns, because the "?" markers
                // are bound by position.
                for (a = 0; a < array_count; a++)
                {
                    CSAssistOneLineWriteOfField oneData = ((CSAssistOneLineWriteOfField)pAssistMDBOne.m_datas[a]);
                    string fieldName = oneData.m_Head;
                    string s_type = oneData.m_DB_Fieldtype;
                    // Lower-casing makes "Integer", "TEXT" and "Double" match as well. A null
                    // m_DB_Fieldtype throws here, is caught below and gives -2.
                    s_type = s_type.ToLower();
                    // The declared type chooses which of the three stored values is sent, so the
                    // other two value fields of an entry are ignored. For example, an entry typed
                    // "text" sends m_ValueOfString even when m_ValueOfInt32 is set.
                    if (s_type.CompareTo("integer") == 0)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, oneData.m_ValueOfInt32));
                    }
                    else if (s_type.CompareTo("text") == 0)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, oneData.m_ValueOfString));
                    }
                    else if (s_type.CompareTo("double") == 0)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, oneData.m_ValueOfDouble));
                    }
                    else
                    {
                        // Any other type string, including the "" set by the field constructor,
                        // ends the call before anything is written. err_code stays 0, so callers
                        // must also check the returned text.
                        connection.Close();
                        return "field type error ADS-324d";
                    }
                }

                // Inserts one row. With no transaction, a failure leaves nothing half-written
                // beyond what the provider itself applied.
                oleDbCommand.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                err_code = -2;
                error_mes = e.ToString() ;
            }

            connection.Close();
            return error_mes;
        }


        /// <summary>
        /// キーが一致するレコードの取得
        /// </summary>
        public String GetAssistDatabaseRecordAs(
            CSAssistOneLineWrite pAssistMDBOne,
            CSAstDataKeyIO pKey,
            ref System.Int32 err_code)
        {
            // Fills the value fields of pAssistMDBOne from the single row whose selected key
            // columns equal pKey's strings. Only fields whose m_Head names a returned column are
            // touched. Returns "" when exactly one row matched.
            err_code = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                // err_code -1 means the connection could not be opened.
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---

            try
            {
                OleDbCommand oleDbCommand = null;

                string strSQL="";
                // The WHERE clause is built only for the Jet type. For other types strSQL stays
                // empty and the reader fails below.
                if (m_DBType == DBTYPE_JET)
                {
                    // Key clauses are appended in a fixed order: 林班, 小班群, 小班, 枝班, 大字, 字, 地番. This
                    // is not the numeric order of the AST_EXT_ indices. If no key flag is set, the
                    // text ends in " where " and the query fails.
                    strSQL = "SELECT * FROM " + m_TableName + " where ";

                    bool bExistKey = false;

                    // StrComp with mode 0 compares in binary, so case and width must match
                    // exactly. Single quotes in the key are doubled so the literal stays closed;
                    // O'Neil becomes 'O''Neil'. A null key string becomes ''.
                    if (pKey.m_bKey[AST_EXT_RINHAN] == true)
                    {
                        String sWhere = "(StrComp(林班, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_RINHAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    // The pattern repeats for each later key: " AND " is added only when an
                    // earlier clause exists, tracked by bExistKey.
                    if (pKey.m_bKey[AST_EXT_SYOUHANGUN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(小班群, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_SYOUHANGUN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_SYOUHAN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(小班, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_SYOUHAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_EDAHAN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(枝班, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_EDAHAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_OOAZA] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(大字, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_OOAZA] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_AZA] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(字, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_AZA] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_CHIBAN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(地番, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_CHIBAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "',0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                }

                System.Data.OleDb.OleDbDataReader dataReader = null;
                oleDbCommand = new OleDbCommand(strSQL, connection);
                Int32 nMax = 0;
                try
                {
                    dataReader = oleDbCommand.ExecuteReader();
                    nMax = dataReader.FieldCount;
                }
                catch (Exception e)
                {
                    // A failing query returns its exception text from here with err_code still 0,
                    // unlike the -2 set by the outer catch.
                    connection.Close();
                    return e.ToString();
                }
                Int32 i;
                Int32 nResult = 0;
                // nResult counts rows as they are read. On the second row the loop stops with the
                // literal "2件以上" and returns that text, and the values copied from the first row
                // are left in place.
                while (dataReader.Read())
                {
                    nResult++;
                    if (nResult == 2)
                    {
                        error_mes = "2件以上";
                        break;
                    }

                    // For every returned column, every entry whose m_Head equals the column name
                    // is updated, so duplicate heads each receive the value.
                    for (i = 0; i < nMax; i++)
                    {
                        String sHeaderName = dataReader.GetName(i);

                        Int32 j, jMax = pAssistMDBOne.m_datas.Count;
                        for (j = 0; j < jMax; j++)
                        {
                            CSAssistOneLineWriteOfField pData =  (CSAssistOneLineWriteOfField)pAssistMDBOne.m_datas[j];
                            if (pData.m_Head.CompareTo( sHeaderName) == 0)
                            {
                                //一致
                                if(dataReader.IsDBNull(i) == true){
                                    pData.m_ValueOfInt32 = 0;
                                    pData.m_ValueOfString = "";
                                    pData.m_ValueOfDouble = 0.0;
                                }
                                else{
                                    // The declared type picks the reader getter. A getter throws
                                    // if the column's actual type differs, for example GetInt32 on
                                    // a double column, and the outer catch turns that into -2. An
                                    // unrecognised type leaves the entry's values unchanged.
                                    String sType = pData.m_DB_Fieldtype;
                                    sType = sType.ToLower();
                                    if (sType.CompareTo("integer") == 0)
                                    {
                                        pData.m_ValueOfInt32 = dataReader.GetInt32(i);
                                    }
                                    else if (sType.CompareTo("text") == 0)
                                    {
                                        pData.m_ValueOfString = dataReader.GetString(i);
                                    }
                                    else if (sType.CompareTo("double") == 0)
                                    {
                                        pData.m_ValueOfDouble = dataReader.GetDouble(i);
                                    }
                                }
                            }
                        }
                    }
                }
                // No matching row gives the literal "0件" as the result while err_code stays 0, and
                // leaves pAssistMDBOne's values unchanged.
                if (nResult == 0)
                {
                    error_mes = "0件";
                }
            }
            catch (Exception e)
            {
                err_code = -2;
                error_mes = e.ToString();
            }
            connection.Close();
            return error_mes;
        }


        // -------------------------------------------------------------
        /// <summary>
        /// キーが一致するレコードの更新
        /// </summary>
        public String UpdateAssistDatabaseRecordAs(
            CSAssistOneLineWrite pAssistMDBOne,
            CSAstDataKeyIO pKey,
            ref System.Int32 err_code)
        {
            // Updates every row matching pKey, setting each column named in pAssistMDBOne to its
            // typed value. Returns "" with err_code 0 on success, even if no row matched.
            err_code = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---

            try
            {
                OleDbCommand oleDbCommand = null;

                System.Int32 a;
                // update xxx set xx = xx where xx = xx and xx = xx    xx個ののパラメータで設定する。

                // カラム名の取得 パラメータ設定用
                System.Int32 amountOfPara;
                // One parameter per field entry. Key values are written into the SQL as literals,
                // so they add no parameters.
                amountOfPara = pAssistMDBOne.m_datas.Count;

                string strSQL = "";

                if (m_DBType == DBTYPE_JET)
                {
                    string columnList = "";
                    strSQL = "UPDATE " + m_TableName + " SET ";
                    // Builds "A = ?,B = ?" from m_Head in list order. Example: fields A (integer)
                    // and B (text) with key 林班 = 12 give "UPDATE T SET A = ?,B = ? where
                    // (StrComp(林班, '12', 0) = 0)" with two parameters.
                    for (a = 0; a < amountOfPara; a++)
                    {
                        if (a != 0)
                        {
                            columnList = columnList + ",";
                        }
                        string fieldName = ((CSAssistOneLineWriteOfField)pAssistMDBOne.m_datas[a]).m_Head;
                        columnList = columnList + fieldName;
                        columnList = columnList + " = ?";
                    }
                    strSQL = strSQL + columnList;
                    strSQL = strSQL + " where ";

                    bool bExistKey = false;

                    // Same key clauses, order and quote doubling as GetAssistDatabaseRecordAs.
                    // With no flag set, the text ends in " where " and execution fails with -2.
                    if (pKey.m_bKey[AST_EXT_RINHAN] == true)
                    {
                        String sWhere = "(StrComp(林班, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_RINHAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_SYOUHANGUN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(小班群, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_SYOUHANGUN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_SYOUHAN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(小班, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_SYOUHAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_EDAHAN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(枝班, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_EDAHAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_OOAZA] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(大字, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_OOAZA] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_AZA] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(字, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_AZA] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                    if (pKey.m_bKey[AST_EXT_CHIBAN] == true)
                    {
                        if (bExistKey == true)
                        {
                            strSQL = strSQL + " AND ";
                        }
                        String sWhere = "(StrComp(地番, '";
                        sWhere = sWhere + (pKey.m_strData[AST_EXT_CHIBAN] ?? "").Replace("'", "''");
                        sWhere = sWhere + "', 0) = 0)";
                        strSQL = strSQL + sWhere;
                        bExistKey = true;
                    }
                }
                // For a non-Jet type, strSQL is empty here and the failure happens at
                // ExecuteNonQuery.
                oleDbCommand = new OleDbCommand(strSQL, connection); /* */

                // パラメータを設定する
                amountOfPara = pAssistMDBOne.m_datas.Count;
                // Parameters must be added in the SET list's order, because "?" markers bind by
                // position.
                for (a = 0; a < amountOfPara; a++)
                {
                    CSAssistOneLineWriteOfField oneData = ((CSAssistOneLineWriteOfField)pAssistMDBOne.m_datas[a]);
                    string fieldName = oneData.m_Head;
                    string s_type = oneData.m_DB_Fieldtype;
                    s_type = s_type.ToLower();
                    // Type dispatch is the same as in SetAssistDatabaseRecordAs: "integer", "text"
                    // and "double" in any letter case pick the value field to send.
                    if (s_type.CompareTo("integer") == 0)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, oneData.m_ValueOfInt32));
                    }
                    else if (s_type.CompareTo("text") == 0)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, oneData.m_ValueOfString));
                    }
                    else if (s_type.CompareTo("double") == 0)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(fieldName, oneData.m_ValueOfDouble));
                    }
                    else
                    {
                        // An unknown type stops the call before the update runs, returns a fixed
                        // message and leaves err_code at 0.
                        connection.Close();
                        return "field type error ADS-324e";
                    }
                }

                // The affected-row count is discarded, so a key that matches no row still returns
                // "" and err_code 0.
                oleDbCommand.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                err_code = -2;
                error_mes = e.ToString();
            }

            connection.Close();
            return error_mes;
        }

        /// <summary>
        /// Joins the names of entries with m_RequestFlag set, in list order; fields A (on), B (off)
        /// and C (on) give "A,C". If no entry is flagged, the result is "" and the SELECT built
        /// from it fails.
        /// </summary>
        public String MakeSelectgetField_MDB(System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls)
        {
            System.Text.StringBuilder selectList = new System.Text.StringBuilder("");

            foreach (_CSDb2FiledAndSendData pData in pAssistMDBAlls)
            {
                if (pData.m_RequestFlag == false)
                {
                    continue;
                }
                // The comma is written only once the builder is non-empty, so no leading comma
                // appears even when early entries are skipped.
                if (selectList.Length != 0)
                {
                    selectList.Append(",");
                }
                selectList.Append(pData.m_FldName);
            }
            return selectList.ToString();
        }


        /// <summary>
        /// Builds a select list in which requested fields are joined in Access with + "," + into
        /// concatenated columns named CONE1, CONE2 and so on, each holding at most 50 fields.
        /// GetAssistDatabaseRecordAllsDB3 reads these columns and joins them again with commas.
        /// </summary>
        public String MakeSelectgetField_MDB_AS(System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls)
        {
            Int32 fieldCount = 0;
            Int32 aliasNo = 1;
            System.Text.StringBuilder selectList = new System.Text.StringBuilder("");

            foreach (_CSDb2FiledAndSendData pData in pAssistMDBAlls)
            {
                if (pData.m_RequestFlag == false)
                {
                    continue;
                }

                // The first requested field only opens a parenthesis. Later fields either add the
                // separator expression or, when the current group already holds 50 fields, close
                // it and start the next alias.
                if (selectList.Length != 0)
                {
                    // フィールド数が多すぎた場合、分割して返す

                    if (fieldCount == 50)
                    {
                        // Example: with 120 requested fields, groups of 50, 50 and 20 become
                        // CONE1, CONE2 and CONE3. fieldCount restarts at 0 and is raised to 1 by
                        // the field that opens the new group.
                        selectList.Append(") AS CONE" + aliasNo.ToString() + ", (");
                        fieldCount = 0;
                        aliasNo++;
                    }
                    else
                    {
                        // The SQL fragment is +","+, so adjacent values are separated by a literal
                        // comma in the database's result.
                        selectList.Append("+\",\"+");
                    }
                }
                else
                {
                    selectList.Append("(");
                }
                // 数値型の場合は文字列型に変換
                if (pData.m_DB_Fieldtype != _CSDb2FiledAndSendData.DB2_TYPE_TEXT)
                {
                    selectList.Append("STR(" + pData.m_FldName + ")");
                }
                else
                {
                    // When any field of a group is Null, Access + makes that whole group's value
                    // Null. Convert.ToString later turns it into an empty string.
                    selectList.Append(pData.m_FldName);
                }
                fieldCount++;
            }
            // Closes the last group. An empty builder means no field was requested, and "" is
            // returned.
            if (selectList.Length > 0)
            {
                selectList.Append(") AS CONE" + aliasNo.ToString());
            }

            return selectList.ToString();
        }

        /// <summary>
        /// ANDs an equality test for every entry flagged m_KensakuKey. Example: A as text "x'y" and
        /// B as int32 5 give "(A= 'x''y') AND (B= 5)". Returns "" when no key is flagged, and
        /// callers then omit WHERE.
        /// </summary>
        public String MakeWhereField_MDB(System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls)
        {
            System.Text.StringBuilder whereClause = new System.Text.StringBuilder("");

            foreach (_CSDb2FiledAndSendData pData in pAssistMDBAlls)
            {
                if (pData.m_KensakuKey == false)
                {
                    continue;
                }
                if (whereClause.Length != 0)
                {
                    whereClause.Append(" AND ");
                }
                // Text values are quoted with single quotes doubled, and null becomes ''. Integer
                // values are written as plain digits.
                if (pData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_TEXT)
                {
                    String sWhere = "("+pData.m_FldName;
                    sWhere = sWhere + "= '";
                    sWhere = sWhere + (pData.m_ValueOfString ?? "").Replace("'", "''");
                    sWhere = sWhere + "')";
                    whereClause.Append(sWhere);
                }
                else if(pData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_INT32)
                {
                    String sWhere = "(" + pData.m_FldName;
                    sWhere = sWhere + "= ";
                    sWhere = sWhere + pData.m_ValueOfInt32;
                    sWhere = sWhere + ")";
                    whereClause.Append(sWhere);
                }
                else
                {
                    String sWhere = "(" + pData.m_FldName;
                    sWhere = sWhere + "= ";
                    sWhere = sWhere + pData.m_ValueOfDouble;
                    sWhere = sWhere + ")";
                    whereClause.Append(sWhere);
                }
            }
            return whereClause.ToString();
        }

        /// <summary>
        /// Runs a SELECT built from the requested and key fields of pAssistMDBAlls. Each result row
        /// is appended to DbReceives as one StringBuilder of comma-joined values. The caller's list
        /// is added to, not cleared first.
        /// </summary>
        public String GetAssistDatabaseRecordAllsDB2(
            System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls,
            System.Collections.Generic.List<System.Text.StringBuilder> DbReceives,
            ref System.Int32 err_code)
        {
            err_code = 0;
            /* 取得件数。 */
            Int32 reqCount = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---

            try
            {
                OleDbCommand oleDbCommand = null;

                string strSQL="";
                // SQL is built only for the Jet type. Otherwise the empty statement fails at
                // ExecuteReader, which returns exception text with err_code 0.
                if (m_DBType == DBTYPE_JET)
                {
                    /* 最初の部分 */
                    strSQL = "SELECT " + this.MakeSelectgetField_MDB(pAssistMDBAlls);
                    strSQL += " FROM " + m_TableName;

                    /* Whereの部分 */
                    String strWhere = this.MakeWhereField_MDB(pAssistMDBAlls);
                    if (strWhere.Length > 0)
                    {
                        strSQL += " where " + strWhere;
                    }
                }

                System.Data.OleDb.OleDbDataReader dataReader = null;
                oleDbCommand = new OleDbCommand(strSQL, connection);

                Int32 nMax = 0;
                try
                {
                    dataReader = oleDbCommand.ExecuteReader();
                    nMax = dataReader.FieldCount;
                }
                catch (Exception e)
                {
                    connection.Close();
                    return e.ToString();
                }

                // Each row's builder is added to DbReceives before it is filled, so a row
                // abandoned midway remains in the list partly written.
                while (dataReader.Read())
                {
                    System.Text.StringBuilder line = new System.Text.StringBuilder();
                    DbReceives.Add(line);

                    // Fields appear in select order separated by ","; a null leaves an empty slot.
                    // Example: "A", null, 3 gives "A,,3". Commas inside text values are copied
                    // unchanged.
                    for (Int32 i = 0; i < nMax; i++)
                    {
                        if (i != 0)
                        {
                            line.Append(",");
                        }

                        // The column's .NET type name chooses the getter. Access text maps to
                        // System.String, long integer to System.Int32 and double to System.Double;
                        // other types such as dates take the else branch.
                        String sType = dataReader.GetFieldType(i).ToString();
                        if (sType.CompareTo("System.String") == 0)
                        {
                            if (dataReader.IsDBNull(i) == false)
                            {
                                line.Append(dataReader.GetString(i));
                            }
                        }
                        else if (sType.CompareTo("System.Int32") == 0)
                        {
                            if (dataReader.IsDBNull(i) == false)
                            {
                                line.Append(dataReader.GetInt32(i));
                            }
                        }
                        else if (sType.CompareTo("System.Double") == 0)
                        {
                            if (dataReader.IsDBNull(i) == false)
                            {
                                line.Append(dataReader.GetDouble(i));
                            }
                        }
                        else
                        {
                            // An unsupported column type ends the read, returns a fixed message
                            // with err_code 0, and leaves earlier rows in DbReceives.
                            dataReader.Close();
                            connection.Close();
                            return "対応しない型のフィールド発見";
                        }
                    }
                    reqCount++;
                }
                // No rows gives the literal "0件" as the result and leaves DbReceives unchanged.
                if (reqCount == 0)
                {
                    error_mes = "0件";
                }
            }
            catch (Exception e)
            {
                err_code = -2;
                error_mes = e.ToString();
            }
            connection.Close();
            return error_mes;
        }


        /// <summary>
        /// Does the same job as GetAssistDatabaseRecordAllsDB2, but selects the CONE group columns
        /// from MakeSelectgetField_MDB_AS through the wrapper's DataTable, then joins the groups
        /// with commas. Each requested field therefore still ends up as one comma-separated slot
        /// per row.
        /// </summary>
        public String GetAssistDatabaseRecordAllsDB3(
            System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls,
            System.Collections.Generic.List<System.Text.StringBuilder> DbReceives,
            ref System.Int32 err_code)
        {
            string error_mes = "";
            err_code = 0;
            /* 取得件数。 */
            Int32 reqCount = 0;
            DataTable pTable = new DataTable();

            try
            {
                // The wrapper is built from m_SourceDBPath alone, so m_DBType is not consulted and
                // the SELECT is built for any type. The using block disposes the wrapper once the
                // table has been fetched.
                using (CSBeFrameworkT.Class.OleDbWrapperT conFormat = new CSBeFrameworkT.Class.OleDbWrapperT(this.m_SourceDBPath))
                {
                    conFormat.Open();

                    OleDbCommand pCommand = new OleDbCommand();
                    try
                    {
                        /* 最初の部分 */
                        System.Text.StringBuilder sbString = new System.Text.StringBuilder();
                        sbString.Append("SELECT " + this.MakeSelectgetField_MDB_AS(pAssistMDBAlls));

                        sbString.Append(" FROM " + m_TableName);

                        /* Whereの部分 */
                        String strWhere = this.MakeWhereField_MDB(pAssistMDBAlls);
                        if (strWhere.Length > 0)
                        {
                            sbString.Append(" where " + strWhere);
                        }

                        pCommand.CommandText = sbString.ToString();
                        // The command is given only its text; the query runs through the wrapper's
                        // GetDataTable2.
                        pTable = conFormat.GetDataTable2(pCommand);
                    }
                    catch (Exception e)
                    {
                        // A failing query sets -2, and the row copy below is then skipped because
                        // err_code is no longer 0.
                        err_code = -2;
                        error_mes = e.ToString();
                    }
                    finally
                    {
                        // Runs whether or not the query failed, so the command is disposed before
                        // the wrapper's using block ends.
                        pCommand.Dispose();
                        pCommand = null;
                    }
                }

                // Rows are copied only when the query succeeded. A failure in the wrapper's
                // constructor or Open skips straight to the outer catch with -2.
                if (err_code == 0)
                {
                    foreach(DataRow rows in pTable.Rows)
                    {
                        Int32 nMax = rows.ItemArray.Length;
                        System.Text.StringBuilder line = new System.Text.StringBuilder();
                        DbReceives.Add(line);

                        // Each item is one CONE group that already holds comma-joined values.
                        // Joining groups with "," therefore yields one flat comma list per row,
                        // and Convert.ToString turns a Null group into "".
                        for (Int32 i = 0; i < nMax; i++)
                        {
                            if (i != 0)
                            {
                                line.Append(",");
                            }

                            line.Append(Convert.ToString(rows[i]));
                        }
                        reqCount++;
                    }
                    // An empty table gives the literal "0|件" result only on the success path.
                    if (reqCount == 0)
                    {
                        error_mes = "0件";
                    }
                }
            }
            catch (Exception e)
            {
                err_code = -2;
                error_mes = e.ToString();
            }
            finally
            {
                // The table is disposed on every path, including after an exception.
                pTable.Dispose();
                pTable = null;
            }
            return error_mes;
        }


        /// <summary>
        /// Inserts every record of pAllRecords into the columns listed by pAssistMDBAlls inside one
        /// transaction. Rows that fail are reported, while the rest are committed. Each record's
        /// m_datas holds the raw column values in the same order as pAssistMDBAlls.
        /// </summary>
        public String InsertDBRecordAll(
            System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls,
            System.Collections.Generic.List<CSAssistOneLineWrite> pAllRecords,
            ref System.Int32 err_code)
        {
            err_code = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---トランザクションの開始
            OleDbTransaction tran = connection.BeginTransaction();//トランザクションの開始
            // Loop indexes j and k and recordCount are declared before the try, so they stay in
            // scope for the whole method.
            int j, k;
            int recordCount = 0;

            try
            {
                OleDbCommand oleDbCommand = null;

                int i;
                // カラムの数を取得。

                int total = pAssistMDBAlls.Count;
                string columnList = "";
                string placeholders = "";
                string[] sType = new string[total];

                // Every entry becomes a column here, whether or not its request or key flags are
                // set.
                for (i = 0; i < total; i++)
                {
                    if (i != 0)
                    {
                        columnList = columnList + ",";
                        placeholders = placeholders + ",";
                    }
                    _CSDb2FiledAndSendData oneData = pAssistMDBAlls[i];
                    String fieldName = oneData.m_FldName;
                    columnList = columnList + fieldName;
                    placeholders = placeholders + "?";

                    // sType records a .NET type name per column. It is used below only as the
                    // parameter's name, while the provider takes the parameter type from the value
                    // itself.
                    if (oneData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_TEXT)
                    {
                        sType[i] = "System.String";
                    }
                    else if (oneData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_INT32)
                    {
                        sType[i] = "System.Int32";
                    }
                    else if (oneData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_DOUBLE)
                    {
                        sType[i] = "System.Double";
                    }
                    else
                    {
                        // An unsupported field type returns before any insert runs, with err_code
                        // still 0.
                        connection.Close();
                        return "対応しない型のフィールド";
                    }
                }


                oleDbCommand = new OleDbCommand("insert into " + this.m_TableName +
                    "(" + columnList +
                    ") values(" + placeholders + ")", connection); /* */

                // The command has to be enlisted in the open transaction; without this, executing
                // it on a connection with a pending transaction throws.
                oleDbCommand.Transaction = tran;

                recordCount = pAllRecords.Count;

                for (j = 0; j < recordCount; j++)
                {
                    CSAssistOneLineWrite pRecord = pAllRecords[j];

                    int max = pRecord.m_datas.Count;
                    // The k-th value binds to the k-th "?" marker. A record with more values than
                    // columns makes sType[k] throw, and the outer catch rolls back every row with
                    // -2.
                    for (k = 0; k < max; k++)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[k], pRecord.m_datas[k]));
                    }
                    try
                    {
                        oleDbCommand.ExecuteNonQuery();
                    }
                    catch (Exception e)
                    {
                        // The loop continues after a failed row. From the second row on, that
                        // row's 地番 value followed by CRLF is appended, while a failure on the
                        // first row only sets -5. Example: rows 3 and 7 fail with 地番 "12-1" and
                        // "15", giving "12-1\r\n15\r\n".
                        if (j > 0)
                        {
                            /* 地番を取得 */
                            Int32 fieldIndex;
                            String lotNumber = "";

                            int fieldCount = pAssistMDBAlls.Count;
                            for (fieldIndex = 0; fieldIndex < fieldCount; fieldIndex++)
                            {
                                if (pAssistMDBAlls[fieldIndex].m_FldName == "地番")
                                {
                                    lotNumber = pRecord.m_datas[fieldIndex].ToString();
                                    break;
                                }
                            }
                            String messageLine = lotNumber + "\r\n";
                            error_mes = error_mes + messageLine;
                        }
                        err_code = -5;
                    }
                    // The same command is reused for each record, so its parameters must be
                    // cleared; otherwise the next record's values would be added after the old
                    // ones.
                    oleDbCommand.Parameters.Clear();
                }
                //---トランザクションのコミット
                tran.Commit();//                
            }
            catch (Exception e)
            {
                //---トランザクションのロールバック 
                tran.Rollback();
                // Only an exception outside the per-row try reaches here. It undoes every insert
                // of this call and replaces any per-row messages with the exception text.
                err_code = -2;
                error_mes = "";
                error_mes = e.ToString();
            }

            connection.Close();
            return error_mes;
        }


        /// <summary>
        /// For each record, counts the table rows matching its key values. If more than one
        /// matches, the batch stops with err_code -1. Otherwise the record is written over the
        /// matching row. With bRollback set, stopping on a duplicate undoes all earlier updates; if
        /// not set, they are committed.
        /// </summary>
        public String UpdateDBRecordAll(
            System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls,
            System.Collections.Generic.List<CSAssistOneLineWrite> pAllRecords,
            CSAstDataKeyIO pKey,
            Boolean bRollback,
            ref System.Int32 err_code)
        {
            err_code = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---トランザクションの開始
            OleDbTransaction tran = connection.BeginTransaction();//トランザクションの開始
            // The current cursor is saved and restored in the finally block, so the wait cursor
            // never outlives the call.
            System.Windows.Forms.Cursor currCursor = System.Windows.Forms.Cursor.Current;
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            try
            {
                int j;
                OleDbCommand oleDbCommand = null;

                Boolean bExistKey = false;
                // Holds, per AST_EXT_ index, the position of that key column in each record, so
                // key values can be read straight out of m_datas.
                Int32[] keyFieldIndexes = new Int32[AST_EXT_TOTAL];

                // カラムの数を取得。
                bExistKey = false;
                // The COUNT query uses "?" markers in the fixed order 林班, 小班群, 小班, 枝班, 大字, 字, 地番,
                // and the loop below adds key parameters in that same order. With no key selected,
                // the text ends in " WHERE " and the first count fails with -2.
                String countSql = "SELECT COUNT(*) FROM " + m_TableName;
                String whereClause = " WHERE ";
                if (pKey.m_bKey[AST_EXT_RINHAN] == true)
                {
                    whereClause = whereClause + "(StrComp(林班, ?, 0) = 0)";
                    bExistKey = true;
                }
                if (pKey.m_bKey[AST_EXT_SYOUHANGUN] == true)
                {
                    if (bExistKey == true)
                    {
                        whereClause = whereClause + " AND ";
                    }
                    whereClause = whereClause + "(StrComp(小班群, ?, 0) = 0)";
                    bExistKey = true;
                }
                if (pKey.m_bKey[AST_EXT_SYOUHAN] == true)
                {
                    if (bExistKey == true)
                    {
                        whereClause = whereClause + " AND ";
                    }
                    whereClause = whereClause + "(StrComp(小班, ?, 0) = 0)";
                    bExistKey = true;
                }
                if (pKey.m_bKey[AST_EXT_EDAHAN] == true)
                {
                    if (bExistKey == true)
                    {
                        whereClause = whereClause + " AND ";
                    }
                    whereClause = whereClause + "(StrComp(枝班, ?, 0) = 0)";
                    bExistKey = true;
                }
                if (pKey.m_bKey[AST_EXT_OOAZA] == true)
                {
                    if (bExistKey == true)
                    {
                        whereClause = whereClause + " AND ";
                    }
                    whereClause = whereClause + "(StrComp(大字, ?, 0) = 0)";
                    bExistKey = true;
                }
                if (pKey.m_bKey[AST_EXT_AZA] == true)
                {
                    if (bExistKey == true)
                    {
                        whereClause = whereClause + " AND ";
                    }
                    whereClause = whereClause + "(StrComp(字, ?, 0) = 0)";
                    bExistKey = true;
                }
                if (pKey.m_bKey[AST_EXT_CHIBAN] == true)
                {
                    if (bExistKey == true)
                    {
                        whereClause = whereClause + " AND ";
                    }
                    whereClause = whereClause + "(StrComp(地番, ?, 0) = 0)";
                    bExistKey = true;
                }
                String countQuery = countSql + whereClause;

                oleDbCommand = new OleDbCommand(countQuery, connection);

                // GetFieldIndex returns m_FldOutIndex, so each key field's out-index must equal
                // its position in pAssistMDBAlls and in each record. A selected key that is
                // missing gives -1, and indexing with -1 throws, rolls back and gives -2.
                keyFieldIndexes[AST_EXT_RINHAN] = GetFieldIndex(pAssistMDBAlls, "林班");
                keyFieldIndexes[AST_EXT_SYOUHANGUN] = GetFieldIndex(pAssistMDBAlls, "小班群");
                keyFieldIndexes[AST_EXT_SYOUHAN] = GetFieldIndex(pAssistMDBAlls, "小班");
                keyFieldIndexes[AST_EXT_EDAHAN] = GetFieldIndex(pAssistMDBAlls, "枝班");
                keyFieldIndexes[AST_EXT_OOAZA] = GetFieldIndex(pAssistMDBAlls, "大字");
                keyFieldIndexes[AST_EXT_AZA] = GetFieldIndex(pAssistMDBAlls, "字");
                keyFieldIndexes[AST_EXT_CHIBAN] = GetFieldIndex(pAssistMDBAlls, "地番");

                int i;
                // カラムの数を取得。

                int total = pAssistMDBAlls.Count;
                String[] sType = new String[total];
                bExistKey = false;

                // bExistKey is reused here as a "first item written" flag. Example: fields A and B
                // with key 地番 give "UPDATE T SET A = ?, B = ? WHERE (StrComp(地番, ?, 0) = 0)".
                String strSQL = "UPDATE ";
                strSQL = strSQL + m_TableName;
                strSQL = strSQL + " SET ";

                for (i = 0; i < total; i++)
                {
                    _CSDb2FiledAndSendData oneData = pAssistMDBAlls[i];


                    if (oneData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_TEXT)
                    {
                        sType[i] = "System.String";
                    }
                    else if (oneData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_INT32)
                    {
                        sType[i] = "System.Int32";
                    }
                    else if (oneData.m_DB_Fieldtype == _CSDb2FiledAndSendData.DB2_TYPE_DOUBLE)
                    {
                        sType[i] = "System.Double";
                    }
                    else
                    {
                        // An unsupported field type returns before any row is counted or updated,
                        // and err_code stays 0.
                        connection.Close();
                        return "対応しない型のフィールド";
                    }

                    if (bExistKey == true)
                    {
                        strSQL = strSQL + ", ";
                    }

                    strSQL = strSQL + oneData.m_FldName;
                    strSQL = strSQL + " = ?";

                    bExistKey = true;
                }
                strSQL = strSQL + whereClause;
                OleDbCommand updateCommand = null;
                updateCommand = new OleDbCommand(strSQL, connection);      // UPDATE CMD

                // トランザクションの設定
                updateCommand.Transaction = tran;
                // Both the count and the update must run inside the transaction, so the count sees
                // updates already made in this batch.
                oleDbCommand.Transaction = tran;

                int recordCount = pAllRecords.Count;

                Int32 dispDef = 100;
                Boolean dispFlag = false;

                AssAccDriveCS.ProgressForm pProgressForm = null;
                // The progress window appears only for batches over 1000 records. Its text is
                // refreshed every dispDef (100) records, while the bar steps once per record.
                if (recordCount > 1000)
                {
                    dispFlag = true;
                    /* プログレスバー表示 */
                    pProgressForm = new AssAccDriveCS.ProgressForm();
                    pProgressForm.ProgressMax = recordCount;
                    pProgressForm.ProgressMin = 0;
                    pProgressForm.ProgressStep = 1;
                    pProgressForm.ProgressValue = 0;
                    pProgressForm.Comment   = "DB更新中";
                    pProgressForm.Show();
                }

                for (j = 0; j < recordCount; j++)
                {
                    if (dispFlag == true)
                    {
                        /* プログレスバー表示 */
                        if (j % dispDef == 0)
                        {
                            String progressText = j.ToString() + " / " + recordCount.ToString();
                            pProgressForm.stringCount = progressText;
                        }
                        pProgressForm.PerformStep();
                    }
                    CSAssistOneLineWrite pRecord = pAllRecords[j];

                    // 一件新規のキー値で該当があるか
                    if (pKey.m_bKey[AST_EXT_RINHAN] == true)
                    {
                        // Each selected key's value is taken from the record at that key's index,
                        // in the same fixed order as the markers in the count query.
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_RINHAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_RINHAN]]));
                    }
                    if (pKey.m_bKey[AST_EXT_SYOUHANGUN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_SYOUHANGUN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_SYOUHANGUN]]));
                    }
                    if (pKey.m_bKey[AST_EXT_SYOUHAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_SYOUHAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_SYOUHAN]]));
                    }
                    if (pKey.m_bKey[AST_EXT_EDAHAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_EDAHAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_EDAHAN]]));
                    }
                    if (pKey.m_bKey[AST_EXT_OOAZA] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_OOAZA]], pRecord.m_datas[keyFieldIndexes[AST_EXT_OOAZA]]));
                    }
                    if (pKey.m_bKey[AST_EXT_AZA] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_AZA]], pRecord.m_datas[keyFieldIndexes[AST_EXT_AZA]]));
                    }
                    if (pKey.m_bKey[AST_EXT_CHIBAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_CHIBAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_CHIBAN]]));
                    }
                    // Jet returns COUNT(*) as an Int32. A count of 0 still goes on to the UPDATE,
                    // which then changes no row and inserts nothing.
                    Int32 count = (Int32)oleDbCommand.ExecuteScalar();

                    // More than one matching row means the key does not pick out a single record,
                    // so the batch stops here, at record j.
                    if(count > 1)
                    {
                        // データベースのキーに重複があります
                        error_mes = "現在のｷｰ設定で重複ﾚｺｰﾄﾞ発見\nｲﾝﾎﾟｰﾄの上書き処理を中止します。\n\n";
                        if (bRollback == false)
                        {
                            // Without rollback, the j records before this one stay updated, and
                            // the message reports that number.
                            error_mes = error_mes + "上書き成功数：" + j.ToString() + "\n";
                        }
                        error_mes = error_mes + "重複個数：" + count.ToString() + "\n";

                        error_mes = error_mes + "重複ｷｰ\n";
                        if (pKey.m_bKey[AST_EXT_RINHAN] == true)
                        {
                            error_mes = error_mes + "林班：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_RINHAN]] + "\"\n";
                        }
                        if (pKey.m_bKey[AST_EXT_SYOUHANGUN] == true)
                        {
                            error_mes = error_mes + "小班群：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_SYOUHANGUN]] + "\"\n";
                        }
                        if (pKey.m_bKey[AST_EXT_SYOUHAN] == true)
                        {
                            error_mes = error_mes + "小班：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_SYOUHAN]] + "\"\n";
                        }
                        if (pKey.m_bKey[AST_EXT_EDAHAN] == true)
                        {
                            error_mes = error_mes + "枝班：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_EDAHAN]] + "\"\n";
                        }
                        if (pKey.m_bKey[AST_EXT_OOAZA] == true)
                        {
                            error_mes = error_mes + "大字：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_OOAZA]] + "\"\n";
                        }
                        if (pKey.m_bKey[AST_EXT_AZA] == true)
                        {
                            error_mes = error_mes + "字：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_AZA]] + "\"\n";
                        }
                        if (pKey.m_bKey[AST_EXT_CHIBAN] == true)
                        {
                            error_mes = error_mes + "地番：\"" + pRecord.m_datas[keyFieldIndexes[AST_EXT_CHIBAN]] + "\"\n";
                        }

                        // -1 here means a duplicate key, which is the same code used for an Open
                        // failure. Both branches leave the loop at once.
                        err_code = -1;
                        if (bRollback == true)
                        {
                            error_mes = error_mes + "\nﾃﾞｰﾀの変更はしておりません。\n";
                            break;
                        }
                        else
                        {
                            // 重複があったら終了してダイアログで不一致をつたえる。
                            break;
                        }
                    }
                    else
                    {
                        // The count parameters are cleared only on this branch. The duplicate
                        // branch exits the loop, so its leftover parameters are never reused.
                        oleDbCommand.Parameters.Clear();


                        int l, lMax;
                        // カラムの数を取得。
                        lMax = pRecord.m_datas.Count;
                        // Parameters are the record's values for the SET list in field order, then
                        // the key values again for the WHERE markers. With 10 fields and 2 keys,
                        // that gives 12 parameters.
                        for (l = 0; l < lMax; l++)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[l], pRecord.m_datas[l]));
                        }
                        // 一件新規のキー値で該当があるか
                        if (pKey.m_bKey[AST_EXT_RINHAN] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_RINHAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_RINHAN]]));
                        }
                        if (pKey.m_bKey[AST_EXT_SYOUHANGUN] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_SYOUHANGUN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_SYOUHANGUN]]));
                        }
                        if (pKey.m_bKey[AST_EXT_SYOUHAN] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_SYOUHAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_SYOUHAN]]));
                        }
                        if (pKey.m_bKey[AST_EXT_EDAHAN] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_EDAHAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_EDAHAN]]));
                        }
                        if (pKey.m_bKey[AST_EXT_OOAZA] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_OOAZA]], pRecord.m_datas[keyFieldIndexes[AST_EXT_OOAZA]]));
                        }
                        if (pKey.m_bKey[AST_EXT_AZA] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_AZA]], pRecord.m_datas[keyFieldIndexes[AST_EXT_AZA]]));
                        }
                        if (pKey.m_bKey[AST_EXT_CHIBAN] == true)
                        {
                            updateCommand.Parameters.Add(new OleDbParameter(sType[keyFieldIndexes[AST_EXT_CHIBAN]], pRecord.m_datas[keyFieldIndexes[AST_EXT_CHIBAN]]));
                        }
                        try
                        {
                            updateCommand.ExecuteNonQuery();
                        }
                        catch (Exception e)
                        {
                            // As in InsertDBRecordAll, a failed row is reported by its 地番 value
                            // from the second row on, is marked -5, and the loop continues.
                            if (j > 0)
                            {
                                /* 地番を取得 */
                                Int32 fieldIndex;
                                String lotNumber = "";

                                int fieldCount = pAssistMDBAlls.Count;
                                for (fieldIndex = 0; fieldIndex < fieldCount; fieldIndex++)
                                {
                                    if (pAssistMDBAlls[fieldIndex].m_FldName == "地番")
                                    {
                                        lotNumber = pAllRecords[j].m_datas[fieldIndex].ToString();
                                        break;
                                    }
                                }
                                String messageLine = lotNumber + "\r\n";
                                error_mes = error_mes + messageLine;
                            }
                            err_code = -5;
                        }
                        // Cleared so that the next record's SET and key values start again from
                        // the first marker.
                        updateCommand.Parameters.Clear();
                    }
                }
                //---トランザクションのコミット
                if (err_code == -1 && bRollback == true)
                {
                    tran.Rollback();//    追加を取り消す 
                }
                else
                {
                    tran.Commit();//    ４）最後に書込
                }

                // The progress window is closed only on this normal path, after the commit or
                // rollback.
                if(dispFlag == true && pProgressForm.IsShowing == true)
                {
                    pProgressForm.Close();
                }
            }
            catch (Exception e)
            {
                //---トランザクションのロールバック 
                tran.Rollback();   // ５）失敗
                // Any other exception undoes the whole batch, and its text replaces any per-row or
                // duplicate message.
                err_code = -2;
                error_mes = "";
                error_mes = e.ToString();
            }
            finally
            {
                // Restores the saved cursor on every path out of the try.
                System.Windows.Forms.Cursor.Current = currCursor;
            }
            connection.Close();
            return error_mes;
        }

        /// <summary>
        /// Deletes, inside one transaction, the rows matching each key set in paKeyIO. The key
        /// columns used come from the first element's flags. Failed keys are listed in the result,
        /// and deletions that succeeded are committed.
        /// </summary>
        public String DeleteDBRecord(
            System.Collections.Generic.List<CSAstDataKeyIO> paKeyIO,
            ref System.Int32 err_code)
        {
            // Returns "NonData" before err_code is assigned, so the caller's err_code keeps its
            // previous value on this path.
            if( paKeyIO.Count == 0)
            {
                /* 対象データが無いので戻る */
                return "NonData";
            }

            err_code = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();
            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---トランザクションの開始
            OleDbTransaction tran = connection.BeginTransaction();//トランザクションの開始
            System.Windows.Forms.Cursor currCursor = System.Windows.Forms.Cursor.Current;
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

            AssAccDriveCS.ProgressForm pProgressForm = null;
            Boolean dispFlag = false;
            try
            {
                /* まずは、削除キーを作成する。 */



                int k;

                int total = paKeyIO.Count;

                // As in UpdateDBRecordAll, the progress window appears only for more than 1000
                // keys and its text is refreshed every 100.
                if (total > 1000)
                {
                    dispFlag = true;
                    /* プログレスバー表示 */
                    pProgressForm = new AssAccDriveCS.ProgressForm();
                    pProgressForm.ProgressMax = total;
                    pProgressForm.ProgressMin = 0;
                    pProgressForm.ProgressStep = 1;
                    pProgressForm.ProgressValue = 0;
                    pProgressForm.Comment = "DB削除中";
                    pProgressForm.Show();
                }

                String strSQL = "DELETE FROM " + m_TableName + " ";
                // The WHERE shape is fixed from the first key object's flags, so every element
                // must select the same key columns. Flags set only on later elements are ignored.
                CSAstDataKeyIO pOneRec = paKeyIO[0];

                String strWhere_For = " WHERE ";
                String strWhere = "";
                if (pOneRec.m_bKey[AST_EXT_RINHAN] == true)
                {
                    strWhere = strWhere + "(StrComp(林班, ?, 0) = 0)";
                }
                if (pOneRec.m_bKey[AST_EXT_SYOUHANGUN] == true)
                {
                    // " AND " is added only when some clause is already present, so the first
                    // selected key needs no prefix whichever key it is.
                    if (strWhere.Length != 0)
                    {
                        // １件目じゃなかったら、ANDで接続
                        strWhere = strWhere + " AND ";
                    }
                    strWhere = strWhere + "(StrComp(小班群, ?, 0) = 0)";
                }
                if (pOneRec.m_bKey[AST_EXT_SYOUHAN] == true)
                {
                    if (strWhere.Length != 0)
                    {
                        strWhere = strWhere + " AND ";
                    }
                    strWhere = strWhere + "(StrComp(小班, ?, 0) = 0)";
                }
                if (pOneRec.m_bKey[AST_EXT_EDAHAN] == true)
                {
                    if (strWhere.Length != 0)
                    {
                        strWhere = strWhere + " AND ";
                    }
                    strWhere = strWhere + "(StrComp(枝班, ?, 0) = 0)";
                }
                if (pOneRec.m_bKey[AST_EXT_OOAZA] == true)
                {
                    if (strWhere.Length != 0)
                    {
                        strWhere = strWhere + " AND ";
                    }
                    strWhere = strWhere + "(StrComp(大字, ?, 0) = 0)";
                }
                if (pOneRec.m_bKey[AST_EXT_AZA] == true)
                {
                    if (strWhere.Length != 0)
                    {
                        strWhere = strWhere + " AND ";
                    }
                    strWhere = strWhere + "(StrComp(字, ?, 0) = 0)";
                }
                if (pOneRec.m_bKey[AST_EXT_CHIBAN] == true)
                {
                    if (strWhere.Length != 0)
                    {
                        strWhere = strWhere + " AND ";
                    }
                    strWhere = strWhere + "(StrComp(地番, ?, 0) = 0)";
                }
                // With no flag set on the first element, the statement ends in " WHERE " and the
                // first execution fails with its key reported.
                strSQL = strSQL + strWhere_For + strWhere;

                OleDbCommand oleDbCommand = null;
                oleDbCommand = new OleDbCommand(strSQL, connection);
                // トランザクションの設定
                oleDbCommand.Transaction = tran;

                for (k = 0; k < total; k++)
                {
                    CSAstDataKeyIO pOneRecLoop = paKeyIO[k];

                    /* プログレスバー表示 */
                    if (dispFlag == true)
                    {
                        if (k % 100 == 0)
                        {
                            String progressText = k.ToString() + " / " + total.ToString();
                            pProgressForm.stringCount = progressText;
                        }
                        pProgressForm.PerformStep();
                    }

                    // Every key value is sent as a string parameter, in the marker order 林班 to 地番
                    // and under the first element's flags.
                    if (pOneRec.m_bKey[AST_EXT_RINHAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_RINHAN]));
                    }
                    if (pOneRec.m_bKey[AST_EXT_SYOUHANGUN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_SYOUHANGUN]));
                    }
                    if (pOneRec.m_bKey[AST_EXT_SYOUHAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_SYOUHAN]));
                    }
                    if (pOneRec.m_bKey[AST_EXT_EDAHAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_EDAHAN]));
                    }
                    if (pOneRec.m_bKey[AST_EXT_OOAZA] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_OOAZA]));
                    }
                    if (pOneRec.m_bKey[AST_EXT_AZA] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_AZA]));
                    }
                    if (pOneRec.m_bKey[AST_EXT_CHIBAN] == true)
                    {
                        oleDbCommand.Parameters.Add(new OleDbParameter("System.String", pOneRecLoop.m_strData[AST_EXT_CHIBAN]));
                    }
                    try
                    {
                        // A key that matches no row deletes nothing and is not reported, because
                        // only exceptions count as failures here.
                        oleDbCommand.ExecuteNonQuery();
                    }
                    catch (Exception e)
                    {
                        /* 削除できなかったキー値をつなげる */
                        String delete_key = "";
                        // The failed keys are joined with commas in marker order, one line per
                        // failure. Example: 林班 "3" and 地番 "12" give "3,12\r\n".
                        if (pOneRec.m_bKey[AST_EXT_RINHAN] == true)
                        {
                            delete_key = pOneRecLoop.m_strData[AST_EXT_RINHAN];     // 林班
                        }
                        if (pOneRec.m_bKey[AST_EXT_SYOUHANGUN] == true)
                        {
                            if (delete_key.Length != 0)
                            {
                                delete_key = delete_key + ",";
                            }
                            delete_key = delete_key + pOneRecLoop.m_strData[AST_EXT_SYOUHANGUN];
                        }
                        if (pOneRec.m_bKey[AST_EXT_SYOUHAN] == true)
                        {
                            if (delete_key.Length != 0)
                            {
                                delete_key = delete_key + ",";
                            }
                            delete_key = delete_key + pOneRecLoop.m_strData[AST_EXT_SYOUHAN];
                        }
                        if (pOneRec.m_bKey[AST_EXT_EDAHAN] == true)
                        {
                            if (delete_key.Length != 0)
                            {
                                delete_key = delete_key + ",";
                            }
                            delete_key = delete_key + pOneRecLoop.m_strData[AST_EXT_EDAHAN];
                        }
                        if (pOneRec.m_bKey[AST_EXT_OOAZA] == true)
                        {
                            if (delete_key.Length != 0)
                            {
                                delete_key = delete_key + ",";
                            }
                            delete_key = delete_key + pOneRecLoop.m_strData[AST_EXT_OOAZA];
                        }
                        if (pOneRec.m_bKey[AST_EXT_AZA] == true)
                        {
                            if (delete_key.Length != 0)
                            {
                                delete_key = delete_key + ",";
                            }
                            delete_key = delete_key + pOneRecLoop.m_strData[AST_EXT_AZA];
                        }
                        if (pOneRec.m_bKey[AST_EXT_CHIBAN] == true)
                        {
                            if (delete_key.Length != 0)
                            {
                                delete_key = delete_key + ",";
                            }
                            delete_key = delete_key + pOneRecLoop.m_strData[AST_EXT_CHIBAN];
                        }
                        String messageLine = delete_key + "\r\n";
                        error_mes = error_mes + messageLine;
                        err_code = -5;
                    }
                    // Cleared because the single command is reused for every key.
                    oleDbCommand.Parameters.Clear();
                }
                //---トランザクションのコミット
                tran.Commit();//                
                // When some deletions failed, a fixed header line is inserted at the front of the
                // list of failed keys.
                if (error_mes.Length > 0)
                {
                    String headerLine = "削除出来ませんでした。\r\n";
                    error_mes = error_mes.Insert(0, headerLine);
                }
            }
            catch (Exception e)
            {
                //---トランザクションのロールバック 
                tran.Rollback();
                // An exception outside the per-key try undoes every deletion in this call.
                err_code = -2;
                error_mes = "";
                error_mes = e.ToString();
            }

            finally
            {
                /* プログレスバー表示 */
                if (dispFlag == true && pProgressForm.IsShowing == true)
                {
                    // Unlike UpdateDBRecordAll, this runs in the finally block, so the progress
                    // window is closed even after an exception.
                    pProgressForm.Close();
                }
                System.Windows.Forms.Cursor.Current = currCursor;
            }

            connection.Close();

            return error_mes;
        }


        /// <summary>
        /// Runs the caller's SQL text unchanged and appends each result row to DbReceives as
        /// comma-joined values. It uses the same type handling, null handling and "0件" result as
        /// GetAssistDatabaseRecordAllsDB2.
        /// </summary>
        public String GetSearchDBRecords(
            String strInSQL,
            System.Collections.Generic.List<System.Text.StringBuilder> DbReceives,
            ref System.Int32 err_code)
        {
            err_code = 0;

            /* 取得件数。 */
            Int32 reqCount = 0;
            string error_mes = "";

            OleDbConnection connection = new OleDbConnection();
            connection.ConnectionString = GetConnectionString();
            try
            {
                connection.Open();

            }
            catch (Exception e)
            {
                error_mes = e.ToString();
                err_code = -1;
                return error_mes;
            }
            //---
            try
            {
                OleDbCommand oleDbCommand = null;

                String strSQL = strInSQL;

                System.Data.OleDb.OleDbDataReader dataReader = null;
                oleDbCommand = new OleDbCommand(strSQL, connection);

                Int32 nMax = 0;
                try
                {
                    // A statement that fails to run returns its exception text with err_code still
                    // 0; only failures while reading give -2.
                    dataReader = oleDbCommand.ExecuteReader();
                    nMax = dataReader.FieldCount;
                }
                catch (Exception e)
                {
                    connection.Close();
                    return e.ToString();
                }

                while (dataReader.Read())
                {
                    System.Text.StringBuilder line = new System.Text.StringBuilder();
                    DbReceives.Add(line);

                    for (Int32 i = 0; i < nMax; i++)
                    {
                        if (i != 0)
                        {
                            line.Append(",");
                        }

                        // Only string, Int32 and double columns are accepted. Any other type ends
                        // the call with a fixed message, and earlier rows stay in DbReceives.
                        String sType = dataReader.GetFieldType(i).ToString();
                        if (sType.CompareTo("System.String") == 0)
                        {
                            if (dataReader.IsDBNull(i) == false)
                            {
                                line.Append(dataReader.GetString(i));
                            }
                        }
                        else if (sType.CompareTo("System.Int32") == 0)
                        {
                            if (dataReader.IsDBNull(i) == false)
                            {
                                line.Append(dataReader.GetInt32(i));
                            }
                        }
                        else if (sType.CompareTo("System.Double") == 0)
                        {
                            if (dataReader.IsDBNull(i) == false)
                            {
                                line.Append(dataReader.GetDouble(i));
                            }
                        }
                        else
                        {
                            dataReader.Close();
                            connection.Close();
                            return "対応しない型のフィールド発見";
                        }
                    }
                    reqCount++;
                }
                if (reqCount == 0)
                {
                    error_mes = "0件";
                }
            }
            catch (Exception e)
            {
                err_code = -2;
                error_mes = e.ToString();
            }
            connection.Close();
            return error_mes;
        }


        // -------------------------------------------------------------
        public Int32 CompressOfMDB(String new_mdb_path, String old_mdb_path)
        {
            Int32 ret = 0;
            return ret;
        }


        // -------------------------------------------------------------
        public Int32 GetFieldIndex(System.Collections.Generic.List<_CSDb2FiledAndSendData> pAssistMDBAlls, String strName)
        {
            Int32 retIndex = -1;

            /* 出力インデックスを取得 */
            int i, iMax = pAssistMDBAlls.Count;
            for (i = 0; i < iMax; i++)
            {
                _CSDb2FiledAndSendData pData = pAssistMDBAlls[i];
                // An entry whose m_FldName is still null, as Free leaves it, throws
                // NullReferenceException here.
                if (pData.m_FldName.CompareTo(strName) == 0)
                {
                    retIndex = pData.m_FldOutIndex;
                    break;
                }
            }

            return retIndex;
        }


        /// <summary>
        /// Describes one column found by GetFields: its name and the full .NET type name that the
        /// reader reports for it.
        /// </summary>
        public class CSAssistFieldInfoOne
        {
            public String m_name;
            public String m_type;
            public Boolean m_key;
            public CSAssistFieldInfoOne()
            {
                m_name = "";
                m_type = "";
                m_key = false;
            }
        }

        /// <summary>
        /// The list that GetFields fills with CSAssistFieldInfoOne objects, one per column, in
        /// column order.
        /// </summary>
        public class CSAssistFieldInfos
        {
            public System.Collections.ArrayList m_datas;
            public CSAssistFieldInfos()
            {
                m_datas = new System.Collections.ArrayList();
            }
            /// <summary>
            /// GetFields calls this first, so reusing one instance does not keep columns from an
            /// earlier table.
            /// </summary>
            public void Free()
            {
                m_datas.Clear();
            }
        }

        /// <summary>
        /// One column's name, declared type and candidate values, used by the single-record insert,
        /// fetch and update. m_DB_Fieldtype must be "integer", "text" or "double" in any letter
        /// case, and it decides which of the three value fields is read or written.
        /// </summary>
        public class CSAssistOneLineWriteOfField
        {
            public String m_ZokuType;   // "STRING" "INT32" "DOUBLE" "STRING_ARRAY" "INT32_ARRAY" "DOUBLE_ARRAY"
            public String m_Head;       // JETDBのヘッダー
            public String m_DB_Fieldtype;// db field type "integer"or"double"or"text" JETDB参照用
            public String m_ValueOfString;
            public Int32 m_ValueOfInt32;
            public Double m_ValueOfDouble;

            public CSAssistOneLineWriteOfField()
            {
                // Sharing Free gives new and reused instances the same defaults. An empty type
                // string is rejected by the insert and update methods.
                this.Free();
            }
            public void Free()
            {
                m_ZokuType = "";
                m_Head = "";
                m_DB_Fieldtype = "";
                m_ValueOfString = "";
                m_ValueOfInt32 = 0;
                m_ValueOfDouble = 0.0;
            }
        }

        /// <summary>
        /// One record. In the single-record methods, m_datas holds CSAssistOneLineWriteOfField
        /// entries. In InsertDBRecordAll and UpdateDBRecordAll, it holds the raw column values in
        /// pAssistMDBAlls order.
        /// </summary>
        public class CSAssistOneLineWrite
        {
            // 1行を他システムに読ませるために作成する出力UBFの文字列
            public System.Text.StringBuilder m_StringBuilder;
            public System.Collections.ArrayList m_datas; // CSAssistOneLineWriteOfField

            public CSAssistOneLineWrite()
            {
                m_datas = new System.Collections.ArrayList();
                // Reserves room for 100 entries up front. The list still grows past that if more
                // are added.
                m_datas.Capacity = 100;
                m_StringBuilder = null; //ストリング
            }
            public void Free()
            {
                m_datas.Clear();
                m_StringBuilder = null; //ストリング
            }
        }

        /// <summary>
        /// インポートとエクスポート画面のＤＢ設定領域
        /// </summary>

        public static Int32 AST_EXT_OOAZA = 0;
        /// <summary>
        /// The AST_EXT_ numbers are slot positions in CSAstDataKeyIO's arrays and in
        /// keyFieldIndexes. The SQL builders visit them in their own fixed order, which starts with
        /// RINHAN rather than index 0.
        /// </summary>
        public static Int32 AST_EXT_AZA = 1;
        public static Int32 AST_EXT_RINHAN = 2;
        public static Int32 AST_EXT_SYOUHANGUN = 3;
        public static Int32 AST_EXT_SYOUHAN = 4;
        public static Int32 AST_EXT_EDAHAN = 5;
        public static Int32 AST_EXT_CHIBAN = 6;
        /// <summary>
        /// Sizes the key arrays, so it must stay one more than the largest AST_EXT_ index.
        /// </summary>
        public static Int32 AST_EXT_TOTAL = 7;

        /// <summary>
        /// A key selection: m_bKey[i] says whether key i takes part, and m_strData[i] holds its
        /// value. New arrays start all false and all null, and the single-record queries turn a
        /// null value into ''.
        /// </summary>
        public class CSAstDataKeyIO
        {
            public Boolean[] m_bKey;      // キーとして利用されるか？
            public String[] m_strData;    // キーの値を入力する

            public CSAstDataKeyIO()
            {
                m_bKey = new Boolean[AST_EXT_TOTAL];
                m_strData = new String[AST_EXT_TOTAL];
            }
        }
        /// <summary>
        /// Describes one column for the DB2, DB3 and bulk methods. The flags decide whether it is
        /// selected or used as a filter, and m_FldOutIndex gives its position in each record's
        /// value list.
        /// </summary>
        public class _CSDb2FiledAndSendData
        {
            // フィールドの情報を総合
            public Boolean m_RequestFlag;   // 検索で返すフィールドか？
            public Boolean m_KensakuKey;    // 検索時のキーになるか？
            public String m_FldName;        // フィールド名

            /// <summary>
            /// Holds one of the DB2_TYPE_ values below. Anything other than text or int32 is
            /// treated as double when building WHERE text, and is rejected by the bulk methods.
            /// </summary>
            public Int32 m_DB_Fieldtype;

            /// <summary>
            /// Compared against m_DB_Fieldtype. Text is the only type that
            /// MakeSelectgetField_MDB_AS sends without STR() and that MakeWhereField_MDB quotes.
            /// </summary>
            public static Int32 DB2_TYPE_TEXT = 0;
            public static Int32 DB2_TYPE_INT32 = 1;
            public static Int32 DB2_TYPE_DOUBLE = 2;
            // 以下検索時の条件値
            public String m_ValueOfString;
            public Int32 m_ValueOfInt32;
            public Double m_ValueOfDouble;
            public Double m_min;
            public Double m_max;
            /// <summary>
            /// Read by GetFieldIndex. The default -1 means no position, and using it as an index
            /// throws in UpdateDBRecordAll.
            /// </summary>
            public Int32 m_FldOutIndex ;            // 出力先のインデックス

            public _CSDb2FiledAndSendData()
            {
                Free();
            }
            public void Free()
            {
                // By default a field is returned by searches but does not filter them. It has a
                // null name and text type, and its out-index is -1 until the caller sets these.
                this.m_RequestFlag = true;
                this.m_KensakuKey = false;
                this.m_FldName = null;

                this.m_DB_Fieldtype = _CSDb2FiledAndSendData.DB2_TYPE_TEXT;
                this.m_ValueOfString = null;
                this.m_ValueOfInt32 = 0;
                this.m_ValueOfDouble = 0.0;
                this.m_min = 9.9999999e+07;
                this.m_max = -9.9999999e+07;
                this.m_FldOutIndex = -1;
            }
        }
    }
}

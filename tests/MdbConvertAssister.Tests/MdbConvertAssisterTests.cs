/*
 * Tests accessBrein2 against a fresh SQLite file whose 所有者情報 table has ten columns and a CHECK
 * that 年度 is positive. The constructor builds the file, points the class at it with
 * SetDbParameter, and expects TableReset to succeed; every test then works on that table. The
 * helpers build keys on 林班 and 地番, single-line write records, field lists and numbered record
 * batches. The shared err field collects the error code of each call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MdbConvertAssister;
using Mono.Data.Sqlite;
using Xunit;
using static MdbConvertAssister.accessBrein2;

public class MdbConvertAssisterTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets its own uniquely named file,
    /// and Dispose removes it.
    /// </summary>
    readonly string db = Path.Combine(Path.GetTempPath(), "mdb-" + Guid.NewGuid().ToString("N") + ".mdb");
    readonly accessBrein2 mdb = new accessBrein2();
    static readonly string[] Names = { "林班", "小班群", "小班", "枝班", "大字", "字", "地番", "所有者", "面積", "年度" };
    int err;

    public MdbConvertAssisterTests()
    {
        SqliteConnection.CreateFile(db);
        using (var connection = new SqliteConnection("Data Source=" + db))
        {
            connection.Open();
            // The seed row '古' is only there to show that TableReset leaves the table empty, as
            // the first test checks.
            new SqliteCommand("CREATE TABLE 所有者情報 (林班 TEXT, 小班群 TEXT, 小班 TEXT, 枝班 TEXT, 大字 TEXT, 字 TEXT, 地番 TEXT, " +
                "所有者 TEXT, 面積 DOUBLE, 年度 INTEGER CHECK (年度 > 0)); INSERT INTO 所有者情報 (林班) VALUES ('古')", connection).ExecuteNonQuery();
        }
        mdb.SetDbParameter(db, "t", "所有者情報", DBTYPE_JET, "");
        Assert.Equal("", mdb.TableReset());
    }

    public void Dispose() { File.Delete(db); }

    /// <summary>
    /// Runs free SQL and accepts only an empty message or "0件". Each row comes back as one
    /// comma-joined string.
    /// </summary>
    List<string> Sql(string sql)
    {
        var rows = new List<StringBuilder>();
        string mes = mdb.GetSearchDBRecords(sql, rows, ref err);
        Assert.True(mes == "" || mes == "0件", mes);
        return rows.Select(r => r.ToString()).ToList();
    }

    static CSAstDataKeyIO Key(string rinhan, string chiban)
    {
        var key = new CSAstDataKeyIO();
        key.m_bKey[AST_EXT_RINHAN] = key.m_bKey[AST_EXT_CHIBAN] = true;
        key.m_strData[AST_EXT_RINHAN] = rinhan;
        key.m_strData[AST_EXT_CHIBAN] = chiban;
        return key;
    }

    /// <summary>
    /// Takes head and value pairs, and the runtime type of each value picks its field type. For
    /// example, ("面積", 1.25) gives a "Double" field holding 1.25, with an empty string and 0 for
    /// the unused slots. Any non-int, non-double value becomes "text".
    /// </summary>
    static CSAssistOneLineWrite Line(params object[] headAndValue)
    {
        var line = new CSAssistOneLineWrite();
        for (int i = 0; i < headAndValue.Length; i += 2)
        {
            object v = headAndValue[i + 1];
            line.m_datas.Add(new CSAssistOneLineWriteOfField {
                m_Head = (string)headAndValue[i], m_DB_Fieldtype = v is int ? "INTEGER" : v is double ? "Double" : "text",
                m_ValueOfString = v as string ?? "", m_ValueOfInt32 = v as int? ?? 0, m_ValueOfDouble = v as double? ?? 0 });
        }
        return line;
    }

    /// <summary>
    /// Each field's output index is its position in the list, so any name list, repeats included,
    /// maps one to one onto output columns.
    /// </summary>
    static List<_CSDb2FiledAndSendData> Fields(params string[] names)
    {
        return names.Select((n, i) => new _CSDb2FiledAndSendData { m_FldName = n, m_FldOutIndex = i,
            m_DB_Fieldtype = n == "面積" ? _CSDb2FiledAndSendData.DB2_TYPE_DOUBLE : n == "年度" ? _CSDb2FiledAndSendData.DB2_TYPE_INT32 : 0 }).ToList();
    }

    /// <summary>
    /// Builds to minus from rows for i in [from, to), with 林班 = i/100, 地番 = i and 所有者 = owner+i.
    /// For example, Records(0, 1100, "旧")[1050] has 林班 "10" and 地番 "1050".
    /// </summary>
    static List<CSAssistOneLineWrite> Records(int from, int to, string owner)
    {
        return Enumerable.Range(from, to - from).Select(i => new CSAssistOneLineWrite {
            m_datas = new System.Collections.ArrayList { (i / 100).ToString(), "A", "1", "1", "山田", "上", i.ToString(), owner + i, 1.5, 2020 } }).ToList();
    }

    [Fact]
    public void OneRecordIsInsertedReadUpdatedAndDeletedByItsKey()
    {
        Assert.Empty(Sql("SELECT * FROM 所有者情報"));
        Assert.Equal("", mdb.SetAssistDatabaseRecordAs(Line("林班", "12", "地番", "100-1", "所有者", "田中", "面積", 1.25, "年度", 2020), ref err));
        mdb.SetAssistDatabaseRecordAs(Line("林班", "12", "地番", "100-2", "所有者", "鈴木"), ref err);
        Assert.Equal("", mdb.UpdateAssistDatabaseRecordAs(Line("所有者", "佐藤", "面積", 2.5), Key("12", "100-1"), ref err));

        // 小班 is seeded with "x" so the assertion proves that a column with no stored value is read
        // back as "".
        var read = Line("所有者", "", "面積", 0.0, "年度", 0, "小班", "x");
        Assert.Equal("", mdb.GetAssistDatabaseRecordAs(read, Key("12", "100-1"), ref err));
        Assert.Equal(new object[] { "佐藤", 2.5, 2020, "" }, read.m_datas.Cast<CSAssistOneLineWriteOfField>()
            .Select(f => f.m_DB_Fieldtype == "text" ? f.m_ValueOfString : f.m_DB_Fieldtype == "Double" ? f.m_ValueOfDouble : (object)f.m_ValueOfInt32));

        Assert.Equal("", mdb.DeleteDBRecord(new List<CSAstDataKeyIO> { Key("12", "100-1") }, ref err));
        Assert.Equal("0件", mdb.GetAssistDatabaseRecordAs(read, Key("12", "100-1"), ref err));
        Assert.Equal(0, err);
        Assert.Equal(new[] { "鈴木" }, Sql("SELECT 所有者 FROM 所有者情報"));
    }

    [Fact]
    public void ImportWritesEachRecordInTheTableFieldOrder()
    {
        var fields = new CSAssistFieldInfos();
        Assert.Equal("", mdb.GetFields(fields, ref err));
        Assert.Equal("年度 System.Int32", ((CSAssistFieldInfoOne)fields.m_datas[9]).m_name + " " + ((CSAssistFieldInfoOne)fields.m_datas[9]).m_type);
        var data = new CSAssistSyoyuData();
        data.m_OneRecordDatas.AddRange(new[] { "1", "A", "2", "3", "山田", "上", "10", "田中", "1.5", "2021" });
        Assert.Equal("", mdb.SetAssistDatabaseRecord(new System.Collections.ArrayList { data, data }));
        Assert.Equal(new[] { "1,A,2,3,山田,上,10,田中,1.5,2021", "1,A,2,3,山田,上,10,田中,1.5,2021" }, Sql("SELECT * FROM 所有者情報"));
    }

    [Fact]
    public void BatchInsertUpdateAndDeleteRunInOneTransactionWithTheProgressWindow()
    {
        // Batches of 1100 rows are used so each call has to handle more than a thousand records.
        Assert.Equal("", mdb.InsertDBRecordAll(Fields(Names), Records(0, 1100, "旧"), ref err));
        var key = Key("", "");
        Assert.Equal("", mdb.UpdateDBRecordAll(Fields(Names), Records(0, 1100, "新"), key, true, ref err));
        Assert.Equal(new[] { "1100" }, Sql("SELECT COUNT(*) FROM 所有者情報 WHERE 所有者 LIKE '新%'"));
        // Keys for i from 0 to 1049 delete all but rows 1050 to 1099, which leaves 50 rows, the
        // first of them 新1050.
        var keys = Enumerable.Range(0, 1050).Select(i => Key((i / 100).ToString(), i.ToString())).ToList();
        Assert.Equal("", mdb.DeleteDBRecord(keys, ref err));
        Assert.Equal(new[] { "1050,新1050" }, Sql("SELECT MIN(地番), 所有者 FROM 所有者情報 WHERE 地番 = '1050'"));
        Assert.Equal(new[] { "50" }, Sql("SELECT COUNT(*) FROM 所有者情報"));
    }

    [Fact]
    public void BatchFaultsAreReportedByTheirRules()
    {
        // A failing row is listed by its 地番 and the others are committed.
        var rows = Records(0, 4, "甲");
        // -1 breaks the 年度 > 0 CHECK, so only row 2 is rejected. Its 地番 "2" is the whole message
        // and err becomes -5.
        rows[2].m_datas[9] = -1;
        Assert.Equal("2\r\n", mdb.InsertDBRecordAll(Fields(Names), rows, ref err));
        Assert.Equal(-5, err);
        Assert.Equal(new[] { "3" }, Sql("SELECT COUNT(*) FROM 所有者情報"));

        // A duplicated key stops the update: with rollback nothing changes, without it the rows before stay.
        mdb.InsertDBRecordAll(Fields(Names), Records(1, 2, "丙"), ref err);
        var update = Records(0, 2, "丁");
        string mes = mdb.UpdateDBRecordAll(Fields(Names), update, Key("", ""), true, ref err);
        Assert.Equal(-1, err);
        Assert.Contains("重複個数：2", mes);
        Assert.Contains("ﾃﾞｰﾀの変更はしておりません", mes);
        Assert.Empty(Sql("SELECT * FROM 所有者情報 WHERE 所有者 LIKE '丁%'"));
        mes = mdb.UpdateDBRecordAll(Fields(Names), update, Key("", ""), false, ref err);
        // Without rollback, row 0 is written before the doubled key stops the run, so one success
        // is reported and only 丁0 remains.
        Assert.Contains("上書き成功数：1", mes);
        Assert.Equal(new[] { "丁0" }, Sql("SELECT 所有者 FROM 所有者情報 WHERE 所有者 LIKE '丁%'"));
    }

    [Fact]
    public void SearchGivesJoinedRowsAndPacksFiftyFieldsAColumn()
    {
        mdb.InsertDBRecordAll(Fields(Names), Records(7, 9, "戊"), ref err);
        var search = Fields(Names);
        search[6].m_KensakuKey = true;
        search[6].m_ValueOfString = "8";
        var rows = new List<StringBuilder>();
        Assert.Equal("", mdb.GetAssistDatabaseRecordAllsDB2(search, rows, ref err));
        Assert.Equal("0,A,1,1,山田,上,8,戊8,1.5,2020", rows.Single().ToString());

        // Fifty 年度 columns plus 地番 go past the fifty-field grouping DB3 uses. The expected row
        // shows each integer padded as " 2020".
        search = Fields(Enumerable.Repeat("年度", 50).Concat(new[] { "地番" }).ToArray());
        search[50].m_KensakuKey = true;
        search[50].m_ValueOfString = "8";
        rows.Clear();
        Assert.Equal("", mdb.GetAssistDatabaseRecordAllsDB3(search, rows, ref err));
        Assert.Equal(string.Join(",", Enumerable.Repeat(" 2020", 50)) + ",8", rows.Single().ToString());
    }

    [Fact]
    public void FreeSqlAndTheErrorPathsOfBadNamesAndDoubleKeys()
    {
        mdb.InsertDBRecordAll(Fields(Names), Records(1, 2, "己").Concat(Records(1, 2, "己")).ToList(), ref err);
        // The two identical 己1 rows group to a count of 2, and 面積 1.5 doubled gives 3.
        Assert.Equal(new[] { "2,己1,3" }, Sql("SELECT COUNT(*), 所有者, 面積 * 2 FROM 所有者情報 GROUP BY 所有者"));
        // A key that matches two rows is refused with "2件以上" rather than reading either row.
        Assert.Equal("2件以上", mdb.GetAssistDatabaseRecordAs(Line("所有者", ""), Key("0", "1"), ref err));

        // An unknown column name appears in the message and sets err to -2. The free-SQL path also
        // reports the name.
        Assert.Contains("番号", mdb.SetAssistDatabaseRecordAs(Line("番号", "1"), ref err));
        Assert.Equal(-2, err);
        var rows = new List<StringBuilder>();
        Assert.Contains("番号", mdb.GetSearchDBRecords("SELECT 番号 FROM 所有者情報", rows, ref err));
        // A field with no field type set is refused with this fixed message.
        Assert.Equal("field type error ADS-324d", mdb.SetAssistDatabaseRecordAs(new CSAssistOneLineWrite { m_datas = { new CSAssistOneLineWriteOfField { m_Head = "林班" } } }, ref err));
    }
}

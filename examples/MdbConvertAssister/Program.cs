/*
 * Drives accessBrein2 against the table 所有者情報 in the database file named first, with the second
 * argument choosing the operation. Every operation except create first calls GetFields and loads
 * each field's type into a shared dictionary. Value, OneLine, Key and Fields then use that
 * dictionary to turn text arguments or CSV cells into typed records. Any returned rows are
 * printed, then err_code and the message, and the exit code is 0 only when err is 0 and the
 * message is empty.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using MdbConvertAssister;
using Mono.Data.Sqlite;
using static MdbConvertAssister.accessBrein2;

// The caller's part for accessBrein2: the import/export screens' table 所有者情報 in one database file, whose
// records are found by the keys 林班, 小班群, 小班, 枝班, 大字, 字, 地番. NAME=VALUE pairs name fields or keys.
//   DB create                     (the database file with the table; Access would make the .mdb)
//   DB reset | fields | sql "SELECT ..."
//   DB insert NAME=VALUE...       DB get KEY=VALUE...        DB delete KEY=VALUE...
//   DB update KEY=VALUE... -- NAME=VALUE...
//   DB import|batch-insert|batch-update|batch-delete FILE.csv [rollback]   (first line: field names)
//   DB search|search3 [NAME=VALUE...]   (search3 packs the fields into CONEn columns)
static class Program
{
    /// <summary>
    /// Maps each key field name to its slot in CSAstDataKeyIO; Key uses it to choose and place key
    /// pairs, and batch-update uses it to find the key columns of the CSV header.
    /// </summary>
    static readonly Dictionary<string, int> Keys = new Dictionary<string, int> {
        { "林班", AST_EXT_RINHAN }, { "小班群", AST_EXT_SYOUHANGUN }, { "小班", AST_EXT_SYOUHAN }, { "枝班", AST_EXT_EDAHAN },
        { "大字", AST_EXT_OOAZA }, { "字", AST_EXT_AZA }, { "地番", AST_EXT_CHIBAN } };
    /// <summary>
    /// Filled once in Main from GetFields before any conversion runs.
    /// </summary>
    static Dictionary<string, string> types;

    static int Main(string[] args)
    {
        // create works on the SQLite file directly and returns before accessBrein2 is made.
        if (args[1] == "create")
        {
            SqliteConnection.CreateFile(args[0]);
            using (var connection = new SqliteConnection("Data Source=" + args[0]))
            {
                connection.Open();
                new SqliteCommand("CREATE TABLE 所有者情報 (林班 TEXT, 小班群 TEXT, 小班 TEXT, 枝班 TEXT, 大字 TEXT, 字 TEXT, " +
                    "地番 TEXT, 所有者 TEXT, 面積 DOUBLE, 年度 INTEGER)", connection).ExecuteNonQuery();
            }
            return 0;
        }
        var mdb = new accessBrein2();
        mdb.SetDbParameter(args[0], Path.GetFileNameWithoutExtension(args[0]), "所有者情報", DBTYPE_JET, "");
        int err = 0;
        var fields = new CSAssistFieldInfos();
        string mes = mdb.GetFields(fields, ref err);
        types = fields.m_datas.Cast<CSAssistFieldInfoOne>().ToDictionary(f => f.m_name, f => f.m_type);
        // Pairs stop at "--", so for update the part before it is the key and the part after it
        // the new values. A split limit of 2 keeps any '=' inside a value, e.g. 所有者=a=b gives 所有者
        // and a=b.
        var pairs = args.Skip(2).TakeWhile(a => a != "--").Select(a => a.Split(new[] { '=' }, 2)).ToList();
        var rows = new List<StringBuilder>();
        // The third argument is read as CSV only when such a file exists; nonempty lines are split
        // on plain commas, and the first line holds the field names.
        string[][] csv = args.Length > 2 && File.Exists(args[2])
            ? File.ReadAllLines(args[2]).Where(l => l.Length > 0).Select(l => l.Split(',')).ToArray() : null;
        // If GetFields set an error, no case matches and the program goes straight to printing
        // err_code and the message.
        switch (err == 0 ? args[1] : "")
        {
            case "reset":
                mes = mdb.TableReset();
                break;
            case "fields":
                foreach (CSAssistFieldInfoOne f in fields.m_datas) Console.WriteLine(f.m_name + " " + f.m_type);
                break;
            case "insert":
                mes = mdb.SetAssistDatabaseRecordAs(OneLine(pairs), ref err);
                break;
            case "get":
                // Every table field is requested with the text "0", converted by its type; the
                // values printed afterwards are read from these same entries.
                var one = OneLine(types.Keys.Select(n => new[] { n, "0" }));
                mes = mdb.GetAssistDatabaseRecordAs(one, Key(pairs), ref err);
                if (mes == "" && err == 0)
                    foreach (CSAssistOneLineWriteOfField f in one.m_datas)
                        Console.WriteLine(f.m_Head + "=" + (f.m_DB_Fieldtype == "integer" ? (object)f.m_ValueOfInt32
                            : f.m_DB_Fieldtype == "double" ? (object)f.m_ValueOfDouble : f.m_ValueOfString));
                break;
            case "update":
                mes = mdb.UpdateAssistDatabaseRecordAs(OneLine(args.SkipWhile(a => a != "--").Skip(1).Select(a => a.Split(new[] { '=' }, 2))), Key(pairs), ref err);
                break;
            case "delete":
                mes = mdb.DeleteDBRecord(new List<CSAstDataKeyIO> { Key(pairs) }, ref err);
                break;
            case "import":
                var owners = new System.Collections.ArrayList();
                foreach (var line in csv.Skip(1))
                {
                    var data = new CSAssistSyoyuData();
                    // Values follow the GetFields field order and are looked up by name in the
                    // header, so the CSV columns may come in any order.
                    foreach (CSAssistFieldInfoOne f in fields.m_datas) data.m_OneRecordDatas.Add(line[Array.IndexOf(csv[0], f.m_name)]);
                    owners.Add(data);
                }
                mes = mdb.SetAssistDatabaseRecord(owners);
                break;
            case "batch-insert":
            case "batch-update":
                // Each cell is typed by its header name, and Fields(csv[0]) gives matching output
                // indexes, so column i lines up with field i.
                var records = csv.Skip(1).Select(line => new CSAssistOneLineWrite {
                    m_datas = new System.Collections.ArrayList(line.Select((v, i) => Value(csv[0][i], v)).ToList()) }).ToList();
                mes = args[1] == "batch-insert" ? mdb.InsertDBRecordAll(Fields(csv[0]), records, ref err)
                    : mdb.UpdateDBRecordAll(Fields(csv[0]), records, Key(csv[0].Where(Keys.ContainsKey).Select(n => new[] { n, "" })), args.Contains("rollback"), ref err);
                break;
            case "batch-delete":
                mes = mdb.DeleteDBRecord(csv.Skip(1).Select(line => Key(line.Select((v, i) => new[] { csv[0][i], v }))).ToList(), ref err);
                break;
            case "search":
            case "search3":
                // Union drops duplicate names, so a pair naming a table field marks that same
                // entry as a search key. Only the value slot that fits its type is set; the others
                // stay null or 0.
                var search = Fields(types.Keys.Union(pairs.Select(p => p[0])).ToArray());
                foreach (var p in pairs)
                {
                    var f = search.First(s => s.m_FldName == p[0]);
                    object value = Value(p[0], p[1]);
                    f.m_KensakuKey = true;
                    f.m_ValueOfString = value as string;
                    f.m_ValueOfInt32 = value as int? ?? 0;
                    f.m_ValueOfDouble = value as double? ?? 0;
                }
                mes = args[1] == "search" ? mdb.GetAssistDatabaseRecordAllsDB2(search, rows, ref err) : mdb.GetAssistDatabaseRecordAllsDB3(search, rows, ref err);
                break;
            case "sql":
                mes = mdb.GetSearchDBRecords(args[2], rows, ref err);
                break;
        }
        foreach (var row in rows) Console.WriteLine(row);
        Console.WriteLine("err_code=" + err + (mes.Length > 0 ? " " + mes : ""));
        return err == 0 && mes.Length == 0 ? 0 : 1;
    }

    // The type GetFields gives for a field of the table; a name the table lacks is passed on as text.
    static string Type(string name)
    {
        string type;
        return types.TryGetValue(name, out type) ? type : "System.String";
    }

    /// <summary>
    /// Doubles parse with the invariant culture, so 1.5 reads the same under every locale;
    /// non-numeric text for a number field throws.
    /// </summary>
    static object Value(string name, string text)
    {
        switch (Type(name))
        {
            case "System.Int32": return int.Parse(text);
            case "System.Double": return double.Parse(text, CultureInfo.InvariantCulture);
            default: return text;
        }
    }

    static CSAssistOneLineWrite OneLine(IEnumerable<string[]> pairs)
    {
        var line = new CSAssistOneLineWrite();
        foreach (var p in pairs)
        {
            object value = Value(p[0], p[1]);
            // The field type follows the converted value, e.g. 面積=2.5 gives "double",
            // m_ValueOfDouble 2.5, m_ValueOfString "" and m_ValueOfInt32 0.
            line.m_datas.Add(new CSAssistOneLineWriteOfField {
                m_Head = p[0], m_DB_Fieldtype = value is int ? "integer" : value is double ? "double" : "text",
                m_ValueOfString = value as string ?? "", m_ValueOfInt32 = value as int? ?? 0, m_ValueOfDouble = value as double? ?? 0 });
        }
        return line;
    }

    static CSAstDataKeyIO Key(IEnumerable<string[]> pairs)
    {
        var key = new CSAstDataKeyIO();
        // Names that are not keys are skipped, so Key accepts a full pair list or a whole CSV
        // line.
        foreach (var p in pairs.Where(p => Keys.ContainsKey(p[0])))
        {
            key.m_bKey[Keys[p[0]]] = true;
            key.m_strData[Keys[p[0]]] = p[1];
        }
        return key;
    }

    static List<_CSDb2FiledAndSendData> Fields(string[] names)
    {
        // Each name gets its position as the output index and a DB2 type from its GetFields type,
        // with text for any other type.
        return names.Select((n, i) => new _CSDb2FiledAndSendData {
            m_FldName = n, m_FldOutIndex = i,
            m_DB_Fieldtype = Type(n) == "System.Int32" ? _CSDb2FiledAndSendData.DB2_TYPE_INT32
                : Type(n) == "System.Double" ? _CSDb2FiledAndSendData.DB2_TYPE_DOUBLE : _CSDb2FiledAndSendData.DB2_TYPE_TEXT }).ToList();
    }
}

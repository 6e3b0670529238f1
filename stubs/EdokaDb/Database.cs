// Stand-in for the EDOKA database: tables held in memory, loaded from a JSON data file and written
// back to it after each change; the three stored procedures that EDKB17 calls and the plain
// SELECT / INSERT / UPDATE statements that its data adapters and command builders send.
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

namespace EdokaDb;

public class Column
{
    public string Name, Type;
    public bool Key, Identity;
}

public class Table
{
    public string Name;
    public List<Column> Columns = new List<Column>();
    public List<object[]> Rows = new List<object[]>();

    public int Index(string column)
    {
        int i = Columns.FindIndex(c => c.Name.Equals(column, StringComparison.OrdinalIgnoreCase));
        if (i < 0) throw new InvalidOperationException("Invalid column name '" + column + "' in " + Name);
        return i;
    }

    public object Get(object[] row, string column) => row[Index(column)];
}

public class Result
{
    public Table Table;
    public List<object[]> Rows = new List<object[]>();
    public int Affected;
}

public class Database
{
    readonly string path;
    readonly Dictionary<string, Table> tables = new Dictionary<string, Table>(StringComparer.OrdinalIgnoreCase);

    public Database(string path)
    {
        this.path = path;
        JsonObject root = JsonNode.Parse(File.ReadAllText(path)).AsObject();
        foreach (var (name, node) in root["tables"].AsObject())
        {
            var table = new Table { Name = name };
            foreach (JsonNode c in node["columns"].AsArray())
                table.Columns.Add(new Column
                {
                    Name = (string)c["name"],
                    Type = (string)c["type"],
                    Key = (bool?)c["key"] ?? false,
                    Identity = (bool?)c["identity"] ?? false,
                });
            foreach (JsonNode r in node["rows"].AsArray())
                table.Rows.Add(table.Columns.Select((c, i) => FromJson(c, r[i])).ToArray());
            tables[name] = table;
        }
    }

    Table GetTable(string name) => tables.TryGetValue(name.Trim('[', ']'), out Table t) ? t
        : throw new InvalidOperationException("Invalid object name '" + name + "'");

    static object FromJson(Column column, JsonNode node)
    {
        if (node == null) return null;
        switch (column.Type)
        {
            case "int": return (int)node;
            case "binary": return Convert.FromBase64String((string)node);
            case "datetime": return Reply.DecodeDateTime(Reply.EncodeDateTime(DateTime.Parse((string)node)));
            default: return (string)node;
        }
    }

    static JsonNode ToJson(object value) => value switch
    {
        null => null,
        int i => JsonValue.Create(i),
        byte[] b => JsonValue.Create(Convert.ToBase64String(b)),
        DateTime d => JsonValue.Create(d.ToString("yyyy-MM-ddTHH:mm:ss.fff")),
        _ => JsonValue.Create(Convert.ToString(value)),
    };

    void Save()
    {
        var root = new JsonObject();
        var all = new JsonObject();
        foreach (Table table in tables.Values)
        {
            var columns = new JsonArray();
            foreach (Column c in table.Columns)
            {
                var column = new JsonObject { ["name"] = c.Name, ["type"] = c.Type };
                if (c.Key) column["key"] = true;
                if (c.Identity) column["identity"] = true;
                columns.Add(column);
            }
            var rows = new JsonArray();
            foreach (object[] row in table.Rows)
                rows.Add(new JsonArray(row.Select(ToJson).ToArray()));
            all[table.Name] = new JsonObject { ["columns"] = columns, ["rows"] = rows };
        }
        root["tables"] = all;
        File.WriteAllText(path, root.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }));
    }

    static object Coerce(Column column, object value)
    {
        if (value == null) return null;
        switch (column.Type)
        {
            case "int": return Convert.ToInt32(value);
            case "datetime": return Reply.DecodeDateTime(Reply.EncodeDateTime(Convert.ToDateTime(value)));
            case "binary": return (byte[])value;
            // Text is stored at full length; SQL Server checks a value against the column's
            // declared length and refuses one that is too long.
            default: return Convert.ToString(value);
        }
    }

    // ---- stored procedures ----

    public Result CallProcedure(string name, Dictionary<string, object> p)
    {
        lock (this)
        {
            string procedure = name.Split('.').Last().Trim('[', ']').ToLowerInvariant();
            int fnkt = Convert.ToInt32(p["@fnkt"]);
            switch (procedure)
            {
                case "sp_elektr_dossier": return ElektrDossier(fnkt, Convert.ToString(p["@param1"]));
                case "sp_get_colddokumentid": return ColdDokumentId(p);
                case "sp_edoka_dok_retrival": return DokRetrival(fnkt, p);
                default: throw new InvalidOperationException("Could not find stored procedure '" + name + "'");
            }
        }
    }

    /// <summary>Columns a, b, ... of the rows that pass the filter, in the table's order.</summary>
    static Result Select(Table table, IEnumerable<object[]> rows, params string[] columns)
    {
        var result = new Table { Name = table.Name };
        result.Columns.AddRange(columns.Select(c => table.Columns[table.Index(c)]));
        return new Result { Table = result, Rows = rows.Select(r => columns.Select(c => table.Get(r, c)).ToArray()).ToList() };
    }

    Result ElektrDossier(int fnkt, string param1)
    {
        Table dossiers = GetTable("Elektr_Dossier"), documents = GetTable("Elektr_Dossier_Dokument");
        switch (fnkt)
        {
            case 1:
                var pending = dossiers.Rows.Where(d => (int?)dossiers.Get(d, "Status") == 0)
                    .Select(d => (int)dossiers.Get(d, "elektr_dossiernr")).OrderBy(n => n).ToList();
                var rows = pending.SelectMany(n => documents.Rows.Where(r => (int?)documents.Get(r, "elektr_dossiernr") == n));
                return Select(documents, rows, "elektr_dossiernr", "Dokumenttyp", "dokumentid", "Dokumentname");
            case 2: case 3: case 4: case 5:
                var result = new Result();
                foreach (object[] d in dossiers.Rows.Where(d => Convert.ToString(dossiers.Get(d, "elektr_dossiernr")) == param1))
                {
                    d[dossiers.Index("Status")] = fnkt;
                    d[dossiers.Index("Mutiert_am")] = Coerce(new Column { Type = "datetime" }, DateTime.Now);
                    result.Affected++;
                }
                Save();
                return result;
            case 12:
                // The parameter lines carry the document id, or for a document in the archive its archive id.
                Table archive = GetTable("Dokument");
                var archived = archive.Rows.Where(a => (string)archive.Get(a, "colddokumentid") == param1)
                    .Select(a => (string)archive.Get(a, "dokumentid")).ToList();
                var named = documents.Rows.Where(r => (string)documents.Get(r, "dokumentid") == param1 || archived.Contains((string)documents.Get(r, "dokumentid")));
                return Select(documents, named, "Bezeichnung", "Ordner", "dokumentid", "Dossierordner", "Praefix");
            default:
                throw new InvalidOperationException("sp_elektr_dossier: unknown @fnkt " + fnkt);
        }
    }

    Result ColdDokumentId(Dictionary<string, object> p)
    {
        string id = Convert.ToString(p["@dokumentid"]);
        Table doks = GetTable("doks"), archive = GetTable("Dokument");
        if (doks.Rows.Any(r => (string)doks.Get(r, "dokumentid") == id))
        {
            p["@colddokumentid"] = "Office";
            p["@coldpartnernr"] = "";
        }
        else
        {
            // A document in neither table gets empty ids.
            object[] a = archive.Rows.FirstOrDefault(r => (string)archive.Get(r, "dokumentid") == id);
            p["@colddokumentid"] = a == null ? "" : archive.Get(a, "colddokumentid");
            p["@coldpartnernr"] = a == null ? "" : archive.Get(a, "coldpartnernr");
        }
        return new Result();
    }

    Result DokRetrival(int fnkt, Dictionary<string, object> p)
    {
        Table jobs = GetTable("EDOKA_Doc_Retrival_Job"), documents = GetTable("EDOKA_Doc_Retrival_Dokument");
        string param1 = Convert.ToString(p["@param1"]);
        switch (fnkt)
        {
            case 4:
                var result = new Result();
                foreach (object[] j in jobs.Rows.Where(j => Convert.ToString(jobs.Get(j, "Jobnr")) == param1))
                {
                    j[jobs.Index("Status")] = Convert.ToInt32(p["@param2"]);
                    j[jobs.Index("Mutiert_am")] = Coerce(new Column { Type = "datetime" }, DateTime.Now);
                    result.Affected++;
                }
                p["@Retvalue"] = result.Affected.ToString();
                Save();
                return result;
            case 11:
                var pending = Select(jobs, jobs.Rows.Where(j => (int?)jobs.Get(j, "Status") == 0), "Jobnr");
                pending.Table.Columns[0] = new Column { Name = "JobNr", Type = "int" };
                return pending;
            case 12:
                return Select(documents, documents.Rows.Where(d => Convert.ToString(documents.Get(d, "Jobnr")) == param1),
                    "dokumentid", "doktype", "Konto", "partnernr", "Bezeichnung");
            default:
                throw new InvalidOperationException("sp_EDOKA_Dok_Retrival: unknown @fnkt " + fnkt);
        }
    }

    // ---- SQL statements ----

    static readonly Regex TokenPattern = new Regex(@"\s*(\[[^\]]+\]|N?'(?:[^']|'')*'|@\w+|-?\d+|\w+|<>|[=(),*])");

    class Parser
    {
        readonly List<string> tokens = new List<string>();
        int position;
        readonly Dictionary<string, object> parameters;

        public Parser(string sql, Dictionary<string, object> parameters)
        {
            this.parameters = parameters;
            foreach (Match m in TokenPattern.Matches(sql)) tokens.Add(m.Groups[1].Value);
        }

        public string Peek => position < tokens.Count ? tokens[position] : "";
        public bool At(string word) => Peek.Equals(word, StringComparison.OrdinalIgnoreCase);
        public string Next() => tokens[position++];

        public void Expect(string word)
        {
            if (!At(word)) throw new InvalidOperationException("Incorrect syntax near '" + Peek + "', expected '" + word + "'");
            position++;
        }

        public string Name() => Next().Trim('[', ']');

        /// <summary>A literal or a parameter's value; null for NULL.</summary>
        public object Value()
        {
            string t = Next();
            if (t.StartsWith("@")) return parameters.TryGetValue(t, out object v) ? v : throw new InvalidOperationException("Must declare the scalar variable \"" + t + "\"");
            if (t.StartsWith("'") || t.StartsWith("N'")) return t.Substring(t.IndexOf('\'') + 1, t.Length - t.IndexOf('\'') - 2).Replace("''", "'");
            if (t.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return null;
            return int.Parse(t);
        }

        bool IsOperand => Peek.StartsWith("[") || Peek.StartsWith("@") || Peek.StartsWith("'") || Peek.StartsWith("N'")
            || char.IsDigit(Peek.FirstOrDefault()) || Peek.StartsWith("-") || char.IsLetter(Peek.FirstOrDefault());

        object Operand(Table table, object[] row) =>
            Peek.StartsWith("[") || (char.IsLetter(Peek[0]) && !Peek.StartsWith("N'") && !At("NULL")) ? table.Get(row, Name()) : Value();

        /// <summary>condition := and-term { OR and-term }</summary>
        public Func<object[], bool> Condition(Table table)
        {
            var left = Term(table);
            while (At("OR")) { Next(); var l = left; var r = Term(table); left = row => l(row) || r(row); }
            return left;
        }

        Func<object[], bool> Term(Table table)
        {
            var left = Factor(table);
            while (At("AND")) { Next(); var l = left; var r = Factor(table); left = row => l(row) && r(row); }
            return left;
        }

        Func<object[], bool> Factor(Table table)
        {
            if (At("("))
            {
                Next();
                var inner = Condition(table);
                Expect(")");
                return inner;
            }
            if (!IsOperand) throw new InvalidOperationException("Incorrect syntax near '" + Peek + "'");
            int start = position;
            // Evaluated per row: remember where the comparison starts and parse it again for each row.
            Operand(table, table.Columns.Select(c => (object)null).ToArray());
            if (At("IS"))
            {
                Next();
                bool not = At("NOT");
                if (not) Next();
                Expect("NULL");
                int end = position;
                return row => { position = start; bool isNull = Operand(table, row) == null; position = end; return isNull != not; };
            }
            string op = Next();
            // Only = and <> (besides IS [NOT] NULL) are understood; LIKE, IN, < and other
            // operators fail here, where SQL Server accepts them.
            if (op != "=" && op != "<>") throw new InvalidOperationException("Incorrect syntax near '" + op + "'");
            Operand(table, table.Columns.Select(c => (object)null).ToArray());
            int stop = position;
            return row =>
            {
                position = start;
                object a = Operand(table, row);
                Next();
                object b = Operand(table, row);
                position = stop;
                if (a == null || b == null) return false;
                return Same(a, b) == (op == "=");
            };
        }
    }

    static bool Same(object a, object b)
    {
        if (a is byte[] x && b is byte[] y) return x.SequenceEqual(y);
        if (a is DateTime || b is DateTime) return Convert.ToDateTime(a) == Convert.ToDateTime(b);
        // Text is compared ordinally, so case and trailing spaces count; SQL Server compares by
        // the collation and ignores trailing spaces for =, so 'abc' = 'abc ' holds there.
        if (a is string || b is string) return Convert.ToString(a) == Convert.ToString(b);
        return Convert.ToDecimal(a) == Convert.ToDecimal(b);
    }

    public Result ExecuteSql(string sql, Dictionary<string, object> parameters, bool schemaOnly)
    {
        lock (this)
        {
            var p = new Parser(sql, parameters);
            string verb = p.Next().ToUpperInvariant();
            switch (verb)
            {
                case "SELECT":
                {
                    int top = int.MaxValue;
                    if (p.At("TOP")) { p.Next(); top = int.Parse(p.Next()); }
                    // Only SELECT * from one table is understood. Tokens after the WHERE
                    // condition, such as ORDER BY, are never read, so rows come back in the
                    // table's stored order.
                    p.Expect("*");
                    p.Expect("FROM");
                    Table table = GetTable(p.Name());
                    var where = p.At("WHERE") ? (p.Next() == null ? null : p.Condition(table)) : (row => true);
                    var rows = schemaOnly ? new List<object[]>() : table.Rows.Where(where).Take(top).ToList();
                    return new Result { Table = table, Rows = rows };
                }
                case "INSERT":
                {
                    if (p.At("INTO")) p.Next();
                    Table table = GetTable(p.Name());
                    var columns = new List<string>();
                    p.Expect("(");
                    do { columns.Add(p.Name()); } while (p.Next() == ",");
                    p.Expect("VALUES");
                    p.Expect("(");
                    var row = new object[table.Columns.Count];
                    int i = 0;
                    do { int c = table.Index(columns[i++]); row[c] = Coerce(table.Columns[c], p.Value()); } while (p.Next() == ",");
                    // An identity column always gets one more than the largest value now in the
                    // table, and any value the INSERT gave for it is overwritten. SQL Server keeps
                    // its own counter, which does not go back after rows are removed, and refuses
                    // an explicit identity value unless IDENTITY_INSERT is on.
                    for (int c = 0; c < table.Columns.Count; c++)
                        if (table.Columns[c].Identity)
                            row[c] = table.Rows.Select(r => (int?)r[c] ?? 0).DefaultIfEmpty(0).Max() + 1;
                    // No constraint is checked before the row is added, so a duplicate key or a
                    // missing required value is accepted here, where SQL Server would reject the
                    // INSERT.
                    table.Rows.Add(row);
                    Save();
                    return new Result { Affected = 1 };
                }
                case "UPDATE":
                {
                    Table table = GetTable(p.Name());
                    p.Expect("SET");
                    var sets = new List<(int, object)>();
                    do
                    {
                        int c = table.Index(p.Name());
                        p.Expect("=");
                        sets.Add((c, Coerce(table.Columns[c], p.Value())));
                    } while (p.At(",") && p.Next() == ",");
                    var where = p.At("WHERE") ? (p.Next() == null ? null : p.Condition(table)) : (row => true);
                    var rows = table.Rows.Where(where).ToList();
                    foreach (object[] row in rows)
                        foreach (var (c, value) in sets) row[c] = value;
                    Save();
                    return new Result { Affected = rows.Count };
                }
                default:
                    throw new InvalidOperationException("Statement not supported by the stand-in: " + sql);
            }
        }
    }
}

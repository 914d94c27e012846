// Stand-in for the SQL engine inside Microsoft SQL Server and VistaDB 3 (shared by stubs/SqlServer and
// stubs/VistaDB): runs the T-SQL forms the parts send over one SQLite file (Mono.Data.Sqlite).
// Supported: [names], N'..', dbo., TOP n, GETDATE(), @@IDENTITY/SCOPE_IDENTITY(), DECLARE/SET/SELECT @v=,
// IF [NOT] EXISTS ... [BEGIN..END] [ELSE ..], several statements without separators, WITH (NOLOCK),
// CREATE TABLE .. IDENTITY .. CONSTRAINT .. PRIMARY KEY CLUSTERED, CREATE [UNIQUE] [NON]CLUSTERED INDEX,
// GRANT (no-op), sysobjects/object_id/OBJECTPROPERTY, BEGIN TRAN/COMMIT/ROLLBACK, '+' on strings.
// Character columns compare without case (COLLATE NOCASE), as SQL Server's default collation does.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlCore
{
    /// <summary>
    /// Runs T-SQL batches over one open SQLite connection, imitating SQL Server. Execute tokenizes
    /// the text and parses it into statement, BEGIN..END block and IF nodes, then runs the nodes in
    /// order. Each statement is rewritten into SQLite SQL, and declared variables are bound as @
    /// parameters. Query results are turned into DataTables typed from the declared schema. Results
    /// build up per Execute call, while the last identity value, the row count and a schema cache
    /// keyed on SQLite's schema_version stay on the batch between calls. RunScript splits a script
    /// on GO lines and runs each part on one batch.
    /// </summary>
    public sealed class TSqlResult
    {
        public DataTable Table;          // null when no row set
        public int RecordsAffected = -1; // -1 none
    }

    public class TSqlException : Exception
    {
        public TSqlException(string message) : base(message) { }
    }

    sealed class Tok
    {
        public string Text; public char Kind; // w word, q [quoted], s 'string', n number, v @var, g @@global, p punctuation, r raw SQLite
        public Tok(char k, string t) { Kind = k; Text = t; }
        public string Up { get { return Kind == 'w' ? Text.ToUpperInvariant() : ""; } }
        public bool Is(string s) { return Kind == 'w' && string.Equals(Text, s, StringComparison.OrdinalIgnoreCase); }
        public bool P(string s) { return Kind == 'p' && Text == s; }
        public bool Name { get { return Kind == 'q' || Kind == 'w'; } }
    }

    sealed class Var { public object Value = DBNull.Value; public Type Type; }

    sealed class Node
    {
        public char Kind; // s simple, b block, i if
        public List<Tok> Toks; public List<Node> Body; public Node Then, Else;
    }

    public sealed class TSqlBatch
    {
        readonly SqliteConnection cn;
        object lastIdentity = DBNull.Value;
        int rowCount;
        long schemaVersion = -1;
        Dictionary<string, Type> colTypes, identityCols;
        HashSet<string> identityTables;
        Dictionary<string, Var> vars;
        List<TSqlResult> results;
        bool returned;

        /// <summary>Values of @@names the host serves (e.g. @@SPID), compared without case.</summary>
        public IDictionary<string, object> GlobalVariables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        /// <summary>Called for a statement SqlCore does not run (USE, EXEC, KILL, CREATE DATABASE ...): its
        /// T-SQL text; returns the results to add. Unset: such a statement fails with TSqlException.</summary>
        public Func<string, IList<TSqlResult>> OtherStatement;

        public TSqlBatch(SqliteConnection openConnection) { cn = openConnection; }

        public static void RunScript(string databaseFile, string tsqlScriptText)
        {
            using (var c = new SqliteConnection("Data Source=" + databaseFile + ";Version=3"))
            {
                c.Open();
                var b = new TSqlBatch(c);
                var sb = new StringBuilder();
                foreach (var line in (tsqlScriptText + "\nGO").Split('\n'))
                {
                    if (line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
                    {
                        if (sb.ToString().Trim().Length > 0) b.Execute(sb.ToString(), null);
                        sb.Length = 0;
                    }
                    else sb.Append(line).Append('\n');
                }
            }
        }

        public List<TSqlResult> Execute(string tsql, IDictionary<string, object> parameters)
        {
            vars = new Dictionary<string, Var>(StringComparer.OrdinalIgnoreCase);
            if (parameters != null)
                foreach (var kv in parameters)
                {
                    object v = kv.Value ?? DBNull.Value;
                    vars[kv.Key.TrimStart('@')] = new Var { Value = v, Type = v is DBNull ? null : v.GetType() };
                }
            results = new List<TSqlResult>();
            returned = false;
            try
            {
                var toks = Tokenize(tsql);
                int p = 0;
                var nodes = new List<Node>();
                while (p < toks.Count) { var n = ParseStatement(toks, ref p); if (n != null) nodes.Add(n); }
                foreach (var n in nodes) { if (returned) break; Run(n); }
            }
            catch (TSqlException) { throw; }
            catch (Exception e) { throw new TSqlException(Regex.Replace(e.Message, @"^SQLite error\s*", "")); }
            return results;
        }

        // ---------------------------------------------------------------- tokens
        static List<Tok> Tokenize(string s)
        {
            var l = new List<Tok>(); int i = 0, n = s.Length;
            while (i < n)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; continue; }
                if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'' || c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : c; var sb = new StringBuilder(); i++;
                    while (i < n) { if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                    l.Add(new Tok(c == '\'' ? 's' : 'q', sb.ToString())); continue;
                }
                if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
                {
                    int st = i; i++; if (c == '@' && i < n && s[i] == '@') i++;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                    string w = s.Substring(st, i - st);
                    l.Add(new Tok(w.StartsWith("@@") ? 'g' : w[0] == '@' ? 'v' : 'w', w)); continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    int st = i;
                    if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X')) { i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++; l.Add(new Tok('r', "X'" + s.Substring(st + 2, i - st - 2) + "'")); continue; }
                    while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    if (i < n && (s[i] == 'e' || s[i] == 'E')) { i++; if (i < n && (s[i] == '+' || s[i] == '-')) i++; while (i < n && char.IsDigit(s[i])) i++; }
                    l.Add(new Tok('n', s.Substring(st, i - st))); continue;
                }
                string two = i + 1 < n ? s.Substring(i, 2) : "";
                if (two == "<>" || two == "!=" || two == ">=" || two == "<=" || two == "!<" || two == "!>" || two == "||") { l.Add(new Tok('p', two)); i += 2; continue; }
                l.Add(new Tok('p', c.ToString())); i++;
            }
            return l;
        }

        // ---------------------------------------------------------------- statements
        static readonly HashSet<string> Starts = new HashSet<string>(("INSERT UPDATE DELETE DECLARE IF BEGIN END ELSE CREATE DROP ALTER GRANT DENY REVOKE " +
            "EXEC EXECUTE USE PRINT RETURN TRUNCATE COMMIT ROLLBACK WHILE KILL SAVE BREAK CONTINUE RAISERROR BACKUP RESTORE DBCC CHECKPOINT WAITFOR SELECT SET").Split(' '));

        Node ParseStatement(List<Tok> t, ref int p)
        {
            while (p < t.Count && t[p].P(";")) p++;
            if (p >= t.Count) return null;
            var f = t[p];
            if (f.Is("IF"))
            {
                p++; var cond = new List<Tok>(); int d = 0;
                while (p < t.Count)
                {
                    var x = t[p];
                    if (x.P("(")) d++; else if (x.P(")")) d--;
                    else if (d == 0 && Starts.Contains(x.Up)) break;
                    cond.Add(x); p++;
                }
                var node = new Node { Kind = 'i', Toks = cond, Then = ParseStatement(t, ref p) };
                int q = p; while (q < t.Count && t[q].P(";")) q++;
                if (q < t.Count && t[q].Is("ELSE")) { p = q + 1; node.Else = ParseStatement(t, ref p); }
                return node;
            }
            if (f.Is("BEGIN") && !(p + 1 < t.Count && (t[p + 1].Is("TRAN") || t[p + 1].Is("TRANSACTION") || t[p + 1].Is("DISTRIBUTED"))))
            {
                p++; var blk = new Node { Kind = 'b', Body = new List<Node>() };
                while (p < t.Count)
                {
                    while (p < t.Count && t[p].P(";")) p++;
                    if (p >= t.Count) break;
                    if (t[p].Is("END")) { p++; break; }
                    var n = ParseStatement(t, ref p); if (n != null) blk.Body.Add(n);
                }
                return blk;
            }
            return new Node { Kind = 's', Toks = ReadSimple(t, ref p) };
        }

        static List<Tok> ReadSimple(List<Tok> t, ref int p)
        {
            var r = new List<Tok> { t[p] }; string first = t[p].Up; p++;
            int d = 0, cases = 0; bool seenRows = false, seenSet = false, grantTo = false;
            while (p < t.Count)
            {
                var x = t[p]; string u = x.Up;
                if (x.P("(")) d++;
                else if (x.P(")")) d--;
                else if (x.P(";") && d == 0) { p++; break; }
                else if (d == 0 && x.Kind == 'w')
                {
                    var prev = r[r.Count - 1];
                    if (u == "CASE") cases++;
                    else if (u == "END" && cases > 0) cases--;
                    else if (first == "GRANT" || first == "DENY" || first == "REVOKE")
                    {
                        if (u == "TO" || (first == "REVOKE" && u == "FROM")) grantTo = true;
                        else if (grantTo && Starts.Contains(u) && !prev.Is("TO") && !prev.P(",")) break;
                    }
                    else if (u == "VALUES") seenRows = true;
                    else if (u == "SELECT" && first == "INSERT" && !seenRows) seenRows = true;
                    else if (u == "SET" && first == "UPDATE" && !seenSet) seenSet = true;
                    else if (u == "SELECT" && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Is("AS"))) { }
                    else if ((u == "DELETE" || u == "UPDATE") && prev.Is("ON")) { }
                    else if (Starts.Contains(u) && !(u == "ELSE" && cases > 0)) break;
                }
                r.Add(x); p++;
            }
            return r;
        }

        void Run(Node n)
        {
            if (returned || n == null) return;
            if (n.Kind == 'b') { foreach (var c in n.Body) { if (returned) return; Run(c); } return; }
            if (n.Kind == 'i')
            {
                var c = Rewrite(n.Toks);
                var v = Query("SELECT CASE WHEN (" + Emit(c) + ") THEN 1 ELSE 0 END", c, false).Rows[0][0];
                if (Convert.ToInt64(v) == 1) Run(n.Then); else Run(n.Else);
                return;
            }
            RunSimple(n.Toks);
        }

        void RunSimple(List<Tok> t)
        {
            string u = t[0].Up;
            t = Rewrite(t);
            switch (u)
            {
                case "SELECT": Select(t); return;
                case "INSERT":
                    if (t.Count > 1 && !t[1].Is("INTO")) t.Insert(1, new Tok('w', "INTO"));
                    NonQuery(t);
                    var tbl = t[2].Text;
                    if (Schema().Item2.Contains(tbl)) lastIdentity = Query("SELECT last_insert_rowid()", null, false).Rows[0][0];
                    return;
                case "UPDATE": NonQuery(t); return;
                case "DELETE":
                    if (t.Count > 1 && !t[1].Is("FROM")) t.Insert(1, new Tok('w', "FROM"));
                    NonQuery(t); return;
                // TRUNCATE becomes a plain DELETE, so an AUTOINCREMENT counter keeps counting up.
                // This is unlike SQL Server, where TRUNCATE TABLE resets the identity back to its
                // seed.
                case "TRUNCATE": Exec("DELETE FROM " + Emit(t.Skip(2).ToList()), null); return;
                case "DECLARE": Declare(t); return;
                case "SET":
                    if (t.Count > 2 && t[1].Kind == 'v' && t[2].P("="))
                        Assign(t[1].Text, Scalar(Emit(t.Skip(3).ToList()), t.Skip(3).ToList()));
                    return; // SET options (NOCOUNT, IDENTITY_INSERT ...) change nothing here
                case "GRANT": case "DENY": case "REVOKE": case "PRINT": case "SAVE": return;
                case "RETURN": returned = true; return;
                // BEGIN TRAN is sent to SQLite as BEGIN, so a nested BEGIN TRAN fails with an
                // error. SQL Server instead nests it and raises @@TRANCOUNT.
                case "BEGIN": Exec("BEGIN", null); return;
                case "COMMIT": Exec("COMMIT", null); return;
                // ROLLBACK always undoes the whole transaction, and SAVE is a no-op above. So
                // ROLLBACK TRAN with a savepoint name does not stop at that savepoint, as it does
                // in SQL Server.
                case "ROLLBACK": Exec("ROLLBACK", null); return;
                case "CREATE":
                    int k = 1; while (k < t.Count && (t[k].Is("UNIQUE") || t[k].Is("CLUSTERED") || t[k].Is("NONCLUSTERED"))) k++;
                    if (t[1].Is("TABLE")) { Exec(CreateTable(t), null); return; }
                    if (k < t.Count && t[k].Is("INDEX")) { Exec(CreateIndex(t), null); return; }
                    break;
                case "DROP":
                    if (t.Count > 2 && t[1].Is("INDEX")) { var nm = t.Count > 4 && t[3].P(".") ? t[4] : t[2]; Exec("DROP INDEX \"" + nm.Text + "\"", null); return; }
                    if (t.Count > 1 && (t[1].Is("TABLE") || t[1].Is("VIEW") || t[1].Is("TRIGGER"))) { Exec(Emit(t), t); return; }
                    break;
                case "ALTER": Exec(Emit(t), t); return;
            }
            // WHILE, BREAK and CONTINUE are split into statements but are not run as a loop here.
            // Like EXEC, they reach OtherStatement or fail.
            if (OtherStatement == null) throw new TSqlException("Statement not supported: " + Emit(t));
            var more = OtherStatement(string.Join(" ", t.Select(Plain)));
            if (more != null) results.AddRange(more);
        }

        static string Plain(Tok x)
        {
            switch (x.Kind) { case 's': return "N'" + x.Text.Replace("'", "''") + "'"; case 'q': return "[" + x.Text.Replace("]", "]]") + "]"; default: return x.Text; }
        }

        void Declare(List<Tok> t)
        {
            int p = 1;
            while (p < t.Count)
            {
                if (t[p].P(",")) { p++; continue; }
                string name = t[p++].Text.TrimStart('@');
                if (p < t.Count && t[p].Is("AS")) p++;
                string type = p < t.Count ? t[p++].Text : "sql_variant";
                if (p < t.Count && t[p].P("(")) { while (p < t.Count && !t[p].P(")")) p++; p++; }
                // DECLARE of a name already declared in the batch just replaces the variable. SQL
                // Server rejects this with an error. The declared length, e.g. nvarchar(10), is
                // skipped above, so assigned strings are not cut to it, unlike SQL Server.
                var v = new Var { Type = MapType(type) }; vars[name] = v;
                if (p < t.Count && t[p].P("="))
                {
                    p++; var e = new List<Tok>(); int d = 0;
                    while (p < t.Count && !(d == 0 && t[p].P(","))) { if (t[p].P("(")) d++; if (t[p].P(")")) d--; e.Add(t[p++]); }
                    Assign(name, Scalar(Emit(e), e));
                }
            }
        }

        void Assign(string name, object value)
        {
            Var v;
            if (!vars.TryGetValue(name.TrimStart('@'), out v)) throw new TSqlException("Must declare the scalar variable \"" + name + "\".");
            v.Value = v.Type == null ? (value ?? DBNull.Value) : Conv(value, v.Type);
        }

        void Select(List<Tok> t)
        {
            int p = 1;
            while (p < t.Count && (t[p].Is("ALL") || t[p].Is("DISTINCT"))) p++;
            if (p + 1 < t.Count && t[p].Kind == 'v' && t[p + 1].P("="))
            {
                // SELECT @a = expr, @b = expr [FROM ...]: the last row's values are kept.
                var names = new List<string>(); var outT = new List<Tok>(t.Take(p)); int d = 0; bool start = true;
                while (p < t.Count)
                {
                    if (d == 0 && (t[p].Is("FROM") || t[p].Is("WHERE") || t[p].Is("ORDER") || t[p].Is("GROUP") || t[p].Is("LIMIT"))) break;
                    if (start && t[p].Kind == 'v' && p + 1 < t.Count && t[p + 1].P("=")) { names.Add(t[p].Text); p += 2; start = false; continue; }
                    if (t[p].P("(")) d++; if (t[p].P(")")) d--;
                    start = d == 0 && t[p].P(",");
                    outT.Add(t[p++]);
                }
                outT.AddRange(t.Skip(p));
                var tb = Query(Emit(outT), outT, true);
                if (tb.Rows.Count > 0) { var row = tb.Rows[tb.Rows.Count - 1]; for (int i = 0; i < names.Count; i++) Assign(names[i], row[i]); }
                rowCount = tb.Rows.Count;
                return;
            }
            var table = Query(Emit(t), t, true);
            rowCount = table.Rows.Count;
            results.Add(new TSqlResult { Table = table });
        }

        void NonQuery(List<Tok> t)
        {
            int n = Exec(Emit(t), t);
            rowCount = n;
            results.Add(new TSqlResult { RecordsAffected = n });
        }

        // ---------------------------------------------------------------- translation to SQLite
        List<string> used;

        List<Tok> Rewrite(List<Tok> t)
        {
            var o = new List<Tok>();
            for (int i = 0; i < t.Count; i++)
            {
                var x = t[i]; string u = x.Up;
                if (x.Name && x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < t.Count && t[i + 1].P(".")) { i++; continue; }
                if (u == "WITH" && i + 2 < t.Count && t[i + 1].P("(") && Hint(t[i + 2])) { i = Close(t, i + 1); continue; }
                if (x.P("(") && i + 1 < t.Count && Hint(t[i + 1]) && o.Count > 0 && o[o.Count - 1].Name && !o[o.Count - 1].Is("IN")) { i = Close(t, i); continue; }
                if (u == "GETDATE" && i + 2 < t.Count && t[i + 1].P("(")) { o.Add(new Tok('r', "strftime('%Y-%m-%d %H:%M:%f','now','localtime')")); i += 2; continue; }
                // SCOPE_IDENTITY() gives the same value as @@IDENTITY here. In SQL Server the two
                // differ when a trigger inserts into another identity table.
                if (u == "SCOPE_IDENTITY" && i + 2 < t.Count && t[i + 1].P("(")) { o.Add(new Tok('g', "@@IDENTITY")); i += 2; continue; }
                if (u == "ISNULL") { o.Add(new Tok('w', "IFNULL")); continue; }
                // LEN becomes SQLite LENGTH, which counts trailing spaces, while SQL Server's LEN
                // leaves them out. For example, LEN('ab  ') is 4 here but 2 in SQL Server.
                if (u == "LEN") { o.Add(new Tok('w', "LENGTH")); continue; }
                if (u == "SUBSTRING") { o.Add(new Tok('w', "SUBSTR")); continue; }
                if (u == "SYSOBJECTS")
                {
                    // Every object in sqlite_master other than a table or view, indexes and
                    // triggers included, is listed with xtype 'K'. In SQL Server, triggers are
                    // 'TR' and plain indexes do not appear in sysobjects. The id is the SQLite
                    // rowid.
                    o.Add(new Tok('r', "(SELECT rowid AS id, name AS name, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'K' END AS xtype FROM sqlite_master WHERE name NOT LIKE 'sqlite%')"));
                    var nx = i + 1 < t.Count ? t[i + 1] : null;
                    if (nx == null || !(nx.Is("AS") || (nx.Name && !Regex.IsMatch(nx.Up, "^(WHERE|INNER|LEFT|RIGHT|JOIN|ON|ORDER|GROUP|CROSS|FULL|UNION|HAVING)$")))) o.Add(new Tok('w', "sysobjects"));
                    continue;
                }
                if (u == "OBJECT_ID" && i + 3 < t.Count && t[i + 1].P("(") && t[i + 3].P(")"))
                {
                    string nm = t[i + 2].Kind == 'v' ? Convert.ToString(Get(t[i + 2].Text)) : t[i + 2].Text;
                    nm = nm.Split('.').Last().Trim('[', ']', '"');
                    o.Add(new Tok('r', "(SELECT rowid FROM sqlite_master WHERE name = '" + nm.Replace("'", "''") + "' COLLATE NOCASE)"));
                    i += 3; continue;
                }
                if (u == "OBJECTPROPERTY" && i + 1 < t.Count && t[i + 1].P("("))
                {
                    int e = Close(t, i + 1), comma = i + 2; int d = 0;
                    for (; comma < e; comma++) { if (t[comma].P("(")) d++; if (t[comma].P(")")) d--; if (d == 0 && t[comma].P(",")) break; }
                    string prop = comma + 1 < e ? t[comma + 1].Text.ToLowerInvariant() : "";
                    // IsIndexed always reads 1, and any property other than IsUserTable, IsTable
                    // and IsView reads 0. SQL Server checks each of these properties on the object
                    // itself.
                    string cond = prop == "isusertable" || prop == "istable" ? "type='table'" : prop == "isview" ? "type='view'" : prop == "isindexed" ? "1" : "0";
                    o.Add(new Tok('r', "(SELECT CASE WHEN " + cond + " THEN 1 ELSE 0 END FROM sqlite_master WHERE rowid = ("));
                    o.AddRange(Rewrite(t.GetRange(i + 2, comma - i - 2)));
                    o.Add(new Tok('r', "))"));
                    i = e; continue;
                }
                if (u == "CAST" && i + 1 < t.Count && t[i + 1].P("("))
                {
                    int e = Close(t, i + 1), a = e - 1;
                    while (a > i && !t[a].Is("AS")) a--;
                    var inner = Rewrite(t.GetRange(i + 2, a - i - 2));
                    var ty = MapType(t[a + 1].Text);
                    o.Add(new Tok('w', "CAST")); o.Add(new Tok('p', "(")); o.AddRange(inner); o.Add(new Tok('w', "AS"));
                    o.Add(new Tok('r', ty == typeof(string) || ty == typeof(DateTime) || ty == typeof(Guid) ? "TEXT" : ty == typeof(double) ? "REAL" : ty == typeof(decimal) ? "NUMERIC" : ty == null ? t[a + 1].Text : "INTEGER"));
                    o.Add(new Tok('p', ")")); i = e; continue;
                }
                if (x.P("!<")) { o.Add(new Tok('p', ">=")); continue; }
                if (x.P("!>")) { o.Add(new Tok('p', "<=")); continue; }
                o.Add(x);
            }
            Top(o);
            // '+' turns into concatenation whenever either side looks like a string, so 'a' + 1
            // gives 'a1'. SQL Server would try to convert 'a' to int and fail.
            for (int i = 0; i < o.Count; i++) if (o[i].P("+") && i > 0 && (Stringy(o, i - 1, false) || Stringy(o, i + 1, true))) o[i] = new Tok('p', "||");
            return o;
        }

        static bool Hint(Tok x) { return x.Kind == 'w' && Regex.IsMatch(x.Up, "^(NOLOCK|ROWLOCK|UPDLOCK|HOLDLOCK|READPAST|READUNCOMMITTED|TABLOCK|TABLOCKX|PAGLOCK|XLOCK|NOWAIT|READCOMMITTED|SERIALIZABLE|REPEATABLEREAD)$"); }

        static int Close(List<Tok> t, int open)
        {
            int d = 0;
            for (int i = open; i < t.Count; i++) { if (t[i].P("(")) d++; else if (t[i].P(")") && --d == 0) return i; }
            return t.Count - 1;
        }

        // SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n, at the end of that SELECT.
        static void Top(List<Tok> o)
        {
            for (int i = o.Count - 1; i >= 0; i--)
            {
                if (!o[i].Is("SELECT")) continue;
                int p = i + 1; while (p < o.Count && (o[p].Is("ALL") || o[p].Is("DISTINCT"))) p++;
                if (p >= o.Count || !o[p].Is("TOP")) continue;
                List<Tok> n; int e;
                if (o[p + 1].P("(")) { e = Close(o, p + 1); n = o.GetRange(p + 1, e - p); } else { e = p + 1; n = new List<Tok> { o[p + 1] }; }
                // PERCENT is dropped, so TOP 10 PERCENT returns 10 rows instead of a tenth of the
                // rows.
                if (e + 1 < o.Count && o[e + 1].Is("PERCENT")) e++;
                o.RemoveRange(p, e - p + 1);
                int d = 0, end = p;
                for (; end < o.Count; end++) { if (o[end].P("(")) d++; else if (o[end].P(")") && --d < 0) break; else if (d == 0 && (o[end].Is("UNION") || o[end].P(";"))) break; }
                o.Insert(end, new Tok('w', "LIMIT")); o.InsertRange(end + 1, n);
            }
        }

        static readonly Regex StrFn = new Regex("^(UPPER|LOWER|LTRIM|RTRIM|REPLACE|SUBSTR|LEFT|RIGHT|IFNULL|COALESCE|TRIM)$");

        bool Stringy(List<Tok> o, int i, bool forward)
        {
            if (i < 0 || i >= o.Count) return false;
            var x = o[i];
            if (x.Kind == 's') return true;
            if (x.Kind == 'v') { var v = Get(x.Text); return v is string; }
            if (!forward && x.P(")"))
            {
                int d = 0, j = i; for (; j >= 0; j--) { if (o[j].P(")")) d++; else if (o[j].P("(") && --d == 0) break; }
                if (j > 0 && o[j - 1].Is("CAST")) return o[i - 1].Text == "TEXT";
                return j > 0 && StrFn.IsMatch(o[j - 1].Up);
            }
            if (forward && x.Is("CAST")) { int e = Close(o, i + 1); return o[e - 1].Text == "TEXT"; }
            if (forward && StrFn.IsMatch(x.Up) && i + 1 < o.Count && o[i + 1].P("(")) return true;
            if (x.Name && !StrFn.IsMatch(x.Up))
            {
                if (forward) while (i + 2 < o.Count && o[i + 1].P(".")) { i += 2; x = o[i]; }
                Type ty; return Schema().Item1.TryGetValue(x.Text, out ty) && ty == typeof(string);
            }
            return false;
        }

        string Emit(List<Tok> t)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < t.Count; i++)
            {
                var x = t[i];
                if (i > 0 && !x.P(".") && !t[i - 1].P(".") && !x.P(",") && !x.P(")") && !t[i - 1].P("(")) sb.Append(' ');
                switch (x.Kind)
                {
                    case 's': sb.Append('\'').Append(x.Text.Replace("'", "''")).Append('\''); break;
                    case 'q': sb.Append('"').Append(x.Text.Replace("\"", "\"\"")).Append('"'); break;
                    case 'v':
                        string k = x.Text.Substring(1).ToLowerInvariant();
                        if (!vars.ContainsKey(k)) throw new TSqlException("Must declare the scalar variable \"" + x.Text + "\".");
                        if (used != null && !used.Contains(k)) used.Add(k);
                        sb.Append("@").Append(k); break;
                    case 'g': sb.Append(Literal(Global(x.Text))); break;
                    default: sb.Append(x.Text); break;
                }
            }
            return sb.ToString();
        }

        object Global(string name)
        {
            object v;
            switch (name.ToUpperInvariant())
            {
                case "@@IDENTITY": return lastIdentity is DBNull ? (object)DBNull.Value : Convert.ToDecimal(lastIdentity);
                case "@@ROWCOUNT": return rowCount;
                // @@ERROR is fixed at 0, since a failing statement throws TSqlException instead of
                // setting an error number.
                case "@@ERROR": return 0;
            }
            if (GlobalVariables != null && GlobalVariables.TryGetValue(name, out v)) return v;
            throw new TSqlException("Unknown global variable " + name);
        }

        static string Literal(object v)
        {
            if (v == null || v is DBNull) return "NULL";
            v = ToDb(v);
            if (v is string) return "'" + ((string)v).Replace("'", "''") + "'";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        object Get(string name) { Var v; return vars.TryGetValue(name.TrimStart('@'), out v) ? v.Value : null; }

        static object ToDb(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is Guid || v is char) return v.ToString();
            if (v is decimal) { var d = (decimal)v; return d == decimal.Truncate(d) && Math.Abs(d) < long.MaxValue ? (object)(long)d : (double)d; }
            if (v is byte || v is sbyte || v is short || v is ushort || v is int || v is uint) return Convert.ToInt64(v);
            if (v is float) return (double)(float)v;
            return v;
        }

        // ---------------------------------------------------------------- running SQLite
        SqliteCommand Cmd(string sql)
        {
            var c = cn.CreateCommand(); c.CommandText = sql;
            if (used != null) foreach (var k in used) c.Parameters.Add(new SqliteParameter("@" + k, ToDb(vars[k].Value)));
            return c;
        }

        int Exec(string sql, List<Tok> t)
        {
            used = new List<string>(); if (t != null) Emit(t);
            using (var c = Cmd(sql)) { int n = c.ExecuteNonQuery(); used = null; return n; }
        }

        object Scalar(string expr, List<Tok> t)
        {
            var tb = Query("SELECT " + expr, t, false);
            return tb.Rows.Count > 0 ? tb.Rows[0][0] : DBNull.Value;
        }

        DataTable Query(string sql, List<Tok> t, bool select)
        {
            used = new List<string>(); if (t != null) Emit(t);
            var items = t == null ? null : select ? Items(t) : new List<List<Tok>> { t };
            using (var c = Cmd(sql))
            using (var r = c.ExecuteReader())
            {
                used = null;
                int n = r.FieldCount; var types = new Type[n]; var names = new string[n];
                bool mapped = items != null && items.Count == n;
                for (int i = 0; i < n; i++)
                {
                    string decl = r.GetDataTypeName(i) ?? "";
                    if (decl == "INTEGER") { Type it; types[i] = Schema().Item3.TryGetValue(r.GetName(i), out it) ? it : typeof(long); }
                    else if (decl != "") types[i] = MapType(decl);
                    if (types[i] == null && mapped) types[i] = Infer(items[i]);
                    names[i] = mapped ? ItemName(items[i], r.GetName(i)) : (Regex.IsMatch(r.GetName(i), @"^[A-Za-z_][\w ]*$") ? r.GetName(i) : "");
                }
                var rows = new List<object[]>();
                while (r.Read())
                {
                    var row = new object[n];
                    for (int i = 0; i < n; i++)
                    {
                        object v;
                        try { v = r.GetValue(i); } catch (Exception) { try { v = r.GetString(i); } catch (Exception) { v = DBNull.Value; } }
                        if (types[i] == null && !(v is DBNull)) types[i] = v.GetType();
                        row[i] = v;
                    }
                    rows.Add(row);
                }
                var tb = new DataTable();
                for (int i = 0; i < n; i++)
                {
                    string cname = names[i] == "" ? "Column" + (i + 1) : names[i];
                    while (tb.Columns.Contains(cname)) cname += "_";
                    var col = tb.Columns.Add(cname, types[i] ?? typeof(string));
                    col.Caption = names[i];
                }
                foreach (var row in rows)
                {
                    for (int i = 0; i < n; i++) row[i] = Conv(row[i], tb.Columns[i].DataType);
                    tb.Rows.Add(row);
                }
                return tb;
            }
        }

        // Top-level items of a SELECT list (split on commas, before FROM).
        static List<List<Tok>> Items(List<Tok> t)
        {
            var l = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0, p = 1;
            while (p < t.Count && (t[p].Is("ALL") || t[p].Is("DISTINCT"))) p++;
            for (; p < t.Count; p++)
            {
                var x = t[p];
                if (d == 0 && (x.Is("FROM") || x.Is("WHERE") || x.Is("ORDER") || x.Is("GROUP") || x.Is("UNION") || x.Is("LIMIT") || x.Is("INTO") || x.Is("HAVING"))) break;
                if (x.P("(")) d++; if (x.P(")")) d--;
                if (d == 0 && x.P(",")) { l.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(x);
            }
            l.Add(cur);
            return l.Any(i => i.Count == 0 || i.Any(x => x.P("*") && i.Count == 1 || i.Count == 3 && i[2].P("*"))) ? null : l;
        }

        // 2 for "expr AS name", 1 for "expr name", else 0.
        static int Alias(List<Tok> it)
        {
            int n = it.Count;
            if (n < 2 || !it[n - 1].Name || it[n - 1].Is("END")) return 0;
            if (it[n - 2].Is("AS")) return 2;
            return it[n - 2].Kind != 'p' || it[n - 2].P(")") ? 1 : 0;
        }

        static string ItemName(List<Tok> it, string sqliteName)
        {
            int n = it.Count; var last = it[n - 1];
            if (n == 1 && last.Name || Alias(it) > 0 || n >= 3 && last.Name && it[n - 2].P(".")) return last.Text;
            return "";
        }

        Type Infer(List<Tok> it)
        {
            int n = it.Count - Alias(it);
            if (n <= 0) return null;
            var f = it[0];
            if (f.Is("COUNT")) return typeof(int);
            if (f.Kind == 'g' && f.Text.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase)) return typeof(decimal);
            if (f.Kind == 'r' && f.Text.StartsWith("strftime")) return typeof(DateTime);
            if (n == 1 && f.Kind == 'n') return f.Text.Contains(".") ? typeof(decimal) : (long.Parse(f.Text) <= int.MaxValue ? typeof(int) : typeof(long));
            if (n == 1 && f.Kind == 's') return typeof(string);
            if (n == 1 && f.Kind == 'v') { Var v; if (vars.TryGetValue(f.Text.Substring(1), out v)) return v.Type; }
            if (n == 1 && f.Kind == 'g') { var g = Global(f.Text); return g is DBNull ? null : g.GetType(); }
            if (f.Is("CAST")) { int a = n - 2; while (a > 0 && !it[a].Is("AS")) a--; if (a > 0) return MapType(it[a + 1].Text); }
            if ((f.Is("MAX") || f.Is("MIN")) && it[n - 1].P(")") && it[n - 2].Name) { Type ty; if (Schema().Item1.TryGetValue(it[n - 2].Text, out ty)) return ty; }
            return null;
        }

        static Type MapType(string sqlType)
        {
            string s = Regex.Replace(sqlType.ToLowerInvariant(), @"\(.*", "").Trim();
            switch (s)
            {
                case "int": case "integer": return typeof(int);
                case "bigint": return typeof(long);
                case "smallint": return typeof(short);
                case "tinyint": return typeof(byte);
                case "bit": return typeof(bool);
                case "datetime": case "smalldatetime": case "date": case "datetime2": return typeof(DateTime);
                case "float": case "real": case "double": return typeof(double);
                case "decimal": case "numeric": case "money": case "smallmoney": return typeof(decimal);
                case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "sysname": case "xml": return typeof(string);
                case "image": case "varbinary": case "binary": case "timestamp": case "blob": return typeof(byte[]);
                case "uniqueidentifier": return typeof(Guid);
            }
            return null;
        }

        static object Conv(object v, Type t)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (t == null || t.IsInstanceOfType(v)) return v;
            try
            {
                if (t == typeof(string)) return v is DateTime ? ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) : Convert.ToString(v, CultureInfo.InvariantCulture);
                if (t == typeof(DateTime)) return v is string ? DateTime.Parse((string)v, CultureInfo.InvariantCulture) : Convert.ToDateTime(v);
                if (t == typeof(Guid)) return v is byte[] ? new Guid((byte[])v) : new Guid(v.ToString());
                if (t == typeof(bool)) return v is string ? ((string)v == "1" || ((string)v).Equals("true", StringComparison.OrdinalIgnoreCase)) : Convert.ToInt64(v) != 0;
                if (t == typeof(byte[])) return v is string ? Encoding.UTF8.GetBytes((string)v) : v;
                return Convert.ChangeType(v, t, CultureInfo.InvariantCulture);
            }
            catch (Exception) { throw new TSqlException("Conversion failed when converting the value '" + v + "' to data type " + t.Name + "."); }
        }

        // (column name -> type of all tables, identity tables, identity column name -> declared type)
        Tuple<Dictionary<string, Type>, HashSet<string>, Dictionary<string, Type>> Schema()
        {
            long ver;
            using (var c = cn.CreateCommand()) { c.CommandText = "PRAGMA schema_version"; ver = Convert.ToInt64(c.ExecuteScalar()); }
            if (ver != schemaVersion)
            {
                colTypes = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
                identityTables = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                identityCols = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
                var tables = new List<string[]>();
                using (var c = cn.CreateCommand())
                {
                    c.CommandText = "SELECT name, sql FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%'";
                    using (var r = c.ExecuteReader()) while (r.Read()) tables.Add(new[] { r.GetString(0), r.IsDBNull(1) ? "" : r.GetString(1) });
                }
                foreach (var tb in tables)
                {
                    var m = Regex.Match(tb[1], "\"?(\\w+)\"? INTEGER PRIMARY KEY AUTOINCREMENT /\\*(\\w+)\\*/");
                    if (m.Success) { identityTables.Add(tb[0]); identityCols[m.Groups[1].Value] = MapType(m.Groups[2].Value) ?? typeof(long); }
                    using (var c = cn.CreateCommand())
                    {
                        c.CommandText = "PRAGMA table_info(\"" + tb[0] + "\")";
                        using (var r = c.ExecuteReader())
                            while (r.Read()) { var ty = MapType(r.GetString(2)); if (ty != null && !colTypes.ContainsKey(r.GetString(1))) colTypes[r.GetString(1)] = ty; }
                    }
                }
                foreach (var kv in identityCols) colTypes[kv.Key] = kv.Value;
                schemaVersion = ver;
            }
            return Tuple.Create(colTypes, identityTables, identityCols);
        }

        // ---------------------------------------------------------------- DDL
        string CreateTable(List<Tok> t)
        {
            string name = t[2].Text; int open = 3; while (open < t.Count && !t[open].P("(")) open++;
            int close = Close(t, open);
            var defs = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
            for (int i = open + 1; i < close; i++)
            {
                if (t[i].P("(")) d++; if (t[i].P(")")) d--;
                if (d == 0 && t[i].P(",")) { defs.Add(cur); cur = new List<Tok>(); } else cur.Add(t[i]);
            }
            defs.Add(cur);
            string identity = null;
            foreach (var df in defs) for (int i = 0; i + 1 < df.Count; i++) if (df[i].Is("IDENTITY") && !df[0].Is("CONSTRAINT")) identity = df[0].Text;
            var outDefs = new List<string>();
            foreach (var df0 in defs)
            {
                var df = df0.Where(x => !x.Is("CLUSTERED") && !x.Is("NONCLUSTERED")).ToList();
                if (df.Count == 0) continue;
                int p = 0; string cons = "";
                if (df[0].Is("CONSTRAINT")) { cons = "CONSTRAINT \"" + df[1].Text + "\" "; p = 2; }
                if (df[p].Is("PRIMARY") || df[p].Is("UNIQUE"))
                {
                    int o = p; while (!df[o].P("(")) o++;
                    var cols = df.GetRange(o + 1, Close(df, o) - o - 1);
                    var names = cols.Where(x => x.Name && !x.Is("ASC") && !x.Is("DESC")).Select(x => x.Text).ToList();
                    if (identity != null && names.Count == 1 && names[0].Equals(identity, StringComparison.OrdinalIgnoreCase)) continue;
                    outDefs.Add(cons + (df[p].Is("PRIMARY") && identity == null ? "PRIMARY KEY" : "UNIQUE") + " (" + string.Join(", ", names.Select(x => "\"" + x + "\"")) + ")");
                    continue;
                }
                if (p > 0 || df[0].Is("FOREIGN") || df[0].Is("CHECK")) { outDefs.Add(Emit(df)); continue; }
                // column: name type[(n)] modifiers
                string col = df[0].Text, type = df[1].Text; p = 2;
                // The length stays in the SQLite type, but SQLite does not enforce it. A longer
                // string is stored whole instead of raising SQL Server's truncation error.
                if (p < df.Count && df[p].P("(")) { int e = Close(df, p); string arg = Emit(df.GetRange(p, e - p + 1)); if (!arg.ToLowerInvariant().Contains("max")) type += arg; p = e + 1; }
                if (type.Equals("integer", StringComparison.OrdinalIgnoreCase)) type = "int";
                var sb = new StringBuilder("\"" + col + "\" ");
                bool isId = col == identity;
                sb.Append(isId ? "INTEGER PRIMARY KEY AUTOINCREMENT /*" + Regex.Replace(type, @"\W.*", "") + "*/" : type);
                if (!isId && MapType(type) == typeof(string)) sb.Append(" COLLATE NOCASE");
                while (p < df.Count)
                {
                    var x = df[p];
                    if (x.Is("IDENTITY")) { p++; if (p < df.Count && df[p].P("(")) p = Close(df, p) + 1; continue; }
                    if (x.Is("CONSTRAINT")) { p += 2; continue; }
                    // Explicit COLLATE clauses are skipped, so a column declared with a
                    // case-sensitive collation still compares without case.
                    if (x.Is("COLLATE")) { p += 2; continue; }
                    if (x.Is("ROWGUIDCOL")) { p++; continue; }
                    if (x.Is("PRIMARY")) { p += 2; if (!isId) sb.Append(" PRIMARY KEY"); continue; }
                    if (x.Is("DEFAULT"))
                    {
                        p++; var e = new List<Tok>();
                        while (p < df.Count && !Regex.IsMatch(df[p].Up, "^(NOT|NULL|PRIMARY|UNIQUE|CONSTRAINT|CHECK|REFERENCES|COLLATE|IDENTITY|ROWGUIDCOL)$")) e.Add(df[p++]);
                        sb.Append(" DEFAULT (").Append(Emit(e)).Append(")"); continue;
                    }
                    sb.Append(' ').Append(Emit(new List<Tok> { x })); p++;
                }
                outDefs.Add(sb.ToString());
            }
            return "CREATE TABLE \"" + name + "\" (" + string.Join(", ", outDefs) + ")";
        }

        static string CreateIndex(List<Tok> t)
        {
            bool unique = t.Take(4).Any(x => x.Is("UNIQUE"));
            int i = 1; while (!t[i].Is("INDEX")) i++;
            string name = t[i + 1].Text; int on = i + 2; // ON
            string table = t[on + 1].Text; int open = on + 2; while (!t[open].P("(")) open++;
            var cols = t.GetRange(open + 1, Close(t, open) - open - 1);
            var sb = new StringBuilder();
            foreach (var c in cols) sb.Append(c.P(",") ? ", " : c.Name && !c.Is("ASC") && !c.Is("DESC") ? "\"" + c.Text + "\"" : " " + c.Text);
            return "CREATE " + (unique ? "UNIQUE " : "") + "INDEX \"" + name + "\" ON \"" + table + "\" (" + sb + ")";
        }
    }
}

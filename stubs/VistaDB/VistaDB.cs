// Stand-in for the VistaDB 3 ADO.NET provider (VistaDB.NET20: namespaces VistaDB, VistaDB.Provider).
// The .vdb3 file named by "Data Source=" is a SQLite file; commands run through SqlCore's T-SQL engine.
// Only the members the parts call are here.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using Mono.Data.Sqlite;
using SqlCore;

namespace VistaDB
{
    public enum VistaDBType
    {
        Unknown, Char, NChar, VarChar, NVarChar, Text, NText, TinyInt, SmallInt, Int, BigInt, Real, Float,
        Decimal, Money, SmallMoney, Bit, DateTime, SmallDateTime, Image, VarBinary, UniqueIdentifier, Timestamp
    }
}

namespace VistaDB.Diagnostic
{
    public class VistaDBException : Exception
    {
        public VistaDBException(string message, Exception inner) : base(message, inner) { }
    }
}

namespace VistaDB.Provider
{
    using VistaDB.Diagnostic;

    /// <summary>
    /// Unlike the provider's connection, which derives from DbConnection, this class implements
    /// only IDisposable, so it cannot be passed where a DbConnection or IDbConnection is expected.
    /// </summary>
    public sealed class VistaDBConnection : IDisposable
    {
        SqliteConnection sqlite;
        internal TSqlBatch Batch;

        public VistaDBConnection() { ConnectionString = ""; }
        public VistaDBConnection(string connectionString) { ConnectionString = connectionString; }

        public string ConnectionString { get; set; }
        public ConnectionState State { get { return sqlite == null ? ConnectionState.Closed : ConnectionState.Open; } }

        /// <summary>The file named by Data Source (quotes dropped, '\' read as the local separator).</summary>
        public string DataSource
        {
            get
            {
                foreach (var part in (ConnectionString ?? "").Split(';'))
                {
                    int eq = part.IndexOf('=');
                    if (eq > 0 && part.Substring(0, eq).Trim().Replace(" ", "").Equals("DataSource", StringComparison.OrdinalIgnoreCase))
                        return part.Substring(eq + 1).Trim().Trim('\'', '"').Replace('\\', Path.DirectorySeparatorChar);
                }
                return "";
            }
        }

        public void Open()
        {
            if (sqlite != null) throw new InvalidOperationException("The connection is already open.");
            string file = DataSource;
            if (file == "" || !File.Exists(file))
                throw new VistaDBException("Database file not found: " + file, new FileNotFoundException(file));
            var c = new SqliteConnection("Data Source=" + file + ";Version=3");
            c.Open();
            sqlite = c;
            Batch = new TSqlBatch(c);
        }

        public void Close()
        {
            if (sqlite != null) sqlite.Dispose();
            sqlite = null; Batch = null;
        }

        public void Dispose() { Close(); }

        public VistaDBCommand CreateCommand() { return new VistaDBCommand("", this); }
    }

    /// <summary>
    /// Unlike the provider's command, which derives from DbCommand, this class implements only
    /// IDisposable, so code typed against DbCommand or IDbCommand cannot take it.
    /// </summary>
    public sealed class VistaDBCommand : IDisposable
    {
        public VistaDBCommand() : this("", null) { }
        public VistaDBCommand(string commandText) : this(commandText, null) { }
        public VistaDBCommand(string commandText, VistaDBConnection connection)
        {
            CommandText = commandText; Connection = connection; Parameters = new VistaDBParameterCollection();
        }

        public string CommandText { get; set; }
        public VistaDBConnection Connection { get; set; }
        public VistaDBParameterCollection Parameters { get; private set; }

        List<TSqlResult> Run()
        {
            if (Connection == null || Connection.Batch == null) throw new InvalidOperationException("The connection is not open.");
            var args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (var p in Parameters) args[p.ParameterName] = p.DbValue();
            try { return Connection.Batch.Execute(CommandText, args); }
            catch (TSqlException e) { throw new VistaDBException(e.Message, e); }
        }

        public VistaDBDataReader ExecuteReader() { return new VistaDBDataReader(Run()); }

        public object ExecuteScalar()
        {
            foreach (var r in Run())
                if (r.Table != null) return r.Table.Rows.Count > 0 ? r.Table.Rows[0][0] : null;
            return null;
        }

        public int ExecuteNonQuery()
        {
            int n = -1;
            foreach (var r in Run())
                if (r.Table == null && r.RecordsAffected >= 0) n = (n < 0 ? 0 : n) + r.RecordsAffected;
            return n;
        }

        public void Dispose() { }
    }

    public sealed class VistaDBParameter
    {
        public VistaDBParameter() { Direction = ParameterDirection.Input; }
        public VistaDBParameter(string name, object value) : this() { ParameterName = name; Value = value; }

        public string ParameterName { get; set; }
        public VistaDBType VistaDBType { get; set; }
        public int Size { get; set; }
        public ParameterDirection Direction { get; set; }
        public object Value { get; set; }

        // The value as the declared type stores it (e.g. "12" given to an Int parameter is 12).
        internal object DbValue()
        {
            object v = Value ?? DBNull.Value;
            if (v is DBNull || !(v is string)) return v;
            long l;
            switch (VistaDBType)
            {
                case VistaDBType.TinyInt: case VistaDBType.SmallInt: case VistaDBType.Int: case VistaDBType.BigInt:
                    return long.TryParse((string)v, out l) ? (object)l : v;
            }
            return v;
        }
    }

    public sealed class VistaDBParameterCollection : IEnumerable<VistaDBParameter>
    {
        readonly List<VistaDBParameter> list = new List<VistaDBParameter>();

        public int Count { get { return list.Count; } }
        public VistaDBParameter this[int index] { get { return list[index]; } }
        public VistaDBParameter this[string name]
        {
            get { int i = IndexOf(name); if (i < 0) throw new IndexOutOfRangeException("No parameter " + name); return list[i]; }
        }

        public int IndexOf(string name)
        {
            return list.FindIndex(p => string.Equals(p.ParameterName, name, StringComparison.OrdinalIgnoreCase));
        }
        public bool Contains(string name) { return IndexOf(name) >= 0; }

        /// <summary>A parameter added under a name already present replaces the earlier one.</summary>
        public VistaDBParameter Add(VistaDBParameter p)
        {
            int i = IndexOf(p.ParameterName);
            if (i >= 0) list[i] = p; else list.Add(p);
            return p;
        }
        public VistaDBParameter Add(string name, VistaDBType type) { return Add(new VistaDBParameter { ParameterName = name, VistaDBType = type }); }
        public VistaDBParameter Add(string name, VistaDBType type, int size) { return Add(new VistaDBParameter { ParameterName = name, VistaDBType = type, Size = size }); }
        public VistaDBParameter AddWithValue(string name, object value) { return Add(new VistaDBParameter(name, value)); }
        public void RemoveAt(string name) { int i = IndexOf(name); if (i >= 0) list.RemoveAt(i); }
        public void RemoveAt(int index) { list.RemoveAt(index); }
        public void Clear() { list.Clear(); }

        public IEnumerator<VistaDBParameter> GetEnumerator() { return list.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return list.GetEnumerator(); }
    }

    /// <summary>Reads the row sets a command returned (held in memory, so an unclosed reader blocks nothing).</summary>
    public sealed class VistaDBDataReader : IDisposable
    {
        readonly List<DataTable> tables = new List<DataTable>();
        int table, row = -1;

        internal VistaDBDataReader(List<TSqlResult> results)
        {
            foreach (var r in results) if (r.Table != null) tables.Add(r.Table);
            if (tables.Count == 0) tables.Add(new DataTable());
        }

        DataTable Cur { get { return tables[table]; } }
        public bool IsClosed { get; private set; }
        public int FieldCount { get { return Cur.Columns.Count; } }
        public bool HasRows { get { return Cur.Rows.Count > 0; } }

        public bool Read() { if (IsClosed) throw new InvalidOperationException("The reader is closed."); return ++row < Cur.Rows.Count; }
        public bool NextResult() { if (table + 1 >= tables.Count) return false; table++; row = -1; return true; }

        public string GetName(int i) { return Cur.Columns[i].Caption; }
        public int GetOrdinal(string name)
        {
            int i = Cur.Columns.IndexOf(name);
            if (i < 0) throw new IndexOutOfRangeException(name);
            return i;
        }
        public Type GetFieldType(int i) { return Cur.Columns[i].DataType; }

        public object GetValue(int i)
        {
            if (row < 0 || row >= Cur.Rows.Count) throw new InvalidOperationException("No current row.");
            return Cur.Rows[row][i];
        }
        public object this[int i] { get { return GetValue(i); } }
        public object this[string name] { get { return GetValue(GetOrdinal(name)); } }
        public bool IsDBNull(int i) { return GetValue(i) is DBNull; }
        public string GetString(int i) { return (string)GetValue(i); }
        public long GetInt64(int i) { return Convert.ToInt64(GetValue(i)); }
        public int GetInt32(int i) { return Convert.ToInt32(GetValue(i)); }
        public short GetInt16(int i) { return Convert.ToInt16(GetValue(i)); }
        public DateTime GetDateTime(int i) { return (DateTime)GetValue(i); }

        /// <summary>
        /// Close only sets a flag, so only Read checks it. GetValue, the indexers and NextResult
        /// still work on the held tables after Close, where an ADO.NET data reader throws
        /// InvalidOperationException once it is closed.
        /// </summary>
        public void Close() { IsClosed = true; }
        public void Dispose() { Close(); }
    }
}

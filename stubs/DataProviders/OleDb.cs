// Stand-in for System.Data.OleDb, which Mono does not provide. The provider named in the
// connection string picks the work: Jet .mdb files go to SQLite (Mono.Data.Sqlite), Jet text
// and Jet/ACE Excel to the file readers in FileSources.cs, ADsDSOObject to an LDAP search
// (AdsDsoQuery.cs). Only the members the program calls are here.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace ADFinder
{
    public enum OleDbKind { Jet, Text, Excel, Directory }

    public static class OleDbSchemaGuid
    {
        public static readonly Guid Tables = new Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d");
    }

    public sealed class OleDbConnection : DbConnection
    {
        private string m_connString;
        private ConnectionState m_state = ConnectionState.Closed;
        internal SqliteConnection Sqlite;

        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { m_connString = connectionString; }

        public override string ConnectionString { get { return m_connString; } set { m_connString = value; } }
        public override string Database { get { return ""; } }
        public override string DataSource { get { return Property("Data Source"); } }
        /// <summary>
        /// ServerVersion is fixed at "4.0" here and can be read while the connection is closed,
        /// while the real OleDbConnection reports the provider's version and throws
        /// InvalidOperationException when closed.
        /// </summary>
        public override string ServerVersion { get { return "4.0"; } }
        public override ConnectionState State { get { return m_state; } }

        internal OleDbKind Kind
        {
            get
            {
                string provider = Property("Provider").ToLowerInvariant();
                string extended = Property("Extended Properties").ToLowerInvariant();
                if (provider.StartsWith("adsdsoobject")) return OleDbKind.Directory;
                if (extended.Contains("text") && !extended.Contains("excel")) return OleDbKind.Text;
                if (extended.Contains("excel")) return OleDbKind.Excel;
                return OleDbKind.Jet;
            }
        }

        /// <summary>A value of the connection string, "" when it is not there.</summary>
        internal string Property(string name)
        {
            foreach (string part in Regex.Split(m_connString ?? "", ";(?=(?:[^\"']*[\"'][^\"']*[\"'])*[^\"']*$)"))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && string.Equals(part.Substring(0, eq).Trim(), name, StringComparison.OrdinalIgnoreCase))
                    return part.Substring(eq + 1).Trim().Trim('"', '\'');
            }
            return "";
        }

        public override void Open()
        {
            if (m_state == ConnectionState.Open)
                throw new InvalidOperationException("The connection is already open.");
            switch (Kind)
            {
                case OleDbKind.Jet:
                    string file = DataSource;
                    if (!System.IO.File.Exists(file))
                        throw new OleDbException("Could not find file '" + file + "'.");
                    Sqlite = new SqliteConnection("Data Source=" + file + ";Version=3;Pooling=False");
                    Sqlite.Open();
                    try
                    {
                        // Jet refuses a file that is not a database; so does this.
                        using (var probe = Sqlite.CreateCommand())
                        {
                            probe.CommandText = "SELECT count(*) FROM sqlite_master";
                            probe.ExecuteScalar();
                        }
                    }
                    catch (Exception ex)
                    {
                        Sqlite.Dispose();
                        Sqlite = null;
                        throw new OleDbException("Unrecognized database format '" + file + "'.", ex);
                    }
                    break;
                case OleDbKind.Text:
                case OleDbKind.Excel:
                    if (!FileSources.PathExists(DataSource))
                        throw new OleDbException("'" + DataSource + "' is not a valid path.");
                    break;
            }
            m_state = ConnectionState.Open;
        }

        public override void Close()
        {
            if (Sqlite != null)
            {
                Sqlite.Dispose();
                Sqlite = null;
            }
            m_state = ConnectionState.Closed;
        }

        public new OleDbTransaction BeginTransaction()
        {
            return (OleDbTransaction)BeginDbTransaction(IsolationLevel.Unspecified);
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            // Only an open Jet connection has Sqlite set, so text, Excel and directory connections
            // throw this even while open, unlike the real class, which raises it only for a closed
            // connection.
            if (Sqlite == null)
                throw new InvalidOperationException("The connection is not open.");
            return new OleDbTransaction(this, Sqlite.BeginTransaction());
        }

        public new OleDbCommand CreateCommand()
        {
            return new OleDbCommand(null, this);
        }

        protected override DbCommand CreateDbCommand() { return CreateCommand(); }

        public override void ChangeDatabase(string databaseName) { throw new NotSupportedException(); }

        /// <summary>Only OleDbSchemaGuid.Tables of an Excel workbook: one row a sheet, TABLE_NAME "Sheet1$".</summary>
        public DataTable GetOleDbSchemaTable(Guid schema, object[] restrictions)
        {
            // Any other schema, or any non-Excel source, throws here, whereas the real
            // GetOleDbSchemaTable serves the provider's schema rowsets, such as the table list of
            // a Jet database.
            if (schema != OleDbSchemaGuid.Tables || Kind != OleDbKind.Excel)
                throw new NotSupportedException("Only the sheet list of an Excel workbook is served.");
            return FileSources.ExcelSheetTable(DataSource);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }
    }

    public sealed class OleDbTransaction : DbTransaction
    {
        private readonly OleDbConnection m_conn;
        internal readonly SqliteTransaction Inner;

        internal OleDbTransaction(OleDbConnection conn, SqliteTransaction inner) { m_conn = conn; Inner = inner; }

        protected override DbConnection DbConnection { get { return m_conn; } }
        public override IsolationLevel IsolationLevel { get { return Inner.IsolationLevel; } }
        public override void Commit() { Inner.Commit(); }
        public override void Rollback() { Inner.Rollback(); }
    }

    public sealed class OleDbException : DbException
    {
        public OleDbException(string message) : base(message) { }
        public OleDbException(string message, Exception inner) : base(message, inner) { }
    }

    public sealed class OleDbParameter : DbParameter
    {
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; }
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override object Value { get; set; }
        public override int Size { get; set; }
        public override void ResetDbType() { DbType = DbType.String; }
    }

    public sealed class OleDbParameterCollection : DbParameterCollection
    {
        private readonly List<DbParameter> m_list = new List<DbParameter>();

        public override int Count { get { return m_list.Count; } }
        public override object SyncRoot { get { return m_list; } }
        /// <summary>
        /// Add accepts null without any check here, and a parameter of the wrong type fails only in
        /// the cast, while the real OleDbParameterCollection.Add throws ArgumentNullException for
        /// null and InvalidCastException for a non-OleDbParameter.
        /// </summary>
        public override int Add(object value) { m_list.Add((DbParameter)value); return m_list.Count - 1; }
        public override void AddRange(Array values) { foreach (object v in values) Add(v); }
        public override void Clear() { m_list.Clear(); }
        public override bool Contains(object value) { return m_list.Contains((DbParameter)value); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((System.Collections.ICollection)m_list).CopyTo(array, index); }
        public override System.Collections.IEnumerator GetEnumerator() { return m_list.GetEnumerator(); }
        public override int IndexOf(object value) { return m_list.IndexOf((DbParameter)value); }
        public override int IndexOf(string name) { return m_list.FindIndex(p => p.ParameterName == name); }
        public override void Insert(int index, object value) { m_list.Insert(index, (DbParameter)value); }
        public override void Remove(object value) { m_list.Remove((DbParameter)value); }
        public override void RemoveAt(int index) { m_list.RemoveAt(index); }
        public override void RemoveAt(string name) { m_list.RemoveAt(IndexOf(name)); }
        protected override DbParameter GetParameter(int index) { return m_list[index]; }
        protected override DbParameter GetParameter(string name) { return m_list[IndexOf(name)]; }
        protected override void SetParameter(int index, DbParameter value) { m_list[index] = value; }
        protected override void SetParameter(string name, DbParameter value) { m_list[IndexOf(name)] = value; }
    }

    public sealed class OleDbCommand : DbCommand
    {
        private OleDbConnection m_conn;
        private OleDbTransaction m_trans;
        private readonly OleDbParameterCollection m_params = new OleDbParameterCollection();

        public OleDbCommand() { }
        public OleDbCommand(string cmdText) { CommandText = cmdText; }
        public OleDbCommand(string cmdText, OleDbConnection connection) { CommandText = cmdText; m_conn = connection; }

        public override string CommandText { get; set; }
        /// <summary>
        /// CommandTimeout starts at 0 and CommandType at 0, which is not a defined CommandType
        /// value, whereas the real OleDbCommand defaults to 30 seconds and CommandType.Text; this
        /// stub never reads either.
        /// </summary>
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OleDbConnection Connection { get { return m_conn; } set { m_conn = value; } }
        public new OleDbTransaction Transaction { get { return m_trans; } set { m_trans = value; } }
        public new OleDbParameterCollection Parameters { get { return m_params; } }
        protected override DbConnection DbConnection { get { return m_conn; } set { m_conn = (OleDbConnection)value; } }
        protected override DbParameterCollection DbParameterCollection { get { return m_params; } }
        protected override DbTransaction DbTransaction { get { return m_trans; } set { m_trans = (OleDbTransaction)value; } }

        /// <summary>
        /// Cancel and Prepare do nothing in this stub, while the real methods ask the provider to
        /// stop a running command and to prepare the statement.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() { return new OleDbParameter(); }

        private void CheckOpen()
        {
            if (m_conn == null || m_conn.State != ConnectionState.Open)
                throw new InvalidOperationException("ExecuteReader requires an open and available Connection.");
        }

        /// <summary>The Jet SQL the program sends, in SQLite's words.</summary>
        internal static string TranslateJet(string sql, out int limit)
        {
            limit = -1;
            Match top = Regex.Match(sql, @"^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase);
            if (top.Success)
            {
                limit = int.Parse(top.Groups[1].Value);
                sql = "SELECT " + sql.Substring(top.Length);
            }
            sql = Regex.Replace(sql, @"\bINT(EGER)?\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase);
            if (limit >= 0)
                sql = sql.TrimEnd().TrimEnd(';') + " LIMIT " + limit;
            return sql;
        }

        private SqliteCommand JetCommand()
        {
            int limit;
            var cmd = m_conn.Sqlite.CreateCommand();
            cmd.CommandText = TranslateJet(CommandText, out limit);
            if (m_trans != null) cmd.Transaction = m_trans.Inner;
            foreach (DbParameter p in m_params)
                cmd.Parameters.Add(new SqliteParameter { Value = p.Value ?? DBNull.Value });
            return cmd;
        }

        /// <summary>What a file or directory query returns, as a table.</summary>
        private DataTable SourceTable()
        {
            switch (m_conn.Kind)
            {
                case OleDbKind.Text: return FileSources.ReadCsv(m_conn.DataSource, CommandText);
                case OleDbKind.Excel: return FileSources.ReadExcelSheet(m_conn.DataSource, CommandText);
                default: return AdsDsoQuery.Run(CommandText, m_conn.Property("User ID"), m_conn.Property("Password"));
            }
        }

        public override int ExecuteNonQuery()
        {
            CheckOpen();
            if (m_conn.Kind != OleDbKind.Jet)
                throw new NotSupportedException("This provider is read-only.");
            using (var cmd = JetCommand())
                return cmd.ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            using (var r = ExecuteReader())
                return r.Read() ? r.GetValue(0) : null;
        }

        public new OleDbDataReader ExecuteReader() { return (OleDbDataReader)ExecuteDbDataReader(CommandBehavior.Default); }
        public new OleDbDataReader ExecuteReader(CommandBehavior behavior) { return (OleDbDataReader)ExecuteDbDataReader(behavior); }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            CheckOpen();
            if (m_conn.Kind != OleDbKind.Jet)
                return new OleDbDataReader(SourceTable().CreateDataReader(), null);
            SqliteCommand cmd = JetCommand();
            // CloseConnection is masked off, so closing the reader disposes the SqliteCommand but
            // leaves the OleDbConnection open, unlike the real class, which closes the connection
            // when this behaviour is given.
            return new OleDbDataReader(cmd.ExecuteReader(behavior & ~CommandBehavior.CloseConnection), cmd);
        }
    }

    public sealed class OleDbDataReader : DbDataReader
    {
        private readonly DbDataReader m_inner;
        private readonly IDisposable m_owner;

        internal OleDbDataReader(DbDataReader inner, IDisposable owner) { m_inner = inner; m_owner = owner; }

        public override object this[int ordinal] { get { return m_inner[ordinal]; } }
        public override object this[string name] { get { return m_inner[name]; } }
        public override int Depth { get { return m_inner.Depth; } }
        public override int FieldCount { get { return m_inner.FieldCount; } }
        public override bool HasRows { get { return m_inner.HasRows; } }
        public override bool IsClosed { get { return m_inner.IsClosed; } }
        public override int RecordsAffected { get { return m_inner.RecordsAffected; } }
        public override bool GetBoolean(int i) { return m_inner.GetBoolean(i); }
        public override byte GetByte(int i) { return m_inner.GetByte(i); }
        public override long GetBytes(int i, long o, byte[] b, int bo, int l) { return m_inner.GetBytes(i, o, b, bo, l); }
        public override char GetChar(int i) { return m_inner.GetChar(i); }
        public override long GetChars(int i, long o, char[] b, int bo, int l) { return m_inner.GetChars(i, o, b, bo, l); }
        public override string GetDataTypeName(int i) { return m_inner.GetDataTypeName(i); }
        public override DateTime GetDateTime(int i) { return m_inner.GetDateTime(i); }
        public override decimal GetDecimal(int i) { return m_inner.GetDecimal(i); }
        public override double GetDouble(int i) { return m_inner.GetDouble(i); }
        public override System.Collections.IEnumerator GetEnumerator() { return new DbEnumerator(this); }
        public override Type GetFieldType(int i) { return m_inner.GetFieldType(i); }
        public override float GetFloat(int i) { return m_inner.GetFloat(i); }
        public override Guid GetGuid(int i) { return m_inner.GetGuid(i); }
        public override short GetInt16(int i) { return m_inner.GetInt16(i); }
        public override int GetInt32(int i) { return m_inner.GetInt32(i); }
        public override long GetInt64(int i) { return m_inner.GetInt64(i); }
        public override string GetName(int i) { return m_inner.GetName(i); }
        public override int GetOrdinal(string name) { return m_inner.GetOrdinal(name); }
        public override DataTable GetSchemaTable() { return m_inner.GetSchemaTable(); }
        public override string GetString(int i) { return m_inner.GetString(i); }
        public override object GetValue(int i) { return m_inner.GetValue(i); }
        public override int GetValues(object[] values) { return m_inner.GetValues(values); }
        public override bool IsDBNull(int i) { return m_inner.IsDBNull(i); }
        public override bool NextResult() { return m_inner.NextResult(); }
        public override bool Read() { return m_inner.Read(); }

        public override void Close()
        {
            m_inner.Close();
            if (m_owner != null) m_owner.Dispose();
        }
    }

    public sealed class OleDbDataAdapter : DbDataAdapter
    {
        public OleDbDataAdapter() { }
        public OleDbDataAdapter(OleDbCommand selectCommand) { SelectCommand = selectCommand; }
        public OleDbDataAdapter(string selectCommandText, string connectionString)
        {
            SelectCommand = new OleDbCommand(selectCommandText, new OleDbConnection(connectionString));
        }

        public new OleDbCommand SelectCommand
        {
            get { return (OleDbCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }

        /// <summary>Fills a table from an ADODB recordset (the rows it has not yet handed out).</summary>
        public int Fill(DataTable dataTable, object adodb)
        {
            var rs = adodb as ADODB.Recordset;
            if (rs == null)
                throw new ArgumentException("Object is not an ADODB.RecordSet or an ADODB.Record.", "adodb");
            return Fill(new DataTable[] { dataTable }, rs.RemainingRows(), 0, 0);
        }
    }
}

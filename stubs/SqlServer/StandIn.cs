// Stand-in for Microsoft SQL Server's client, System.Data.SqlClient: an ADO.NET connection,
// command, transaction and data reader that hand each T-SQL statement, rewritten by TSql, on to
// PostgreSQL through Npgsql. A connection string whose Data Source starts with "pgsql:" (e.g.
// "Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=u;Password=p") selects it.
// Parameters are SqlClient's own SqlParameter objects, mapped by their type at execution.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using Npgsql;
using NpgsqlTypes;

namespace SqlServer
{
    public class StandInConnection : DbConnection
    {
        const string Prefix = "pgsql:";
        internal readonly NpgsqlConnection Inner;
        string msConnectionString;

        /// <summary>True when the connection string names a PostgreSQL server ("Data Source=pgsql:host").</summary>
        public static bool Handles(string sConnection)
        {
            var b = new DbConnectionStringBuilder { ConnectionString = sConnection };
            return b.TryGetValue("Data Source", out object v) && Convert.ToString(v).StartsWith(Prefix, StringComparison.OrdinalIgnoreCase);
        }

        public StandInConnection(string sConnection)
        {
            msConnectionString = sConnection;
            var b = new DbConnectionStringBuilder { ConnectionString = sConnection };
            var n = new NpgsqlConnectionStringBuilder { PersistSecurityInfo = true, Enlist = false };
            // Only the server, database, user, password, pool size, pooling and timeout keywords
            // are carried over. Any other keyword, such as Integrated Security or Encrypt, is
            // dropped without an error, where SqlConnection would apply it or reject it.
            foreach (string k in b.Keys)
            {
                string v = Convert.ToString(b[k]);
                switch (k.Replace(" ", "").ToLowerInvariant())
                {
                    case "datasource": case "server":
                        var hp = v.Substring(v.IndexOf(':') + 1).Split(',');
                        n.Host = hp[0];
                        if (hp.Length > 1) n.Port = int.Parse(hp[1]);
                        break;
                    case "initialcatalog": case "database": n.Database = v; break;
                    case "userid": case "uid": n.Username = v; break;
                    case "password": case "pwd": n.Password = v; break;
                    case "maxpoolsize": n.MaxPoolSize = int.Parse(v); break;
                    case "pooling": n.Pooling = v.ToLowerInvariant() != "no" && v.ToLowerInvariant() != "false"; break;
                    case "connecttimeout": case "connectiontimeout": n.Timeout = int.Parse(v); break;
                }
            }
            Inner = new NpgsqlConnection(n.ConnectionString);
        }

        public StandInCommand CreateCommand(string sCmd) => new StandInCommand { CommandText = sCmd, Connection = this };
        protected override DbCommand CreateDbCommand() => new StandInCommand { Connection = this };
        protected override DbTransaction BeginDbTransaction(IsolationLevel l) => new StandInTransaction(this, Inner.BeginTransaction(l == IsolationLevel.Unspecified ? IsolationLevel.ReadCommitted : l));
        /// <summary>
        /// Setting ConnectionString always throws NotSupportedException here, where SqlConnection
        /// accepts a new one while it is closed.
        /// </summary>
        public override string ConnectionString { get => msConnectionString; set => throw new NotSupportedException(); }
        public override string Database => Inner.Database;
        /// <summary>
        /// DataSource gives only the host, without the pgsql: prefix or the port, and ServerVersion
        /// gives PostgreSQL's version string, where SqlConnection returns the Data Source as
        /// written and a SQL Server version.
        /// </summary>
        public override string DataSource => Inner.Host;
        public override string ServerVersion => Inner.ServerVersion;
        public override ConnectionState State => Inner.State;
        public override void ChangeDatabase(string databaseName) => Inner.ChangeDatabase(databaseName);
        public override void Open() { Inner.Open(); Declared = moDeclared.GetOrAdd(Inner.ConnectionString, k => mLoadDeclared()); }

        // SQL Server hands column names back as the table declares them, PostgreSQL in lower case:
        // db/setup.sh keeps the declared spellings of db/schema.sql in tsDeclaredNames.
        static readonly System.Collections.Concurrent.ConcurrentDictionary<string, Dictionary<string, string>> moDeclared = new System.Collections.Concurrent.ConcurrentDictionary<string, Dictionary<string, string>>();
        internal Dictionary<string, string> Declared;
        Dictionary<string, string> mLoadDeclared()
        {
            var d = new Dictionary<string, string>();
            using (var c = new NpgsqlCommand("SELECT to_regclass('tsdeclarednames') IS NOT NULL", Inner))
                if (!(bool)c.ExecuteScalar()) return d;
            using (var c = new NpgsqlCommand("SELECT Name FROM tsDeclaredNames", Inner))
            using (var r = c.ExecuteReader())
                while (r.Read()) d[r.GetString(0).ToLowerInvariant()] = r.GetString(0);
            return d;
        }
        public override void Close() => Inner.Close();
        protected override void Dispose(bool disposing) { if (disposing) Inner.Dispose(); base.Dispose(disposing); }
    }

    public class StandInTransaction : DbTransaction
    {
        readonly StandInConnection moConn;
        internal readonly NpgsqlTransaction Inner;
        internal StandInTransaction(StandInConnection c, NpgsqlTransaction t) { moConn = c; Inner = t; }
        protected override DbConnection DbConnection => moConn;
        public override IsolationLevel IsolationLevel => Inner.IsolationLevel;
        public override void Commit() => Inner.Commit();
        public override void Rollback() => Inner.Rollback();
        protected override void Dispose(bool disposing) { if (disposing) Inner.Dispose(); base.Dispose(disposing); }
    }

    public class StandInCommand : DbCommand
    {
        readonly ParamList moParams = new ParamList();
        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbTransaction DbTransaction { get; set; }
        protected override DbParameterCollection DbParameterCollection => moParams;
        protected override DbParameter CreateDbParameter() => new System.Data.SqlClient.SqlParameter();
        /// <summary>
        /// Cancel and Prepare do nothing here, where SqlCommand asks the server to stop the running
        /// command or to prepare the statement.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }

        public override int ExecuteNonQuery()
        {
            // For a stored procedure ExecuteNonQuery always returns -1, whatever rows the
            // procedure changed, where SqlCommand reports the rows it affected unless the
            // procedure turns row counts off.
            if (CommandType == CommandType.StoredProcedure) { using (var r = ExecuteReader()) mSetOutputs(r); return -1; }
            return mRun(c => c.ExecuteNonQuery(), true);
        }

        public override object ExecuteScalar()
        {
            if (CommandType == CommandType.Text && CommandText.IndexOf('/') >= 0) using (var r = ExecuteReader()) return r.Read() ? r.GetValue(0) : null;
            if (CommandType != CommandType.StoredProcedure) return mRun(c => c.ExecuteScalar(), true);
            using (var r = ExecuteReader()) return mSetOutputs(r);
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            var names = new Dictionary<string, string>();
            var declared = ((StandInConnection)Connection).Declared;
            return mRun(c => new StandInReader(mExecute(c, behavior), names, declared, c.Transaction), false, names);
        }

        // A quotient's scale grows in PostgreSQL past what a decimal holds (rate/100 * value/100),
        // where SQL Server cuts it to 38 digits: the numbers of a statement that divides come as text.
        static NpgsqlDataReader mExecute(NpgsqlCommand c, CommandBehavior behavior)
        {
            if (c.CommandText.IndexOf('/') < 0) return c.ExecuteReader(behavior);
            bool[] abText;
            using (var s = c.ExecuteReader(CommandBehavior.SchemaOnly))
            {
                abText = Enumerable.Range(0, s.FieldCount).Select(i => s.GetDataTypeName(i) == "numeric").ToArray();
                if (s.NextResult()) abText = new bool[0];
            }
            if (abText.Contains(true)) c.UnknownResultTypeList = abText;
            return c.ExecuteReader(behavior);
        }

        // The first row of a procedure's result gives its output parameters, column by name.
        object mSetOutputs(DbDataReader r)
        {
            // Output parameters are filled from the columns of the first result row, matched by
            // name without @, and a ReturnValue parameter is never set, where SqlClient fills them
            // from the procedure's own output and return values. With no row, every parameter
            // keeps the value it had.
            if (!r.Read()) return null;
            foreach (DbParameter p in moParams)
                if (p.Direction == ParameterDirection.Output || p.Direction == ParameterDirection.InputOutput)
                    for (int i = 0; i < r.FieldCount; i++)
                        if (string.Equals(r.GetName(i), p.ParameterName.TrimStart('@'), StringComparison.OrdinalIgnoreCase)) p.Value = r.GetValue(i);
            return r.FieldCount > 0 ? r.GetValue(0) : null;
        }

        // Runs the statement; inside a transaction a savepoint keeps a failed statement from
        // aborting the whole transaction, which SQL Server leaves open after most errors. The
        // savepoint ends with the statement (a reader's when it is closed).
        T mRun<T>(Func<NpgsqlCommand, T> run, bool release, Dictionary<string, string> names = null)
        {
            var conn = (StandInConnection)Connection;
            var tx = (Transaction as StandInTransaction)?.Inner;
            string sql = mBuildSql(names ?? new Dictionary<string, string>());
            using (var c = new NpgsqlCommand(sql, conn.Inner, tx) { CommandTimeout = CommandTimeout })
            {
                foreach (DbParameter p in moParams)
                    if (p.Direction == ParameterDirection.Input || p.Direction == ParameterDirection.InputOutput) c.Parameters.Add(mToNpgsql(p));
                tx?.Save("tsql");
                try
                {
                    mTextToPlace(c);
                    T result = run(c);
                    if (release) tx?.Release("tsql");
                    return result;
                }
                catch (PostgresException e)
                {
                    tx?.Rollback("tsql");
                    // Only a unique violation (SQLSTATE 23505) is rewrapped, and then as a
                    // StandInException rather than a SqlException, so it carries no SQL Server
                    // error Number such as 2627. Every other server error leaves as Npgsql's
                    // PostgresException.
                    if (e.SqlState == "23505")   // reported in SqlClient's words, which the callers look for
                        throw new StandInException("Violation of " + (e.ConstraintName?.EndsWith("_pkey") == true ? "PRIMARY KEY" : "UNIQUE KEY") + " constraint '" + e.ConstraintName + "'. " + e.MessageText, e);
                    throw;
                }
            }
        }

        // SQL Server converts a text parameter to the type of its place, NULL to NULL and an empty
        // one to 0 for a number: where a text parameter is NULL or empty, the server is asked the
        // types of the places. A parameter in two places of different types (VALUES (@ID, ..., @ID)
        // for an integer and a text column) is asked by its first place, the others renamed.
        static void mTextToPlace(NpgsqlCommand c)
        {
            bool Open(NpgsqlParameter p) => p.NpgsqlDbType == NpgsqlDbType.Text && (p.Value is DBNull || "".Equals(p.Value));
            if (!c.Parameters.Any(Open)) return;
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            int n = 0;
            string sql = System.Text.RegularExpressions.Regex.Replace(c.CommandText, @"(?<![@\w])@(\w+)", m => seen.Add(m.Groups[1].Value) ? m.Value : "@tsql_p" + ++n);
            using (var d = new NpgsqlCommand(sql, c.Connection, c.Transaction))
            {
                try { NpgsqlCommandBuilder.DeriveParameters(d); }
                catch (PostgresException) { c.Transaction?.Rollback("tsql"); return; }   // no one type per place: as given
                foreach (NpgsqlParameter t in d.Parameters)
                {
                    if (!c.Parameters.TryGetValue(t.ParameterName, out var p) || !Open(p)) continue;
                    object zero = t.NpgsqlDbType == NpgsqlDbType.Smallint ? (short)0 : t.NpgsqlDbType == NpgsqlDbType.Integer ? 0 : t.NpgsqlDbType == NpgsqlDbType.Bigint ? 0L
                        : t.NpgsqlDbType == NpgsqlDbType.Numeric ? 0m : t.NpgsqlDbType == NpgsqlDbType.Double ? 0d : t.NpgsqlDbType == NpgsqlDbType.Real ? 0f : null;
                    if (p.Value is DBNull) p.NpgsqlDbType = t.NpgsqlDbType;
                    else if (zero != null) { p.NpgsqlDbType = t.NpgsqlDbType; p.Value = zero; }
                }
            }
        }

        string mBuildSql(Dictionary<string, string> names)
        {
            // T-SQL runs a batch of a system procedure's name alone (sp_tables) as its call.
            bool bProc = CommandType == CommandType.StoredProcedure || System.Text.RegularExpressions.Regex.IsMatch(CommandText ?? "", @"^\s*sp_\w+\s*$");
            if (!bProc) return TSql.Rewrite(CommandText, names);
            var args = moParams.Cast<DbParameter>().Where(p => p.Direction == ParameterDirection.Input || p.Direction == ParameterDirection.InputOutput)
                .Select(p => p.ParameterName.TrimStart('@') + " => @" + p.ParameterName.TrimStart('@'));
            // A stored procedure is called as a PostgreSQL function that returns rows, with each
            // input parameter passed in named notation. The function's parameter names must
            // therefore match the SqlParameter names without @, and output-only parameters are not
            // passed.
            return "SELECT * FROM " + TSql.Rewrite(CommandText, names) + "(" + string.Join(", ", args) + ")";
        }

        // SqlClient's parameter types as PostgreSQL's; SQL Server's bit is a smallint here.
        static NpgsqlParameter mToNpgsql(DbParameter p)
        {
            object v = p.Value ?? DBNull.Value;
            NpgsqlDbType t;
            Type clr;
            switch (p.DbType)
            {
                case DbType.Boolean: case DbType.Byte: case DbType.SByte: case DbType.Int16: case DbType.Int32: case DbType.UInt16: t = NpgsqlDbType.Integer; clr = typeof(int); break;
                case DbType.Int64: case DbType.UInt32: case DbType.UInt64: t = NpgsqlDbType.Bigint; clr = typeof(long); break;
                case DbType.Decimal: case DbType.Currency: case DbType.VarNumeric: t = NpgsqlDbType.Numeric; clr = typeof(decimal); break;
                case DbType.Double: case DbType.Single: t = NpgsqlDbType.Double; clr = typeof(double); break;
                case DbType.Date: case DbType.DateTime: case DbType.DateTime2: case DbType.DateTimeOffset: t = NpgsqlDbType.Timestamp; clr = typeof(DateTime); break;
                case DbType.Binary: t = NpgsqlDbType.Bytea; clr = typeof(byte[]); break;
                case DbType.Time: t = NpgsqlDbType.Time; clr = typeof(TimeSpan); break;
                default: t = NpgsqlDbType.Text; clr = typeof(string); break;
            }
            // A DateTimeOffset value keeps only its DateTime part and loses its offset, where
            // SqlClient sends the offset to a datetimeoffset column.
            if (!(v is DBNull) && v.GetType() != clr)
                v = v is DateTimeOffset o ? o.DateTime : clr == typeof(string) ? Convert.ToString(v, CultureInfo.InvariantCulture)
                    : clr == typeof(byte[]) || clr == typeof(TimeSpan) ? v : Convert.ChangeType(v, clr, CultureInfo.InvariantCulture);
            return new NpgsqlParameter(p.ParameterName.TrimStart('@'), t) { Value = v };
        }
    }

    public class StandInException : DbException
    {
        public StandInException(string message, Exception inner) : base(message, inner) { }
    }

    // The command's parameters: SqlParameter (or any DbParameter) objects, found by name with or without "@".
    class ParamList : DbParameterCollection
    {
        readonly List<DbParameter> moList = new List<DbParameter>();
        public override int Count => moList.Count;
        public override object SyncRoot => moList;
        public override int Add(object value) { moList.Add((DbParameter)value); return moList.Count - 1; }
        public override void AddRange(Array values) { foreach (var v in values) Add(v); }
        public override void Clear() => moList.Clear();
        public override bool Contains(object value) => moList.Contains((DbParameter)value);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)moList).CopyTo(array, index);
        public override IEnumerator GetEnumerator() => moList.GetEnumerator();
        public override int IndexOf(object value) => moList.IndexOf((DbParameter)value);
        public override int IndexOf(string name) => moList.FindIndex(p => string.Equals(p.ParameterName.TrimStart('@'), name.TrimStart('@'), StringComparison.OrdinalIgnoreCase));
        public override void Insert(int index, object value) => moList.Insert(index, (DbParameter)value);
        public override void Remove(object value) => moList.Remove((DbParameter)value);
        public override void RemoveAt(int index) => moList.RemoveAt(index);
        public override void RemoveAt(string name) => moList.RemoveAt(IndexOf(name));
        protected override DbParameter GetParameter(int index) => moList[index];
        protected override DbParameter GetParameter(string name) => IndexOf(name) >= 0 ? moList[IndexOf(name)] : throw new IndexOutOfRangeException(name);
        protected override void SetParameter(int index, DbParameter value) => moList[index] = value;
        protected override void SetParameter(string name, DbParameter value) => moList[IndexOf(name)] = value;
    }

    // Npgsql's reader, giving the columns the spelling their names have in the statement's select list,
    // else in the schema (PostgreSQL hands them back in lower case) and a schema table without empty flags.
    public class StandInReader : DbDataReader
    {
        readonly NpgsqlDataReader moInner;
        readonly Dictionary<string, string> moNames, moDeclared;
        NpgsqlTransaction moTx;
        internal StandInReader(NpgsqlDataReader r, Dictionary<string, string> names, Dictionary<string, string> declared, NpgsqlTransaction tx) { moInner = r; moNames = names; moDeclared = declared; moTx = tx; }

        // The savepoint the statement took inside a transaction ends with the reader.
        void mEnd()
        {
            var tx = moTx;
            moTx = null;
            if (tx == null || tx.IsCompleted) return;
            try { tx.Release("tsql"); }
            catch (PostgresException) { tx.Rollback("tsql"); }   // the reading failed: the transaction goes on without it
        }

        public override string GetName(int i) => moNames.TryGetValue(moInner.GetName(i), out var s) || (moDeclared != null && moDeclared.TryGetValue(moInner.GetName(i), out s)) ? s : moInner.GetName(i);
        public override int GetOrdinal(string name)
        {
            for (int i = 0; i < FieldCount; i++) if (string.Equals(moInner.GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
            throw new IndexOutOfRangeException(name);
        }

        public override DataTable GetSchemaTable()
        {
            var t = moInner.GetSchemaTable();
            if (t == null) return null;
            foreach (DataRow row in t.Rows)
            {
                row["ColumnName"] = GetName(Convert.ToInt32(row["ColumnOrdinal"]));
                row["DataType"] = GetFieldType(Convert.ToInt32(row["ColumnOrdinal"]));
                foreach (string c in new[] { "AllowDBNull", "IsReadOnly", "IsAutoIncrement", "IsLong", "IsKey", "IsUnique" })
                    if (t.Columns.Contains(c) && row[c] is DBNull) row[c] = c == "AllowDBNull";
                // An unbounded text column is a long one, as SQL Server reports varchar(max).
                if (row["DataType"] as Type == typeof(string) && (row["ColumnSize"] is DBNull || Convert.ToInt32(row["ColumnSize"]) < 0)) { row["ColumnSize"] = int.MaxValue; if (t.Columns.Contains("IsLong")) row["IsLong"] = true; }
                if (row["ColumnSize"] is DBNull) row["ColumnSize"] = -1;
            }
            return t;
        }

        public override object this[int i] => GetValue(i);
        public override object this[string name] => GetValue(GetOrdinal(name));
        public override int Depth => moInner.Depth;
        public override int FieldCount => moInner.FieldCount;
        public override bool HasRows => moInner.HasRows;
        public override bool IsClosed => moInner.IsClosed;
        public override int RecordsAffected => moInner.RecordsAffected;
        public override bool Read() => moInner.Read();
        public override bool NextResult() => moInner.NextResult();
        public override void Close() { moInner.Close(); mEnd(); }
        bool mbText(int i) => moInner.GetDataTypeName(i) == "numeric" && moInner.GetFieldType(i) == typeof(string);
        public override object GetValue(int i) => mbText(i) && !moInner.IsDBNull(i) ? mdText(moInner.GetString(i)) : moInner.GetValue(i);
        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }
        // A number read as text: its decimals past the 20th dropped.
        static decimal mdText(string s)
        {
            int lDot = s.IndexOf('.');
            return decimal.Parse(lDot >= 0 && s.Length - lDot > 21 ? s.Substring(0, lDot + 21) : s, NumberStyles.Float, CultureInfo.InvariantCulture);
        }
        public override bool IsDBNull(int i) => moInner.IsDBNull(i);
        public override Type GetFieldType(int i) => mbText(i) ? typeof(decimal) : moInner.GetFieldType(i);
        public override string GetDataTypeName(int i) => moInner.GetDataTypeName(i);
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        // Typed getters convert, as the column types differ a little from SQL Server's.
        public override bool GetBoolean(int i) => Convert.ToBoolean(GetValue(i));
        public override byte GetByte(int i) => Convert.ToByte(GetValue(i));
        public override char GetChar(int i) => Convert.ToChar(GetValue(i));
        public override DateTime GetDateTime(int i) => Convert.ToDateTime(GetValue(i));
        public override decimal GetDecimal(int i) => Convert.ToDecimal(GetValue(i));
        public override double GetDouble(int i) => Convert.ToDouble(GetValue(i));
        public override float GetFloat(int i) => Convert.ToSingle(GetValue(i));
        public override Guid GetGuid(int i) => moInner.GetGuid(i);
        public override short GetInt16(int i) => Convert.ToInt16(GetValue(i));
        public override int GetInt32(int i) => Convert.ToInt32(GetValue(i));
        public override long GetInt64(int i) => Convert.ToInt64(GetValue(i));
        public override string GetString(int i) => Convert.ToString(GetValue(i), CultureInfo.InvariantCulture);
        public override long GetBytes(int i, long o, byte[] b, int bo, int l) => moInner.GetBytes(i, o, b, bo, l);
        public override long GetChars(int i, long o, char[] b, int bo, int l) => moInner.GetChars(i, o, b, bo, l);
        protected override void Dispose(bool disposing) { if (disposing) { moInner.Dispose(); mEnd(); } }
    }
}

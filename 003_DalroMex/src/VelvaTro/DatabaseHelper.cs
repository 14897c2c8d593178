/*
 * Wraps one process-wide SQLite connection so callers can run SQL through Dapper and ADO.NET data
 * adapters. Constructors register the SQLite provider in a static factory table. When the
 * requested database name changes, they close the shared connection and point it at the new file.
 * Every instance then shares that connection, the adapter and the active names. The members open
 * the connection on demand: the GetItemData overloads close it after each query, while the
 * command, transaction, Insert and Update members leave it open. Insert and Update build
 * parameterized statements from column-to-value dictionaries, and the adapter-based members fill
 * DataTables to return columns or rows.
 */
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using Dapper;
using System.Data.Common;

namespace VelvaTro
{
    public class DatabaseHelper
    {
        /// <summary>
        /// Key into DbFactorys for the provider in use; every constructor sets it to "SQLite", and
        /// TableExists checks it to choose its catalog query.
        /// </summary>
        static string ActiveDbSchema { get; set; }
        /// <summary>
        /// Database name last formatted into the connection string; comparing against it lets
        /// constructors skip resetting the connection when the same database is requested again.
        /// </summary>
        static string ActiveDbName { get; set; }
        /// <summary>
        /// Shared by all instances and created lazily by the Connection getter; the adapter below
        /// is handled the same way by DbAdapter.
        /// </summary>
        static IDbConnection m_Connection = null;
        static DbDataAdapter m_Adapter = null;
        /// <summary>
        /// Created on first access from the factory registered for ActiveDbSchema. If that fails,
        /// the error is traced and then rethrown to the caller.
        /// </summary>
        public static IDbConnection Connection
        {
            get
            {
                try
                {
                    if (m_Connection == null)
                    {
                        // The provider type is instantiated and asked for a connection with no
                        // connection string, which the string-taking constructors fill in. Before
                        // any constructor has run, ActiveDbSchema is null and the dictionary
                        // lookup throws, which the catch traces and rethrows.
                        m_Connection = (Activator.CreateInstance(DbFactorys[ActiveDbSchema].Item2) as DbProviderFactory).CreateConnection();
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteLine($"{DateTime.Now} - {ex.Message}");
                    Trace.WriteLine($"{ex.StackTrace}");
                    Trace.Flush();
                    throw;
                }
                return m_Connection;
            }
        }
        public static DbDataAdapter DbAdapter
        {
            get
            {
                try
                {
                    if (m_Adapter == null)
                    {
                        // Unlike Connection, a failure here is traced and swallowed, so the getter
                        // then returns null.
                        m_Adapter = (Activator.CreateInstance(DbFactorys[ActiveDbSchema].Item2) as DbProviderFactory).CreateDataAdapter();
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteLine($"{DateTime.Now} - {ex.Message}");
                    Trace.WriteLine($"{ex.StackTrace}");
                    Trace.Flush();
                }
                return m_Adapter;
            }
        }
        /// <summary>
        /// Maps a schema name to a connection string template, whose {0} receives the database
        /// name, and a provider factory type. It is static, so registrations persist across
        /// instances.
        /// </summary>
        public static Dictionary<string, Tuple<string, Type>> DbFactorys = new Dictionary<string, Tuple<string, Type>>();
        /// <summary>
        /// Registers SQLite if absent but leaves the connection string untouched, so this instance
        /// works on whatever database an earlier constructor selected.
        /// </summary>
        public DatabaseHelper()
        {
            ActiveDbSchema = "SQLite";
            if (!DbFactorys.ContainsKey("SQLite"))
            {
                DbFactorys.Add("SQLite", new Tuple<string, Type>("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;BinaryGUID=False;", typeof(SQLiteFactory)));
            }
        }
        public DatabaseHelper(string database)
        {
            ActiveDbSchema = "SQLite";
            if (!DbFactorys.ContainsKey("SQLite"))
            {
                DbFactorys.Add("SQLite", new Tuple<string, Type>("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;BinaryGUID=False;", typeof(SQLiteFactory)));
            }
            // Example: new DatabaseHelper("proj.db") sets "Data Source=proj.db;Version=3;..." on
            // the shared connection. The open connection is closed first because its string is
            // changed on the same object, and a repeated name leaves everything as is.
            if (ActiveDbName != database)
            {
                ActiveDbName = database;
                if (m_Connection != null)
                {
                    m_Connection.Close();
                }
                var connStr = DbFactorys[ActiveDbSchema].Item1;
                Connection.ConnectionString = string.Format(connStr, ActiveDbName);
            }
        }
        /// <summary>
        /// Performs the same provider registration and database switch as the single-string
        /// constructor.
        /// </summary>
        public DatabaseHelper(IExternalApplication app, string database)
        {
            ActiveDbSchema = "SQLite";
            if (!DbFactorys.ContainsKey("SQLite"))
            {
                DbFactorys.Add("SQLite", new Tuple<string, Type>("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;BinaryGUID=False;", typeof(SQLiteFactory)));
            }
            if (ActiveDbName != database)
            {
                ActiveDbName = database;
                if (m_Connection != null)
                {
                    m_Connection.Close();
                }
                var connStr = DbFactorys[ActiveDbSchema].Item1;
                Connection.ConnectionString = string.Format(connStr, ActiveDbName);
            }
        }
        /// <summary>
        /// Maps each result row onto T with Dapper. Dapper buffers results by default, so the rows
        /// are already read when the connection is closed on the next lines. On any failure the
        /// error is traced and null is returned, so callers must check for null before enumerating.
        /// </summary>
        public IEnumerable<T> GetItemData<T>(string cmdTxt)
        {
            try
            {
                if (Connection.State == ConnectionState.Closed)
                {
                    Connection.Open();
                }
                var results = Connection.Query<T>(cmdTxt);
                Connection.Close();
                return results;
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"{DateTime.Now} - {ex.Message}");
                Trace.WriteLine($"{ex.StackTrace}");
                Trace.Flush();
            }
            return null;
        }
        /// <summary>
        /// Same flow as the generic overload, but each row comes back as a dynamic object whose
        /// members are the column names.
        /// </summary>
        public IEnumerable<dynamic> GetItemData(string cmdTxt)
        {
            try
            {
                if (Connection.State == ConnectionState.Closed)
                {
                    Connection.Open();
                }
                IEnumerable<dynamic> results = Connection.Query(cmdTxt);
                Connection.Close();
                return results;
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"{DateTime.Now} - {ex.Message}");
                Trace.WriteLine($"{ex.StackTrace}");
                Trace.Flush();
            }
            return null;
        }

        /// <summary>
        /// Has no catch, so exceptions reach the caller, and the connection is left open
        /// afterwards.
        /// </summary>
        public T ExecuteScalar<T>(string sqlCommand)
        {
            if (Connection.State == ConnectionState.Closed)
            {
                Connection.Open();
            }
            return Connection.ExecuteScalar<T>(sqlCommand);
        }

        /// <summary>
        /// Runs the text through Dapper inside a transaction committed at the end and returns the
        /// affected row count, or -1 if anything throws. If Commit is not reached, disposing the
        /// transaction rolls it back.
        /// </summary>
        public int Execute(string sqlCommand)
        {
            var ret = -1;
            try
            {
                if (Connection.State == ConnectionState.Closed)
                {
                    Connection.Open();
                }
                using (var tran = Connection.BeginTransaction())
                {
                    ret = Connection.Execute(sqlCommand);
                    tran.Commit();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"{DateTime.Now} - {ex.Message}");
                Trace.WriteLine($"{ex.StackTrace}");
                Trace.Flush();
            }
            return ret;
        }
        /// <summary>
        /// Same contract as Execute, returning affected rows or -1, but the statement runs through
        /// a plain ADO.NET command.
        /// </summary>
        public int ExecuteNonQuery(string sqlCommand)
        {
            var ret = -1;
            try
            {
                if (Connection.State == ConnectionState.Closed)
                {
                    Connection.Open();
                }
                using (var tran = Connection.BeginTransaction())
                using (var cmd = Connection.CreateCommand())
                {
                    cmd.CommandText = sqlCommand;
                    ret = cmd.ExecuteNonQuery();
                    tran.Commit();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"{DateTime.Now} - {ex.Message}");
                Trace.WriteLine($"{ex.StackTrace}");
                Trace.Flush();
            }
            return ret;
        }

        /// <summary>
        /// These three issue SQL statements on the shared connection instead of using a transaction
        /// object. Because the connection stays open between calls, BeginTransaction, then Insert
        /// or Update calls, then Commit or Rollback all run in one session.
        /// </summary>
        public void BeginTransaction()
        {
            if (Connection.State == ConnectionState.Closed)
            {
                Connection.Open();
            }
            Connection.Execute("begin transaction;");
        }
        public void Commit()
        {
            if (Connection.State == ConnectionState.Closed)
            {
                Connection.Open();
            }
            Connection.Execute("commit;");
        }
        public void Rollback()
        {
            if (Connection.State == ConnectionState.Closed)
            {
                Connection.Open();
            }
            Connection.Execute("rollback;");
        }
        public int Insert(string tableName, Dictionary<string, object> dic, bool withReplace = true)
        {
            var queryColumn = new StringBuilder();
            var queryValue = new StringBuilder();

            if (Connection.State == ConnectionState.Closed)
            {
                Connection.Open();
            }
            foreach (var keyValue in dic)
            {
                if (queryColumn.Length == 0)
                {
                    // With SQLite, INSERT OR REPLACE deletes a row that conflicts on a unique or
                    // primary key and inserts the new one in its place.
                    if (withReplace)
                    {
                        queryColumn.Append("INSERT OR REPLACE INTO ");
                    }
                    else
                    {
                        queryColumn.Append("INSERT INTO ");
                    }
                    queryColumn.Append($"{tableName}");
                    queryColumn.Append($" (");
                }
                else
                {
                    queryColumn.Append($",");
                }
                // Column names are backtick-quoted, and values never enter the SQL text; each is
                // an @-parameter named after its key and bound below.
                queryColumn.Append($"`{keyValue.Key}`");
                if(queryValue.Length == 0)
                {
                    queryValue.Append(" VALUES (");
                }
                else
                {
                    queryValue.Append($", ");
                }
                queryValue.Append($"@{keyValue.Key}");
            }
            queryColumn.Append(") ");
            queryValue.Append($");".ToString());

            var query = string.Format("{0}{1}", queryColumn.ToString(), queryValue?.ToString());

            var par = new DynamicParameters();
            foreach (var keyValue in dic)
            {
                par.Add(keyValue.Key, keyValue.Value);
            }
            return Connection.Execute(query, par);
        }
        /// <summary>
        /// Convenience form for a single equality condition; it wraps colCond and varCond into the
        /// dictionary overload.
        /// </summary>
        public int Update(string tableName, Dictionary<string, object> dicData, string colCond, object varCond)
        {
            var dicCond = new Dictionary<string, object>()
            {
                [colCond] = varCond
            };
            return Update(tableName, dicData, dicCond);
        }
        public int Update(string tableName, Dictionary<string, object> dicData, Dictionary<string, object> dicCond)
        {
            if (dicData.Count == 0)
            {
                // An empty data dictionary would leave the SET clause empty, so it is rejected
                // before any SQL is built.
                throw new Exception("dicData is empty.");
            }
            if (Connection.State == ConnectionState.Closed)
            {
                Connection.Open();
            }

            var queryColumn = new StringBuilder();

            var dicColType = new Dictionary<string, object>();
            foreach (var keyValue in dicData)
            {
                dicColType[keyValue.Key] = null;
            }
            foreach (var keyValue in dicCond)
            {
                if (!dicColType.ContainsKey(keyValue.Key))
                {
                    dicColType[keyValue.Key] = null;
                }
            }
            queryColumn.Append($"UPDATE `{tableName}` SET ");
            var bAppend = true;
            foreach (var keyValue in dicData)
            {
                if (bAppend)
                {
                    bAppend = false;
                }
                else
                {
                    queryColumn.Append($",");
                }
                queryColumn.Append($"`{keyValue.Key}` = ");
                // The v and c prefixes keep SET and WHERE parameters apart, so the same column can
                // be both set and matched. Example: dicData {Id:2} with dicCond {Id:1} builds
                // "UPDATE `Items` SET `Id` = @vId WHERE `Id` = @cId;".
                queryColumn.Append($"@v{keyValue.Key}");
            }
            queryColumn.Append($" WHERE ");
            bAppend = true;
            foreach (var keyValue in dicCond)
            {
                if (bAppend)
                {
                    bAppend = false;
                }
                else
                {
                    // Conditions are joined with AND, so a row must match every entry in dicCond
                    // to be updated.
                    queryColumn.Append($" AND ");
                }
                queryColumn.Append($"`{keyValue.Key}` = ");
                queryColumn.Append($"@c{keyValue.Key}");
            }
            queryColumn.Append(";");
            var query = queryColumn.ToString();
            var par = new DynamicParameters();
            foreach (var keyValue in dicData)
            {
                if (keyValue.Value != null)
                {
                    SqlMapper.GetTypeMap(keyValue.Value.GetType());
                }
                par.Add("v"+keyValue.Key, keyValue.Value);
            }
            foreach (var keyValue in dicCond)
            {
                par.Add("c" + keyValue.Key, keyValue.Value);
            }
            // Returns the number of affected rows; any exception propagates to the caller.
            return Connection.Execute(query, par, null, null, CommandType.Text);
        }
        /// <summary>
        /// Reads at most one row into a DataTable so that its Columns describe the table, then
        /// compares names with ordinal, case-sensitive equality. The table name is bracket-quoted
        /// here.
        /// </summary>
        public bool ColumnExistsInTable(string tableName, string columnName)
        {
            var dbComm = Connection.CreateCommand();
            dbComm.CommandText = $"SELECT * FROM [{tableName}] LIMIT 1";
            var adapter = DbAdapter;
            // The shared adapter's SelectCommand is replaced on every call, so it keeps whichever
            // command any instance set last.
            adapter.SelectCommand = dbComm as DbCommand;
            DataTable tbl = new DataTable();
            adapter.Fill(tbl);
            foreach (DataColumn column in tbl.Columns)
            {
                if (column.ColumnName.Equals(columnName))
                {
                    return true;
                }
            }
            return false;
        }
        public DataColumnCollection GetDataColumns(string tableName)
        {
            var dbComm = Connection.CreateCommand();
            // Here the table name goes into the SQL without quoting, so it must already be a valid
            // identifier as written.
            dbComm.CommandText = $"SELECT * FROM {tableName} LIMIT 1";
            DataTable tbl = new DataTable();
            DbDataAdapter adapter = DbAdapter;
            adapter.SelectCommand = dbComm as DbCommand;
            adapter.Fill(tbl);
            return tbl.Columns;
        }
        /// <summary>
        /// Runs an arbitrary query through the shared adapter and returns the rows of a new
        /// DataTable, which stays reachable from each row's Table property.
        /// </summary>
        public DataRowCollection GetDataRows(string query)
        {
            var arrCol = new List<string>();
            var dbComm = Connection.CreateCommand();
            dbComm.CommandText = query;
            DataTable tbl = new DataTable();
            DbDataAdapter adapter = DbAdapter;
            adapter.SelectCommand = dbComm as DbCommand;
            adapter.Fill(tbl);
            return tbl.Rows;
        }
        /// <summary>
        /// A single Fill supplies both outputs, so the columns and the rows come from the same
        /// result set.
        /// </summary>
        public void GetDataColumnsAndRows(string query, out DataColumnCollection dataColumns, out DataRowCollection dataRows)
        {
            var arrCol = new List<string>();
            var dbComm = Connection.CreateCommand();
            dbComm.CommandText = query;
            DbDataAdapter adapter = DbAdapter;
            adapter.SelectCommand = dbComm as DbCommand;
            DataTable tbl = new DataTable();
            adapter.Fill(tbl);
            dataColumns = tbl.Columns;
            dataRows = tbl.Rows;
        }
        public bool TableExists(string tableName)
        {
            if (ActiveDbSchema.Equals("SQLite"))
            {
                // Single quotes are doubled, so O'Brien becomes 'O''Brien'. A null name
                // interpolates as empty and matches no table.
                var query = $"SELECT name FROM sqlite_master WHERE type = 'table' AND name = '{tableName?.Replace("'", "''")}'";
                if(GetItemData(query).Count() == 0)
                {
                    return false;
                }
            }
            // Any schema other than SQLite reports true without a check.
            return true;
        }
    }
    public static class DataColumnCollectionExtensions
    {
        /// <summary>
        /// Lets LINQ operators run over the non-generic collection. Cast yields each item typed as
        /// DataColumn, lazily as it is enumerated.
        /// </summary>
        public static IEnumerable<DataColumn> AsEnumerable(this DataColumnCollection source)
        {
            return source.Cast<DataColumn>();
        }
    }
    public static class DataRowCollectionExtensions
    {
        /// <summary>
        /// Same adaptation for rows, yielding each item typed as DataRow.
        /// </summary>
        public static IEnumerable<DataRow> AsEnumerable(this DataRowCollection source)
        {
            return source.Cast<DataRow>();
        }
    }
    
}

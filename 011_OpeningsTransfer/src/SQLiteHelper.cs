using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;

namespace OpeningsTransfer
{
    /// <summary>
    /// Runs the add-in's SELECT, INSERT and UPDATE statements on the connection of the given
    /// command; values always go in as parameters.
    /// </summary>
    public class SQLiteHelper
    {
        private readonly SQLiteCommand cmd;

        public SQLiteHelper(SQLiteCommand command)
        {
            cmd = command;
        }

        public DataTable Select(string sql)
        {
            cmd.CommandText = sql;
            cmd.Parameters.Clear();
            DataTable dt = new DataTable();
            using (SQLiteDataAdapter da = new SQLiteDataAdapter(cmd))
            {
                da.Fill(dt);
            }
            return dt;
        }

        /// <summary>
        /// One row from the column/value pairs; with ignore_duplicates a row that breaks a unique
        /// key is skipped instead of failing.
        /// </summary>
        public void Insert(string tableName, Dictionary<string, object> dic, bool ignore_duplicates)
        {
            string columns = string.Join(", ", dic.Keys.Select(k => "[" + k + "]"));
            string values = string.Join(", ", dic.Keys.Select((k, i) => "@v" + i));
            Run(string.Format("INSERT {0}INTO [{1}] ({2}) VALUES ({3});", ignore_duplicates ? "OR IGNORE " : "", tableName, columns, values), dic.Values);
        }

        /// <summary>
        /// Sets the given columns on the rows whose colCond equals varCond.
        /// </summary>
        public void Update(string tableName, Dictionary<string, object> dicData, string colCond, object varCond)
        {
            string set = string.Join(", ", dicData.Keys.Select((k, i) => "[" + k + "] = @v" + i));
            Run(string.Format("UPDATE [{0}] SET {1} WHERE [{2}] = @v{3};", tableName, set, colCond, dicData.Count), dicData.Values.Concat(new[] { varCond }));
        }

        public void BeginTransaction()
        {
            cmd.Transaction = cmd.Connection.BeginTransaction();
        }

        public void Commit()
        {
            cmd.Transaction.Commit();
            cmd.Transaction = null;
        }

        private void Run(string sql, IEnumerable<object> values)
        {
            cmd.CommandText = sql;
            cmd.Parameters.Clear();
            int i = 0;
            foreach (object v in values)
            {
                cmd.Parameters.AddWithValue("@v" + i++, v);
            }
            cmd.ExecuteNonQuery();
        }
    }
}

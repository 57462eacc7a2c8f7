/*
 * Runs SQL against one table through a shared connection and an optional transaction, as a base
 * for typed adapters. A derived class passes the table name, its select statement, a map of column
 * names to SqlDbType, the key columns and the identity column. FillBy, Scalar and NonQuery build
 * commands from alternating name and value arguments. Update generates insert, update and delete
 * statements from the column map and lets a SqlDataAdapter pick one for each row by its state.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace BeldeTra
{
    /// <summary>
    /// What the typed table adapters share: the connection (the service database unless set),
    /// the optional transaction, the queries with named parameters and the row updates, written
    /// from the table's columns and key.
    /// </summary>
    public abstract class TypedTableAdapter : Component
    {
        private readonly string _tableName;
        /// <summary>
        /// Every column here except the identity is written by Update, and the key parameters take
        /// their types from it, so each key must appear in this map or the Dictionary lookup in
        /// RowCommand throws.
        /// </summary>
        private readonly Dictionary<string, SqlDbType> _columns;
        private readonly string[] _keys;
        private readonly string _identity;
        private SqlConnection _connection;

        protected TypedTableAdapter(string tableName, string selectSql, Dictionary<string, SqlDbType> columns, string[] keys, string identity)
        {
            _tableName = tableName;
            SelectSql = selectSql;
            _columns = columns;
            _keys = keys;
            _identity = identity;
        }

        protected string SelectSql { get; private set; }

        public bool ClearBeforeFill { get; set; } = true;

        internal SqlConnection Connection
        {
            // The first read falls back to DBServer.DBCnn and keeps that connection for later
            // calls.
            get { return _connection ?? (_connection = DBServer.DBCnn); }
            set { _connection = value; }
        }

        internal SqlTransaction Transaction { get; set; }

        private SqlCommand Command(string sql, object[] args)
        {
            SqlCommand cmd = new SqlCommand(sql, Connection, Transaction);
            // Arguments alternate name and value: ("@id", 5, "@name", null) gives two parameters,
            // the second sent as DBNull. A trailing name without a value is skipped, since i + 1 <
            // Length fails.
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                cmd.Parameters.AddWithValue((string)args[i], args[i + 1] ?? DBNull.Value);
            }
            return cmd;
        }

        protected int FillBy(DataTable dataTable, string sql, params object[] args)
        {
            if (ClearBeforeFill)
            {
                dataTable.Clear();
            }
            using (SqlDataAdapter adapter = new SqlDataAdapter(Command(sql, args)))
            {
                // Result columns that the typed table lacks are dropped instead of being added to
                // its schema.
                adapter.MissingSchemaAction = MissingSchemaAction.Ignore;
                return adapter.Fill(dataTable);
            }
        }

        private T Run<T>(SqlCommand cmd, Func<SqlCommand, T> action)
        {
            // Only a connection found closed is opened here and closed again, so a caller that
            // opened it itself, for example to run a transaction, keeps it open.
            bool close = cmd.Connection.State == ConnectionState.Closed;
            if (close)
            {
                cmd.Connection.Open();
            }
            try
            {
                return action(cmd);
            }
            finally
            {
                if (close)
                {
                    cmd.Connection.Close();
                }
                cmd.Dispose();
            }
        }

        protected object Scalar(string sql, params object[] args)
        {
            object value = Run(Command(sql, args), c => c.ExecuteScalar());
            // Both a DBNull result and an empty result set come back as null.
            return value is DBNull ? null : value;
        }

        protected int NonQuery(string sql, params object[] args)
        {
            return Run(Command(sql, args), c => c.ExecuteNonQuery());
        }

        public virtual int Update(DataTable dataTable)
        {
            return Update(dataTable.Rows.Cast<DataRow>().ToArray());
        }

        public virtual int Update(DataRow dataRow)
        {
            return Update(new[] { dataRow });
        }

        public virtual int Update(DataRow[] dataRows)
        {
            // The identity column is left out of the insert and set lists, so the database assigns
            // it.
            string[] written = _columns.Keys.Where(c => c != _identity).ToArray();
            // Rows are matched on their original key values, so a row whose key was edited is
            // still found: keys { "id" } give "[id] = @o_id".
            string where = string.Join(" AND ", _keys.Select(k => "[" + k + "] = @o_" + k));
            using (SqlDataAdapter adapter = new SqlDataAdapter())
            {
                adapter.InsertCommand = RowCommand("INSERT INTO [" + _tableName + "] (" + string.Join(", ", written.Select(c => "[" + c + "]")) + ") VALUES (" + string.Join(", ", written.Select(c => "@p_" + c)) + ")", written, new string[0]);
                adapter.UpdateCommand = RowCommand("UPDATE [" + _tableName + "] SET " + string.Join(", ", written.Select(c => "[" + c + "] = @p_" + c)) + " WHERE " + where, written, _keys);
                adapter.DeleteCommand = RowCommand("DELETE FROM [" + _tableName + "] WHERE " + where, new string[0], _keys);
                // Added rows use the insert, Modified rows the update and Deleted rows the delete;
                // Unchanged rows are skipped, and the count of affected rows is returned.
                return adapter.Update(dataRows);
            }
        }

        private SqlCommand RowCommand(string sql, string[] columns, string[] keys)
        {
            SqlCommand cmd = new SqlCommand(sql, Connection, Transaction);
            foreach (string c in columns)
            {
                cmd.Parameters.Add(new SqlParameter("@p_" + c, _columns[c]) { SourceColumn = c });
            }
            foreach (string k in keys)
            {
                cmd.Parameters.Add(new SqlParameter("@o_" + k, _columns[k]) { SourceColumn = k, SourceVersion = DataRowVersion.Original });
            }
            return cmd;
        }
    }
}

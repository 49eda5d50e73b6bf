// Stand-in for the Data Access Application Block's SqlHelper: the overloads the data provider calls,
// over the real System.Data.SqlClient. Stored procedure values are bound by position (no parameter
// discovery); null values go as DBNull.

using System;
using System.Data;
using System.Data.SqlClient;

namespace Microsoft.ApplicationBlocks.Data
{
    public sealed class SqlHelper
    {
        private SqlHelper()
        {
        }

        // ---- ExecuteNonQuery ----

        public static int ExecuteNonQuery(string connectionString, CommandType commandType, string commandText)
        {
            return ExecuteNonQuery(connectionString, commandType, commandText, (SqlParameter[])null);
        }

        public static int ExecuteNonQuery(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return Execute(connectionString, null, commandType, commandText, commandParameters, cmd => cmd.ExecuteNonQuery());
        }

        public static int ExecuteNonQuery(string connectionString, string spName, params object[] parameterValues)
        {
            return ExecuteNonQuery(connectionString, CommandType.StoredProcedure, spName, ToParameters(parameterValues));
        }

        public static int ExecuteNonQuery(SqlTransaction transaction, string spName, params object[] parameterValues)
        {
            CheckTransaction(transaction);
            return Execute(null, transaction, CommandType.StoredProcedure, spName, ToParameters(parameterValues), cmd => cmd.ExecuteNonQuery());
        }

        // ---- ExecuteScalar ----

        public static object ExecuteScalar(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return Execute(connectionString, null, commandType, commandText, commandParameters, cmd => cmd.ExecuteScalar());
        }

        public static object ExecuteScalar(string connectionString, string spName, params object[] parameterValues)
        {
            return ExecuteScalar(connectionString, CommandType.StoredProcedure, spName, ToParameters(parameterValues));
        }

        public static object ExecuteScalar(SqlTransaction transaction, string spName, params object[] parameterValues)
        {
            CheckTransaction(transaction);
            return Execute(null, transaction, CommandType.StoredProcedure, spName, ToParameters(parameterValues), cmd => cmd.ExecuteScalar());
        }

        // ---- ExecuteReader ----

        public static SqlDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText)
        {
            return ExecuteReader(connectionString, commandType, commandText, (SqlParameter[])null);
        }

        /// <summary>
        /// This overload is private in this stub, while the Data Access Application Block makes it
        /// public with a params array.
        /// </summary>
        private static SqlDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText, SqlParameter[] commandParameters)
        {
            SqlConnection cn = new SqlConnection(connectionString);
            try
            {
                cn.Open();
                SqlCommand cmd = PrepareCommand(cn, null, commandType, commandText, commandParameters);
                // SqlHelper opened the connection: it closes with the reader.
                SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.CloseConnection);
                cmd.Parameters.Clear();
                return reader;
            }
            catch
            {
                cn.Close();
                throw;
            }
        }

        public static SqlDataReader ExecuteReader(string connectionString, string spName, params object[] parameterValues)
        {
            return ExecuteReader(connectionString, CommandType.StoredProcedure, spName, ToParameters(parameterValues));
        }

        // ---- ExecuteDataset ----

        public static DataSet ExecuteDataset(string connectionString, CommandType commandType, string commandText)
        {
            return Execute(connectionString, null, commandType, commandText, null, cmd =>
            {
                DataSet ds = new DataSet();
                using (SqlDataAdapter da = new SqlDataAdapter(cmd)) da.Fill(ds);
                return ds;
            });
        }

        // ---- helpers ----

        // Runs the command on a connection of its own, or in the transaction when one is given.
        private static T Execute<T>(string connectionString, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters, Func<SqlCommand, T> execute)
        {
            // A null or empty connection string is not checked here. The real SqlHelper throws
            // ArgumentNullException for it, while this stub fails only when the connection is
            // opened.
            SqlConnection own = transaction == null ? new SqlConnection(connectionString) : null;
            try
            {
                if (own != null) own.Open();
                using (SqlCommand cmd = PrepareCommand(own ?? transaction.Connection, transaction, commandType, commandText, commandParameters))
                {
                    T result = execute(cmd);
                    cmd.Parameters.Clear();
                    return result;
                }
            }
            finally
            {
                if (own != null) own.Dispose();
            }
        }

        private static void CheckTransaction(SqlTransaction transaction)
        {
            if (transaction == null) throw new ArgumentNullException("transaction");
            if (transaction.Connection == null)
                throw new ArgumentException("The transaction was rolled back or committed; please provide an open transaction.", "transaction");
        }

        // One unnamed parameter per value, in order: the server binds them by position.
        private static SqlParameter[] ToParameters(object[] values)
        {
            if (values == null) return null;
            SqlParameter[] result = new SqlParameter[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                SqlParameter p = new SqlParameter();
                p.Value = values[i] ?? DBNull.Value;
                result[i] = p;
            }
            return result;
        }

        private static SqlCommand PrepareCommand(SqlConnection connection, SqlTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters)
        {
            // An empty commandText is not checked either, while the real PrepareCommand rejects it
            // with ArgumentNullException.
            SqlCommand cmd = new SqlCommand(commandText, connection);
            cmd.CommandType = commandType;
            if (transaction != null) cmd.Transaction = transaction;
            if (commandParameters != null)
            {
                foreach (SqlParameter p in commandParameters)
                {
                    if (p == null) continue;
                    if ((p.Direction == ParameterDirection.InputOutput || p.Direction == ParameterDirection.Input) && p.Value == null)
                        p.Value = DBNull.Value;
                    cmd.Parameters.Add(p);
                }
            }
            return cmd;
        }
    }
}

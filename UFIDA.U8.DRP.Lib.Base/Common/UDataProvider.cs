/*
 * Static SqlClient helpers that fill a DataTable or run a non-query, a scalar or a reader.
 * Overloads taking a connection open it when needed and leave it open. Overloads taking a
 * connection string create a connection for the one call and dispose it at the end, which closes
 * it. Every command goes through CreateCommand, which opens the connection, sets the command type
 * and adds any parameters.
 */
using System.Data;
using System.Data.SqlClient;

namespace UFIDA.U8.DRP.Lib.Base.Common.UData
{
    /// <summary>
    /// Data access of the back-office components on SqlClient. Each call takes an open connection,
    /// opening it first when it is closed, or a connection string for one call.
    /// </summary>
    public static class UDataProvider
    {
        public static SqlConnection GetConnection(string connectionString)
        {
            return new SqlConnection(connectionString);
        }

        /// <summary>
        /// Only opens; an already open connection is left as it is, and the ref hands back the same
        /// object.
        /// </summary>
        public static void OpenConnection(ref SqlConnection connection)
        {
            if (connection.State != ConnectionState.Open) connection.Open();
        }

        public static void CloseConnection(ref SqlConnection connection)
        {
            // Null and closed connections are ignored, so it can be called twice in a row.
            if (connection != null && connection.State != ConnectionState.Closed) connection.Close();
        }

        static SqlCommand CreateCommand(SqlConnection connection, string commandText, SqlParameter[] parameters, CommandType commandType)
        {
            OpenConnection(ref connection);
            SqlCommand command = new SqlCommand(commandText, connection);
            command.CommandType = commandType;
            // A null array adds no parameters, which the two-argument overloads rely on.
            if (parameters != null) command.Parameters.AddRange(parameters);
            return command;
        }

        public static DataTable GetTable(SqlConnection connection, string commandText)
        {
            return GetTable(connection, commandText, null, CommandType.Text);
        }

        public static DataTable GetTable(SqlConnection connection, string commandText, SqlParameter[] parameters, CommandType commandType)
        {
            using (SqlCommand command = CreateCommand(connection, commandText, parameters, commandType))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                DataTable table = new DataTable();
                adapter.Fill(table);
                // Clearing detaches the passed SqlParameter objects, which SqlClient lets belong
                // to one command at a time, so the caller can reuse the array.
                command.Parameters.Clear();
                return table;
            }
        }

        public static DataTable GetTable(string connectionString, string commandText)
        {
            // Disposing closes the connection that GetTable opened, even when the query throws.
            using (SqlConnection connection = GetConnection(connectionString))
            {
                return GetTable(connection, commandText);
            }
        }

        public static int ExecuteNonQuery(SqlConnection connection, string commandText)
        {
            return ExecuteNonQuery(connection, commandText, null, CommandType.Text);
        }

        public static int ExecuteNonQuery(SqlConnection connection, string commandText, SqlParameter[] parameters, CommandType commandType)
        {
            using (SqlCommand command = CreateCommand(connection, commandText, parameters, commandType))
            {
                int rows = command.ExecuteNonQuery();
                // Cleared after running for the same reason as in GetTable.
                command.Parameters.Clear();
                return rows;
            }
        }

        public static int ExecuteNonQuery(string connectionString, string commandText)
        {
            using (SqlConnection connection = GetConnection(connectionString))
            {
                return ExecuteNonQuery(connection, commandText);
            }
        }

        public static object ExecuteScalar(SqlConnection connection, string commandText)
        {
            using (SqlCommand command = CreateCommand(connection, commandText, null, CommandType.Text))
            {
                // Returns the first column of the first row, or null when the query gives no rows.
                return command.ExecuteScalar();
            }
        }

        public static object ExecuteScalar(string connectionString, string commandText)
        {
            using (SqlConnection connection = GetConnection(connectionString))
            {
                return ExecuteScalar(connection, commandText);
            }
        }

        /// <summary>A reader on the open connection; the caller closes it before the next command.</summary>
        public static SqlDataReader ExecuteReader(SqlConnection connection, string commandText)
        {
            // The reader is opened with default behaviour, so closing it leaves the connection
            // open.
            return CreateCommand(connection, commandText, null, CommandType.Text).ExecuteReader();
        }
    }
}

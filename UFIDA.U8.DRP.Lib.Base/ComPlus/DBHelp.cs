/*
 * Runs SQL text and stored procedures against a database whose connection string comes from a
 * late-bound COM call to getConn_NET, or against a connection the caller passes in. The userinfo
 * overloads share one connection per instance. Open creates it on first use and reopens it when it
 * is closed. So the database picked by the first userinfo serves every later call until
 * CloseConection drops it. Commands leave their connection open; only ExecBackReader uses a
 * connection of its own.
 */
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace UFIDA.U8.DRP.Lib.Base.ComPlus
{
    /// <summary>
    /// Statements on the back-office database of a login (the UserInfo XML), whose connection the
    /// login component (ProgId U8DRP_LoginInfo.LoginInfoC) gives, or on a connection the caller holds.
    /// One connection per instance, kept open until CloseConection.
    /// </summary>
    public class DBHelp
    {
        /// <summary>
        /// Created lazily by Open, and set back to null by CloseConection.
        /// </summary>
        SqlConnection connection;

        /// <summary>A new, closed connection to the login's back-office database.</summary>
        public SqlConnection crateOpenConection(string userinfo)
        {
            object[] args = new object[] { userinfo, "", "", "" };
            // Only the fourth argument is copied back: it is the callee's ref error text, and an
            // empty string there means success.
            bool[] copyBack = new bool[] { false, false, false, true };
            string connectionString = Conversions.ToString(NewLateBinding.LateGet(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""), null, "getConn_NET", args, null, null, copyBack));
            string error = Conversions.ToString(args[3]);
            if (error != "") throw new System.Data.DataException(error);
            // The connection is returned unopened; Open and ExecBackReader open it.
            return new SqlConnection(connectionString);
        }

        SqlConnection Open(string userinfo)
        {
            if (connection == null) connection = crateOpenConection(userinfo);
            if (connection.State != ConnectionState.Open) connection.Open();
            return connection;
        }

        static SqlCommand Command(string sql, SqlConnection connection)
        {
            // A caller's closed connection is opened here and stays open after the command.
            if (connection.State != ConnectionState.Open) connection.Open();
            return new SqlCommand(sql, connection);
        }

        public int ExecBackNonQuery(string sql, string userinfo)
        {
            return ExecBackNonQuery(sql, Open(userinfo));
        }

        public int ExecBackNonQuery(string sql, SqlConnection connection)
        {
            using (SqlCommand command = Command(sql, connection))
            {
                return command.ExecuteNonQuery();
            }
        }

        public DataSet ExecBackDataSet(string sql, string userinfo)
        {
            return ExecBackDataSet(sql, Open(userinfo));
        }

        public DataSet ExecBackDataSet(string sql, SqlConnection connection)
        {
            using (SqlCommand command = Command(sql, connection))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                DataSet data = new DataSet();
                adapter.Fill(data);
                return data;
            }
        }

        /// <summary>A reader on a connection of its own, closed with the reader.</summary>
        public SqlDataReader ExecBackReader(string sql, string userinfo)
        {
            // A fresh connection keeps the shared one free while the reader is read;
            // CloseConnection closes it when the caller closes the reader.
            SqlConnection own = crateOpenConection(userinfo);
            own.Open();
            return new SqlCommand(sql, own).ExecuteReader(CommandBehavior.CloseConnection);
        }

        /// <summary>Runs a stored procedure and returns the result sets it selects.</summary>
        public DataSet ExecProcD(string procedureName, string userinfo, SqlParameter[] parameters)
        {
            return ExecProcD(procedureName, Open(userinfo), parameters);
        }

        public DataSet ExecProcD(string procedureName, SqlConnection connection, SqlParameter[] parameters)
        {
            using (SqlCommand command = Command(procedureName, connection))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                command.CommandType = CommandType.StoredProcedure;
                if (parameters != null) command.Parameters.AddRange(parameters);
                DataSet data = new DataSet();
                adapter.Fill(data);
                // Clearing detaches the caller's SqlParameter objects, which SqlClient lets belong
                // to one command at a time, so the same array can be passed again.
                command.Parameters.Clear();
                return data;
            }
        }

        public void CloseConection()
        {
            if (connection != null) connection.Close();
            // The next userinfo call asks the login component for a new connection string.
            connection = null;
        }
    }
}

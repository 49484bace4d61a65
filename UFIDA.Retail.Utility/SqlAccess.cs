/*
 * Static SQL Server helpers that share one pipeline. Each overload builds a SqlCommand through
 * CreateCommand, either directly or via CreateProcedureCommand or CreateTypedCommand, and hands it
 * to a private executor that disposes the command and clears its parameters. Overloads that take a
 * connection open it if needed, transaction overloads use the transaction's connection as is, and
 * connection-string overloads open and dispose their own. Fill turns result sets into named
 * DataSet tables with optional paging, and BulkCopy writes DataSet tables into same-named server
 * tables. GetConnectionString and TestDbConnection build and probe the store connection from local
 * settings.
 */
using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using UFIDA.Retail.Services.Client;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 数据库访问：每个调用给出连接字符串、已有连接或事务，命令类型、命令文本和参数。
    /// 给出连接字符串时自行打开并关闭连接；给出连接或事务时使用调用者的连接，不关闭它。
    /// </summary>
    public sealed class SqlAccess
    {
        /// <summary>
        /// The private constructor keeps the class from being instantiated; every member is static.
        /// </summary>
        private SqlAccess()
        {
        }

        /// <summary>是否通过数据服务访问云端数据库（由 AppConfig 设置）</summary>
        public static bool UseDataService { get; set; }

        /// <summary>数据服务客户端（由 AppConfig 设置）</summary>
        public static DataServiceClient DataServiceClient { get; set; }

        #region 连接与事务

        public static void Open(IDbConnection connection)
        {
            // Opening only when the state is not Open lets every connection overload accept a
            // connection the caller has already opened.
            if (connection.State != ConnectionState.Open)
            {
                connection.Open();
            }
        }

        public static void Close(IDbConnection connection)
        {
            // A null connection is ignored and a closed one is left alone, so Close can be called
            // in cleanup paths without checks.
            if (connection != null && connection.State != ConnectionState.Closed)
            {
                connection.Close();
            }
        }

        public static IDbTransaction BeginTransaction(IDbConnection connection)
        {
            // The connection is opened first because BeginTransaction requires an open connection.
            // The caller then owns both and must commit or roll back and close.
            Open(connection);
            return connection.BeginTransaction();
        }

        /// <summary>
        /// 本机设置（exe.config 中与 AppConfig 相同的键）给出的门店数据库连接字符串
        /// </summary>
        public static string GetConnectionString()
        {
            var settings = ConfigurationManager.AppSettings;
            var builder = new SqlConnectionStringBuilder();
            // Missing keys fall back to defaults: server "." (the local default instance) and
            // database RetailStore.
            builder.DataSource = settings["databaseServer"] ?? ".";
            builder.InitialCatalog = settings["databaseName"] ?? "RetailStore";
            // 与 AppConfig 一致：没有 SSPI 设置时使用 Windows 身份验证
            if (settings["SSPI"] == null || string.Equals(settings["SSPI"], bool.TrueString, StringComparison.OrdinalIgnoreCase))
            {
                // If SSPI is absent, or equals True in any letter case, Windows authentication is
                // used. Any other value, such as False, selects a SQL login.
                builder.IntegratedSecurity = true;
            }
            else
            {
                builder.UserID = settings["databaseUserName"] ?? string.Empty;
                // 配置中的密码是 UTF-8 文本的 Base64 形式
                string password = settings["databasePassowrd"];
                // A value that is not valid Base64 makes FromBase64String throw, so no connection
                // string is returned.
                builder.Password = string.IsNullOrEmpty(password) ? string.Empty : Encoding.UTF8.GetString(Convert.FromBase64String(password));
            }
            // The 30 seconds is the connection timeout, not a command timeout.
            builder.ConnectTimeout = 30;
            return builder.ConnectionString;
        }

        /// <summary>
        /// 测试能否连接数据库；失败时 errNumber 为服务器返回的错误号（如 18456 登录失败、4060 无法打开数据库），
        /// 连不上服务器（连接级错误）或其他异常为 -1
        /// </summary>
        public static bool TestDbConnection(string connectionString, ref int errNumber)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    // The connection is opened and immediately disposed; only the success of Open
                    // is tested.
                    connection.Open();
                }
                errNumber = 0;
                return true;
            }
            catch (SqlException e)
            {
                Logger.WriteLine(e.Message);
                // A severity of 20 or above, or number 0, marks a connection-level failure and
                // maps to -1. A login failure (18456, class 14) keeps its own number.
                errNumber = e.Class >= 20 || e.Number == 0 ? -1 : e.Number;
                return false;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                errNumber = -1;
                return false;
            }
        }

        #endregion

        #region 命令

        private static SqlCommand CreateCommand(IDbConnection connection, IDbTransaction transaction, CommandType commandType, string commandText, SqlParameter[] commandParameters)
        {
            // The casts require SqlConnection and SqlTransaction, so any other IDbConnection
            // implementation throws InvalidCastException. A null transaction is accepted.
            SqlCommand command = new SqlCommand(commandText, (SqlConnection)connection, (SqlTransaction)transaction);
            command.CommandType = commandType;
            if (commandParameters != null)
            {
                foreach (SqlParameter parameter in commandParameters)
                {
                    // Null entries in the params array are skipped rather than added.
                    if (parameter == null)
                    {
                        continue;
                    }
                    // 与 SQL Server 一致：未赋值的输入参数按 NULL 传递
                    if (parameter.Value == null && (parameter.Direction == ParameterDirection.Input || parameter.Direction == ParameterDirection.InputOutput))
                    {
                        // The caller's own parameter object is set to DBNull and keeps that value
                        // afterwards.
                        parameter.Value = DBNull.Value;
                    }
                    command.Parameters.Add(parameter);
                }
            }
            return command;
        }

        /// <summary>
        /// 参数在命令执行后与命令解除关联，调用者可以在下一条命令中再用同一个参数对象
        /// </summary>
        private static void DetachParameters(SqlCommand command)
        {
            // A SqlParameter can belong to only one SqlParameterCollection at a time, and adding
            // it to another command without clearing first throws ArgumentException.
            command.Parameters.Clear();
        }

        /// <summary>
        /// 以参数值调用存储过程：EXEC 过程名 @p0, @p1 ...（按位置传递）；值本身是 SqlParameter 时按名称传递
        /// </summary>
        private static SqlCommand CreateProcedureCommand(IDbConnection connection, IDbTransaction transaction, string spName, object[] parameterValues)
        {
            // The named path is taken only when every value is a SqlParameter; a mix of types goes
            // down the positional path below.
            if (parameterValues != null && parameterValues.Length > 0 && Array.TrueForAll(parameterValues, v => v is SqlParameter))
            {
                return CreateCommand(connection, transaction, CommandType.StoredProcedure, spName, Array.ConvertAll(parameterValues, v => (SqlParameter)v));
            }
            StringBuilder text = new StringBuilder("EXEC " + spName);
            SqlParameter[] parameters = new SqlParameter[parameterValues == null ? 0 : parameterValues.Length];
            for (int i = 0; i < parameters.Length; i++)
            {
                text.Append(i == 0 ? " " : ", ").Append("@p" + i);
                // Example: spName P with values {5, null} gives the text EXEC P @p0, @p1, with @p0
                // = 5 and @p1 = DBNull. A null or empty array gives just EXEC P.
                parameters[i] = new SqlParameter("@p" + i, parameterValues[i] ?? DBNull.Value);
            }
            return CreateCommand(connection, transaction, CommandType.Text, text.ToString(), parameters);
        }

        #endregion

        #region ExecuteNonQuery

        public static int ExecuteNonQuery(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            // The using block disposes the connection, and so closes it, after the inner overload
            // returns or throws.
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                return ExecuteNonQuery(connection, commandType, commandText, commandParameters);
            }
        }

        public static int ExecuteNonQuery(IDbConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            // The caller's connection stays open afterwards.
            Open(connection);
            return ExecuteNonQuery(CreateCommand(connection, null, commandType, commandText, commandParameters));
        }

        public static int ExecuteNonQuery(IDbTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            // There is no Open call here; the transaction's connection is used in whatever state
            // it has.
            return ExecuteNonQuery(CreateCommand(transaction.Connection, transaction, commandType, commandText, commandParameters));
        }

        /// <summary>commandTimeout：命令超时秒数</summary>
        public static int ExecuteNonQuery(IDbTransaction transaction, CommandType commandType, string commandText, int commandTimeout, params SqlParameter[] commandParameters)
        {
            SqlCommand command = CreateCommand(transaction.Connection, transaction, commandType, commandText, commandParameters);
            // The timeout is set after CreateCommand, so it overrides the default 30 seconds for
            // this one command.
            command.CommandTimeout = commandTimeout;
            return ExecuteNonQuery(command);
        }

        private static int ExecuteNonQuery(SqlCommand command)
        {
            // The command is disposed even when ExecuteNonQuery throws, but its parameters are
            // cleared only after a successful run.
            using (command)
            {
                int result = command.ExecuteNonQuery();
                DetachParameters(command);
                return result;
            }
        }

        /// <summary>
        /// 在一个事务中依次执行各条命令，任何一条失败则全部回滚并抛出异常
        /// </summary>
        public static void ExecuteCommands(string connectionString, params string[] commands)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                // Commit runs only after every command succeeds. Any exception rolls back
                // everything executed so far and is rethrown.
                IDbTransaction transaction = connection.BeginTransaction();
                try
                {
                    // The transaction is not null here, so the overload runs its loop instead of
                    // calling back into this method.
                    ExecuteCommands(transaction, connectionString, commands);
                    transaction.Commit();
                }
                catch
                {
                    transaction.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// 在调用者的事务中依次执行各条命令；没有事务时在连接字符串的新事务中执行
        /// </summary>
        public static void ExecuteCommands(IDbTransaction transaction, string connectionString, params string[] commands)
        {
            if (transaction == null)
            {
                // With no transaction, the call goes to the connection-string overload, which
                // opens its own transaction and calls back here with it.
                ExecuteCommands(connectionString, commands);
                return;
            }
            foreach (string commandText in commands)
            {
                // Null and empty entries are skipped, so callers can pass optional statements.
                if (!string.IsNullOrEmpty(commandText))
                {
                    ExecuteNonQuery(transaction, CommandType.Text, commandText);
                }
            }
        }

        #endregion

        #region ExecuteScalar

        public static object ExecuteScalar(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                return ExecuteScalar(connection, commandType, commandText, commandParameters);
            }
        }

        public static object ExecuteScalar(IDbConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            Open(connection);
            return ExecuteScalar(CreateCommand(connection, null, commandType, commandText, commandParameters));
        }

        public static object ExecuteScalar(IDbTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return ExecuteScalar(CreateCommand(transaction.Connection, transaction, commandType, commandText, commandParameters));
        }

        private static object ExecuteScalar(SqlCommand command)
        {
            using (command)
            {
                // ExecuteScalar returns null when there is no row and DBNull.Value when the first
                // column holds SQL NULL; callers must handle both.
                object result = command.ExecuteScalar();
                DetachParameters(command);
                return result;
            }
        }

        #endregion

        #region ExecuteReader

        /// <summary>
        /// 读取器关闭时连接一并关闭
        /// </summary>
        public static SqlDataReader ExecuteReader(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            // There is no using block here: the reader owns the connection through
            // CommandBehavior.CloseConnection, and closing the reader closes it.
            SqlConnection connection = new SqlConnection(connectionString);
            try
            {
                connection.Open();
                return ExecuteReader(CreateCommand(connection, null, commandType, commandText, commandParameters), CommandBehavior.CloseConnection);
            }
            catch
            {
                // If the call fails before a reader exists, nothing else would close the
                // connection, so it is closed here.
                connection.Close();
                throw;
            }
        }

        public static SqlDataReader ExecuteReader(IDbConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            Open(connection);
            // Default behavior leaves the caller's connection open after the reader closes.
            return ExecuteReader(CreateCommand(connection, null, commandType, commandText, commandParameters), CommandBehavior.Default);
        }

        public static SqlDataReader ExecuteReader(IDbTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return ExecuteReader(CreateCommand(transaction.Connection, transaction, commandType, commandText, commandParameters), CommandBehavior.Default);
        }

        /// <summary>
        /// 调用存储过程 spName
        /// </summary>
        public static SqlDataReader ExecuteReader(IDbConnection connection, string spName, params SqlParameter[] commandParameters)
        {
            // Parameters are passed by name as given; use the CommandType overloads for text
            // commands.
            return ExecuteReader(connection, CommandType.StoredProcedure, spName, commandParameters);
        }

        private static SqlDataReader ExecuteReader(SqlCommand command, CommandBehavior behavior)
        {
            // The command is not disposed here; the reader stays tied to it until the reader
            // closes.
            SqlDataReader reader = command.ExecuteReader(behavior);
            // 输出参数要等读取器关闭后才有值，这时不能解除关联
            bool hasOutput = false;
            foreach (SqlParameter parameter in command.Parameters)
            {
                // Any direction other than Input, including ReturnValue, keeps the parameters
                // attached so the caller can read their values after closing the reader.
                hasOutput |= parameter.Direction != ParameterDirection.Input;
            }
            if (!hasOutput)
            {
                DetachParameters(command);
            }
            return reader;
        }

        #endregion

        #region ExecuteDataset / ExecuteDataTable / FillDataset

        public static DataSet ExecuteDataset(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                return ExecuteDataset(connection, commandType, commandText, commandParameters);
            }
        }

        public static DataSet ExecuteDataset(IDbConnection connection, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            Open(connection);
            // Each call fills a new DataSet, and with no names mapped the results land in Table,
            // Table1 and so on.
            return Fill(CreateCommand(connection, null, commandType, commandText, commandParameters), new DataSet(), null, 0, 0);
        }

        public static DataSet ExecuteDataset(IDbTransaction transaction, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            return Fill(CreateCommand(transaction.Connection, transaction, commandType, commandText, commandParameters), new DataSet(), null, 0, 0);
        }

        /// <summary>
        /// 以参数值调用存储过程 spName
        /// </summary>
        public static DataSet ExecuteDataset(string connectionString, string spName, params object[] parameterValues)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                // CreateProcedureCommand builds positional EXEC text unless every value is a
                // SqlParameter object.
                return Fill(CreateProcedureCommand(connection, null, spName, parameterValues), new DataSet(), null, 0, 0);
            }
        }

        public static DataSet ExecuteDataset(IDbTransaction transaction, string spName, params object[] parameterValues)
        {
            return Fill(CreateProcedureCommand(transaction.Connection, transaction, spName, parameterValues), new DataSet(), null, 0, 0);
        }

        /// <summary>
        /// 返回查询结果的第一个表
        /// </summary>
        public static DataTable ExecuteDataTable(string connectionString, string commandText)
        {
            // Only the first result set is returned. A statement that returns no result set leaves
            // the DataSet without tables, and the method then returns null.
            DataSet dataSet = ExecuteDataset(connectionString, CommandType.Text, commandText);
            if (dataSet.Tables.Count == 0)
            {
                return null;
            }
            // The table belongs to no data set, so callers can add it to their own.
            DataTable table = dataSet.Tables[0];
            dataSet.Tables.Remove(table);
            return table;
        }

        public static void FillDataset(string connectionString, CommandType commandType, string commandText, DataSet dataSet, string[] tableNames, params SqlParameter[] commandParameters)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                FillDataset(connection, commandType, commandText, dataSet, tableNames, commandParameters);
            }
        }

        public static void FillDataset(IDbConnection connection, CommandType commandType, string commandText, DataSet dataSet, string[] tableNames, params SqlParameter[] commandParameters)
        {
            Open(connection);
            Fill(CreateCommand(connection, null, commandType, commandText, commandParameters), dataSet, tableNames, 0, 0);
        }

        public static void FillDataset(IDbTransaction transaction, CommandType commandType, string commandText, DataSet dataSet, string[] tableNames, params SqlParameter[] commandParameters)
        {
            Fill(CreateCommand(transaction.Connection, transaction, commandType, commandText, commandParameters), dataSet, tableNames, 0, 0);
        }

        public static void FillDataset(string connectionString, CommandType commandType, string commandText, DataSet dataSet, string tableName, params SqlParameter[] commandParameters)
        {
            // The single table name is wrapped in an array, so it maps the first result set.
            FillDataset(connectionString, commandType, commandText, dataSet, new string[] { tableName }, commandParameters);
        }

        public static void FillDataset(IDbConnection connection, CommandType commandType, string commandText, DataSet dataSet, string tableName, params SqlParameter[] commandParameters)
        {
            FillDataset(connection, commandType, commandText, dataSet, new string[] { tableName }, commandParameters);
        }

        public static void FillDataset(IDbTransaction transaction, CommandType commandType, string commandText, DataSet dataSet, string tableName, params SqlParameter[] commandParameters)
        {
            FillDataset(transaction, commandType, commandText, dataSet, new string[] { tableName }, commandParameters);
        }

        /// <summary>
        /// 调用存储过程 spName，各结果集依次填入 tableNames
        /// </summary>
        public static void FillDataset(string connectionString, string spName, DataSet dataSet, string[] tableNames, params SqlParameter[] commandParameters)
        {
            FillDataset(connectionString, CommandType.StoredProcedure, spName, dataSet, tableNames, commandParameters);
        }

        /// <summary>
        /// 分页填充：从第 startRecord 条（从 0 起）开始，最多 maxRecords 条
        /// </summary>
        public static void FillDataset(string connectionString, CommandType commandType, string commandText, DataSet dataSet, string tableName, int startRecord, int maxRecords)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                FillDataset(connection, commandType, commandText, dataSet, tableName, startRecord, maxRecords);
            }
        }

        public static void FillDataset(IDbConnection connection, CommandType commandType, string commandText, DataSet dataSet, string tableName, int startRecord, int maxRecords)
        {
            Open(connection);
            // The paging overload builds the command without parameters.
            Fill(CreateCommand(connection, null, commandType, commandText, null), dataSet, new string[] { tableName }, startRecord, maxRecords);
        }

        /// <summary>
        /// 结果集依次命名为 tableNames（Table、Table1 ... 映射）；maxRecords 大于 0 时只取一页
        /// </summary>
        private static DataSet Fill(SqlCommand command, DataSet dataSet, string[] tableNames, int startRecord, int maxRecords)
        {
            using (command)
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                if (tableNames != null)
                {
                    for (int i = 0; i < tableNames.Length; i++)
                    {
                        // SqlDataAdapter names result sets Table, Table1, Table2 and so on, and
                        // these mappings rename them in order. For example, tableNames {Head,
                        // Lines} makes the second set Lines. Result sets beyond the array keep
                        // their default names.
                        adapter.TableMappings.Add(i == 0 ? "Table" : "Table" + i, tableNames[i]);
                    }
                }
                if (maxRecords > 0)
                {
                    // The adapter reads and discards the rows before startRecord and fills
                    // tableNames[0]. Only the paging overloads pass a maxRecords above 0, and they
                    // always pass a one-name array.
                    adapter.Fill(dataSet, startRecord, maxRecords, tableNames[0]);
                }
                else
                {
                    adapter.Fill(dataSet);
                }
                // Parameters are detached only after a successful fill.
                DetachParameters(command);
                return dataSet;
            }
        }

        #endregion

        #region 按 DataRow 调用存储过程

        /// <summary>
        /// 调用存储过程 spName，参数值取自 dataRow 中与参数同名（去掉 @）的列，返回受影响的行数
        /// </summary>
        public static int ExecuteNonQueryTypedParams(IDbConnection connection, string spName, DataRow dataRow)
        {
            Open(connection);
            // Deriving the parameters needs an open connection, so Open runs first.
            return ExecuteNonQuery(CreateTypedCommand(connection, null, spName, dataRow));
        }

        /// <summary>
        /// 在事务中调用存储过程 spName（参数取自 dataRow）。returnValue 得到输出参数组成的 XML
        /// （&lt;Root&gt;&lt;参数名&gt;值&lt;/参数名&gt;...&lt;/Root&gt;）。失败时返回 0，错误信息写入 errorMessage
        /// </summary>
        public static int ExecuteReturnValueTypedParams(IDbTransaction transaction, string spName, DataRow dataRow, ref string returnValue, ref string errorMessage)
        {
            try
            {
                using (SqlCommand command = CreateTypedCommand(transaction.Connection, transaction, spName, dataRow))
                {
                    // Output values are available once ExecuteNonQuery returns, so the XML is
                    // built after it.
                    int result = command.ExecuteNonQuery();
                    StringBuilder xml = new StringBuilder("<Root>");
                    foreach (SqlParameter parameter in command.Parameters)
                    {
                        if (parameter.Direction == ParameterDirection.Output || parameter.Direction == ParameterDirection.InputOutput)
                        {
                            string name = parameter.ParameterName.TrimStart('@');
                            // Values are escaped for XML, and element names are the parameter
                            // names used as they are. Example: an output @Code with value A&B
                            // yields a Code element containing A&amp;B.
                            xml.AppendFormat("<{0}>{1}</{0}>", name, System.Security.SecurityElement.Escape(Convert.ToString(parameter.Value)));
                        }
                    }
                    returnValue = xml.Append("</Root>").ToString();
                    // 过程设置 NOCOUNT 时返回 -1，也算成功
                    return result == 0 ? 0 : 1;
                }
            }
            catch (Exception e)
            {
                // On failure, returnValue keeps its earlier value. A 0 return also happens with
                // zero affected rows, so callers tell the two apart by errorMessage.
                errorMessage = e.Message;
                return 0;
            }
        }

        private static SqlCommand CreateTypedCommand(IDbConnection connection, IDbTransaction transaction, string spName, DataRow dataRow)
        {
            SqlCommand command = CreateCommand(connection, transaction, CommandType.StoredProcedure, spName, null);
            // DeriveParameters asks the server for the procedure's parameter list, which costs a
            // round trip on every call. It needs the connection open and, inside a transaction,
            // the command's transaction set, which CreateCommand has already done.
            SqlCommandBuilder.DeriveParameters(command);
            foreach (SqlParameter parameter in command.Parameters)
            {
                // The return-value parameter has no matching column and is left for the server to
                // fill.
                if (parameter.Direction == ParameterDirection.ReturnValue)
                {
                    continue;
                }
                string columnName = parameter.ParameterName.TrimStart('@');
                int index = dataRow.Table.Columns.IndexOf(columnName);
                // A parameter with no same-named column gets DBNull. Example: @ItemID reads the
                // ItemID column.
                parameter.Value = index < 0 ? DBNull.Value : dataRow[index];
            }
            return command;
        }

        #endregion

        #region ExecuteSqlBulkCopy

        /// <summary>
        /// 把 dataSet 的每个表批量写入数据库中同名的表（按列名对应）。有事务时在事务的连接上写入，
        /// 否则用连接字符串打开新连接
        /// </summary>
        public static void ExecuteSqlBulkCopy(IDbTransaction transaction, string connectionString, DataSet dataSet)
        {
            if (transaction != null)
            {
                // With a transaction, the copy joins it on its connection, which is used in
                // whatever state it has.
                BulkCopy((SqlConnection)transaction.Connection, (SqlTransaction)transaction, dataSet);
                return;
            }
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                BulkCopy(connection, null, dataSet);
            }
        }

        public static void ExecuteSqlBulkCopy(IDbTransaction transaction, IDbConnection connection, DataSet dataSet)
        {
            if (transaction != null)
            {
                // The transaction's connection replaces the one passed in, so the two cannot
                // differ.
                connection = transaction.Connection;
            }
            // Open does nothing for an open connection, and this overload never closes it.
            Open(connection);
            BulkCopy((SqlConnection)connection, (SqlTransaction)transaction, dataSet);
        }

        private static void BulkCopy(SqlConnection connection, SqlTransaction transaction, DataSet dataSet)
        {
            foreach (DataTable table in dataSet.Tables)
            {
                // Empty tables are skipped, so no SqlBulkCopy is created for them.
                if (table.Rows.Count == 0)
                {
                    continue;
                }
                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(connection, SqlBulkCopyOptions.Default, transaction))
                {
                    // The DataTable's TableName must name an existing server table.
                    bulkCopy.DestinationTableName = table.TableName;
                    foreach (DataColumn column in table.Columns)
                    {
                        // Explicit name mappings match columns by name instead of by position, and
                        // a DataTable column with no server counterpart makes WriteToServer fail.
                        bulkCopy.ColumnMappings.Add(column.ColumnName, column.ColumnName);
                    }
                    bulkCopy.WriteToServer(table);
                }
            }
        }

        #endregion
    }
}

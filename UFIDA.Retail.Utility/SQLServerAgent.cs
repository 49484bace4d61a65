/*
 * Runs SQL Server administration statements through SqlAccess or a direct SqlCommand. CheckDB and
 * ReDoMultiUser splice a bracket-quoted database name into the statement text, while the backup
 * and the login grants pass names as parameters. The methods that return bool catch errors and
 * record them in ErrorMessage; the others let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// SQL Server 的管理操作：用户表、数据库检查与修复、备份、授权登录
    /// </summary>
    public class SQLServerAgent
    {
        /// <summary>最后一次失败的错误信息</summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// Runs commandText as plain text against the given connection string and returns the
        /// affected row count.
        /// </summary>
        public int ExecuteNonQuery(string connectionString, string commandText)
        {
            return SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, commandText);
        }

        /// <summary>
        /// 数据库中所有用户表的名称
        /// </summary>
        public List<string> GetUserTables(string connectionString)
        {
            List<string> tables = new List<string>();
            // sysobjects rows with xtype 'U' are the user tables, and the names come back sorted.
            DataTable table = SqlAccess.ExecuteDataTable(connectionString, "SELECT name FROM sysobjects WHERE xtype = 'U' ORDER BY name");
            foreach (DataRow row in table.Rows)
            {
                tables.Add(Convert.ToString(row[0]));
            }
            return tables;
        }

        /// <summary>
        /// 单用户模式下检查并修复数据库，再恢复多用户模式；失败时抛出异常
        /// </summary>
        public void CheckDB(string masterConnectionString, string databaseName)
        {
            string name = QuoteName(databaseName);
            // Single-user mode with ROLLBACK IMMEDIATE ends other sessions so DBCC can repair. All
            // three statements run as one batch through the master connection.
            string sql = "ALTER DATABASE " + name + " SET SINGLE_USER WITH ROLLBACK IMMEDIATE; "
                       + "DBCC CHECKDB(@name, REPAIR_ALLOW_DATA_LOSS); "
                       + "ALTER DATABASE " + name + " SET MULTI_USER";
            // If DBCC throws, the final SET MULTI_USER does not run; ReDoMultiUser issues that
            // statement on its own.
            SqlAccess.ExecuteNonQuery(masterConnectionString, CommandType.Text, sql, new SqlParameter("@name", databaseName));
        }

        /// <summary>
        /// 把数据库恢复为多用户模式
        /// </summary>
        public void ReDoMultiUser(string masterConnectionString, string databaseName)
        {
            SqlAccess.ExecuteNonQuery(masterConnectionString, CommandType.Text, "ALTER DATABASE " + QuoteName(databaseName) + " SET MULTI_USER");
        }

        /// <summary>
        /// 把数据库完整备份到文件 backupFilePath（覆盖）；timeout 为命令超时秒数
        /// </summary>
        public bool BackupDatabase(string connectionString, string databaseName, string backupFilePath, int timeout)
        {
            try
            {
                // WITH INIT overwrites any backup sets already in the file instead of appending to
                // them.
                using (SqlConnection connection = new SqlConnection(connectionString))
                using (SqlCommand command = new SqlCommand("BACKUP DATABASE @name TO DISK = @file WITH INIT", connection))
                {
                    connection.Open();
                    // The caller's timeout replaces the default 30 seconds, which a large database
                    // backup can exceed.
                    command.CommandTimeout = timeout;
                    command.Parameters.AddWithValue("@name", databaseName);
                    command.Parameters.AddWithValue("@file", backupFilePath);
                    command.ExecuteNonQuery();
                }
                return true;
            }
            catch (Exception e)
            {
                // ErrorMessage keeps this text until a later failure replaces it; a success does
                // not clear it.
                ErrorMessage = e.Message;
                Logger.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// 数据库名作 SQL 标识符（ALTER DATABASE 不接受变量）
        /// </summary>
        private static string QuoteName(string name)
        {
            // Doubling closing brackets keeps the name a single identifier: a]b becomes [a]]b].
            return "[" + name.Replace("]", "]]") + "]";
        }

        /// <summary>
        /// 授予 Windows 登录名访问数据库（db_owner）的权限
        /// </summary>
        public bool GrandLogin(string connectionString, string loginName)
        {
            try
            {
                SqlParameter login = new SqlParameter("@login", loginName);
                // The IF NOT EXISTS guards skip creating the server login or the database user
                // when it already exists, so only the role membership runs every time. The
                // statements run in the database that connectionString names.
                string sql = "IF NOT EXISTS (SELECT 1 FROM master.dbo.syslogins WHERE loginname = @login) EXEC sp_grantlogin @login; "
                           + "IF NOT EXISTS (SELECT 1 FROM sysusers WHERE name = @login) EXEC sp_grantdbaccess @login; "
                           + "EXEC sp_addrolemember 'db_owner', @login";
                SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, sql, login);
                return true;
            }
            catch (Exception e)
            {
                ErrorMessage = e.Message;
                return false;
            }
        }
    }
}

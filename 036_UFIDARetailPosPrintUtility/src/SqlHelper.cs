using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.PosPrint.Utility
{
    /// <summary>
    /// The SqlHelper class is intended to encapsulate high performance, 
    /// scalable best practices for common uses of SqlClient.
    /// </summary>
    public class SqlHelper
    {
        ///   <summary>     
        ///   Execute   a   SqlCommand   (that   returns   a   resultset).     
        ///   </summary>     
        ///   <param   name= "connectionString "> 目标数据库连接字符串.</param>
        ///   <param   name= "commandText "> SQL语句.</param>
        /// <returns>查询结果集</returns>
        public static DataTable ExecuteDataTable(string connectionString, string commandText)
        {
            // Thin pass-through; connection handling and errors belong to SqlAccess.
            return SqlAccess.ExecuteDataTable(connectionString, commandText);
        }


        ///   <summary>     
        ///   Execute   a   SqlCommand   (that   returns   no   resultset).     
        ///   </summary>     
        ///   <param   name= "connectionString "> 目标数据库连接字符串.</param>
        ///   <param   name= "commandText "> 执行的存储过程.</param>
        ///   <param   name= "commandParameters ">参数列表.</param>     
        /// <returns>影响的行数</returns>      
        public static int ExecuteNonQuery(string connectionString, string commandText, params SqlParameter[] commandParameters)
        {
            // commandText is always treated as a stored-procedure name, never as inline SQL.
            return SqlAccess.ExecuteNonQuery(connectionString, CommandType.StoredProcedure, commandText, commandParameters);
        }
    }
}

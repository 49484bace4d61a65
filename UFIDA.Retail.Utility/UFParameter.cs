/*
 * Holds a parameter's name, DbType and value, and converts implicitly into a SqlParameter wherever
 * one is expected.
 */
using System.Data;
using System.Data.SqlClient;

namespace UFIDA.Retail.Utility
{
    /// <summary>
    /// 带 DbType 的命令参数，可直接传给 SqlAccess 的参数列表
    /// </summary>
    public class UFParameter
    {
        public UFParameter(string parameterName, DbType dbType, object value)
        {
            this.ParameterName = parameterName;
            this.DbType = dbType;
            this.Value = value;
        }

        public string ParameterName { get; set; }

        public DbType DbType { get; set; }

        public object Value { get; set; }

        public static implicit operator SqlParameter(UFParameter parameter)
        {
            // Each conversion builds a new SqlParameter, so one instance can feed several commands
            // without sharing a parameter object.
            SqlParameter result = new SqlParameter(parameter.ParameterName, parameter.DbType);
            result.Value = parameter.Value;
            return result;
        }
    }
}

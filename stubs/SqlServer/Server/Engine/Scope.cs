// SQL Server stand-in: the variables, table variables and temporary tables of one batch or
// procedure call, and what a session's statements send back.
using System;
using System.Collections.Generic;

namespace SqlServerStandIn.Engine
{
    internal sealed class Variable
    {
        public string Name;
        public SqlType Type;
        public object Value;
    }

    internal sealed class ResultColumn
    {
        public string Name;
        public SqlType Type;
        public bool Identity;
        public string PgName;
    }

    /// <summary>Where a session's results go: the client (TDS tokens) or a capture (INSERT ... EXEC).</summary>
    internal interface IReply
    {
        void Columns(List<ResultColumn> columns);
        void Row(object[] values);
        /// <summary>The end of one statement; count is null when no row count is reported.</summary>
        void Done(long? count, byte command, bool error);
        void Message(TsqlException message, bool error);
        void ProcedureDone(int status);
        void EnvChange(byte type, string newValue, string oldValue);
        void EnvChangeBinary(byte type, byte[] newValue, byte[] oldValue);
    }

    internal sealed class Scope
    {
        private static int nextId;
        public readonly int Id = System.Threading.Interlocked.Increment(ref nextId);
        private readonly Dictionary<string, Variable> variables = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, string> tableVariables = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>Temporary tables made here that end with the scope (a procedure's #tables).</summary>
        public readonly List<string> TempTables = new List<string>();
        public object ScopeIdentity;
        public TsqlException Caught;
        public int NestLevel;
        public int ProcId;
        public string ProcName;
        public bool InProcedure;
        public int? ReturnValue;
        /// <summary>In a trigger: the tables that hold T-SQL's inserted and deleted rows.</summary>
        public string TriggerInserted;
        public string TriggerDeleted;

        public Variable Declare(string name, SqlType type, object value = null)
        {
            if (variables.ContainsKey(name))
            {
                throw new TsqlException(134, 15, "The variable name '" + name + "' has already been declared. Variable names must be unique within a query batch or stored procedure.");
            }
            var v = new Variable { Name = name, Type = type, Value = value };
            variables[name] = v;
            return v;
        }

        public Variable Variable(string name)
        {
            if (variables.TryGetValue(name, out var v))
            {
                return v;
            }
            throw new TsqlException(137, 15, "Must declare the scalar variable \"" + name + "\".");
        }

        public bool HasVariable(string name) => variables.ContainsKey(name);

        public string DeclareTableVariable(string name)
        {
            if (tableVariables.ContainsKey(name))
            {
                throw new TsqlException(134, 15, "The variable name '" + name + "' has already been declared.");
            }
            string table = "#" + name + "_" + Id;
            tableVariables[name] = table;
            TempTables.Add(table);
            return table;
        }

        public string TableVariable(string name)
        {
            if (tableVariables.TryGetValue(name, out var t))
            {
                return t;
            }
            throw new TsqlException(1087, 15, "Must declare the table variable \"" + name + "\".");
        }
    }
}

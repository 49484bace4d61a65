// Stand-in for the ADO 2.x COM library (namespace ADODB): Connection, Command, Recordset, Field(s),
// Parameter(s), Error(s) and the enums the program uses, working on System.Data.SqlClient. A
// Recordset is a client-side cursor over the first result set that has columns; OLE DB connection
// strings ("Provider=SQLOLEDB;...") are turned into SqlClient ones.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace ADODB
{
    public enum CommandTypeEnum
    {
        adCmdUnspecified = -1,
        adCmdText = 1,
        adCmdTable = 2,
        adCmdStoredProc = 4,
        adCmdUnknown = 8
    }

    public enum CursorLocationEnum
    {
        adUseNone = 1,
        adUseServer = 2,
        adUseClient = 3
    }

    public enum CursorTypeEnum
    {
        adOpenUnspecified = -1,
        adOpenForwardOnly = 0,
        adOpenKeyset = 1,
        adOpenDynamic = 2,
        adOpenStatic = 3
    }

    public enum LockTypeEnum
    {
        adLockUnspecified = -1,
        adLockReadOnly = 1,
        adLockPessimistic = 2,
        adLockOptimistic = 3,
        adLockBatchOptimistic = 4
    }

    public enum ObjectStateEnum
    {
        adStateClosed = 0,
        adStateOpen = 1
    }

    public enum DataTypeEnum
    {
        adInteger = 3,
        adBSTR = 8,
        adBoolean = 11,
        adVariant = 12,
        adGUID = 72,
        adChar = 129,
        adWChar = 130,
        adDBTimeStamp = 135,
        adVarChar = 200,
        adVarWChar = 202
    }

    public enum ParameterDirectionEnum
    {
        adParamUnknown = 0,
        adParamInput = 1,
        adParamOutput = 2,
        adParamInputOutput = 3,
        adParamReturnValue = 4
    }

    public interface _Connection { }

    public interface _Recordset { }

    public class Error
    {
        public int Number { get; internal set; }
        public string Description { get; internal set; }
        public string Source { get; internal set; }
    }

    public class Errors : IEnumerable
    {
        readonly List<Error> items = new List<Error>();

        public int Count { get { return items.Count; } }

        [System.Runtime.CompilerServices.IndexerName("Default")]
        public Error this[object index] { get { return items[Convert.ToInt32(index)]; } }

        public Error Item(object index)
        {
            return this[index];
        }

        public void Clear()
        {
            items.Clear();
        }

        /// <summary>
        /// New errors are appended to those already held, unlike ADO, which clears the collection
        /// before it records the errors of a new failure.
        /// </summary>
        internal void Add(SqlException ex)
        {
            foreach (SqlError error in ex.Errors)
            {
                items.Add(new Error { Number = error.Number, Description = error.Message, Source = error.Source });
            }
            if (ex.Errors.Count == 0) items.Add(new Error { Number = ex.Number, Description = ex.Message, Source = ex.Source });
        }

        public IEnumerator GetEnumerator()
        {
            return items.GetEnumerator();
        }
    }

    public class Connection : _Connection
    {
        SqlConnection connection;
        readonly Errors errors = new Errors();

        public Connection()
        {
            ConnectionTimeout = 15;
            CommandTimeout = 30;
            CursorLocation = CursorLocationEnum.adUseServer;
            ConnectionString = "";
        }

        public string ConnectionString { get; set; }
        public int ConnectionTimeout { get; set; }
        public int CommandTimeout { get; set; }
        public CursorLocationEnum CursorLocation { get; set; }
        public Errors Errors { get { return errors; } }

        public int State
        {
            get { return connection != null && connection.State == ConnectionState.Open ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed; }
        }

        internal SqlConnection SqlConnection
        {
            get
            {
                if (connection == null || connection.State != ConnectionState.Open) throw new InvalidOperationException("对象关闭时，不允许操作。");
                return connection;
            }
        }

        internal SqlTransaction Transaction { get; private set; }

        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (!string.IsNullOrEmpty(ConnectionString)) this.ConnectionString = ConnectionString;
            SqlConnectionStringBuilder builder = ToSqlClient(this.ConnectionString);
            if (!string.IsNullOrEmpty(UserID)) builder.UserID = UserID;
            if (!string.IsNullOrEmpty(Password)) builder.Password = Password;
            if (!this.ConnectionString.ToLowerInvariant().Contains("timeout")) builder.ConnectTimeout = ConnectionTimeout;
            connection = new SqlConnection(builder.ConnectionString);
            Run(() => { connection.Open(); return 0; });
        }

        /// <summary>Keeps the keys SqlClient knows and maps the OLE DB spellings; Provider and the rest go.</summary>
        internal static SqlConnectionStringBuilder ToSqlClient(string connectionString)
        {
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            foreach (string part in (connectionString ?? "").Split(';'))
            {
                int equals = part.IndexOf('=');
                if (equals <= 0) continue;
                string key = part.Substring(0, equals).Trim();
                string value = part.Substring(equals + 1).Trim();
                switch (key.ToLowerInvariant())
                {
                    case "provider":
                    case "auto translate":
                    case "use procedure for prepare":
                    case "tag with column collation when possible":
                    case "use encryption for data":
                        continue;
                    case "server":
                        key = "Data Source";
                        break;
                    case "database":
                        key = "Initial Catalog";
                        break;
                    case "uid":
                        key = "User ID";
                        break;
                    case "pwd":
                        key = "Password";
                        break;
                }
                try
                {
                    builder[key] = value;
                }
                catch (ArgumentException)
                {
                    // An OLE DB keyword that SqlClient has no use for.
                }
            }
            return builder;
        }

        public void Close()
        {
            if (Transaction != null)
            {
                Transaction.Dispose();
                Transaction = null;
            }
            if (connection != null) connection.Close();
            connection = null;
        }

        public int BeginTrans()
        {
            Transaction = Run(() => SqlConnection.BeginTransaction());
            return 1;
        }

        public void CommitTrans()
        {
            Run(() => { Transaction.Commit(); return 0; });
            Transaction = null;
        }

        public void RollbackTrans()
        {
            Run(() => { Transaction.Rollback(); return 0; });
            Transaction = null;
        }

        public Recordset Execute(string CommandText)
        {
            object recordsAffected;
            return Execute(CommandText, out recordsAffected, -1);
        }

        public Recordset Execute(string CommandText, out object RecordsAffected, int Options = -1)
        {
            Command command = new Command();
            command.ActiveConnection = this;
            command.CommandText = CommandText;
            command.CommandType = Options == (int)CommandTypeEnum.adCmdStoredProc ? CommandTypeEnum.adCmdStoredProc : CommandTypeEnum.adCmdText;
            object parameters = Type.Missing;
            return command.Execute(out RecordsAffected, ref parameters, Options);
        }

        /// <summary>Runs a database call; a server error goes into Errors as well as being thrown, as ADO does.</summary>
        internal T Run<T>(Func<T> call)
        {
            try
            {
                return call();
            }
            catch (SqlException ex)
            {
                errors.Add(ex);
                throw;
            }
        }
    }

    public class ConnectionClass : Connection { }

    public class Parameter
    {
        public string Name { get; set; }
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; }
        public int Size { get; set; }
        public object Value { get; set; }
    }

    public class Parameters : IEnumerable
    {
        readonly List<Parameter> items = new List<Parameter>();

        public int Count { get { return items.Count; } }

        public Parameter this[object index]
        {
            get
            {
                if (index is string) return items.Find(p => string.Equals(p.Name, (string)index, StringComparison.OrdinalIgnoreCase));
                return items[Convert.ToInt32(index)];
            }
        }

        public void Append(object Object)
        {
            items.Add((Parameter)Object);
        }

        public void Delete(object Index)
        {
            items.Remove(this[Index]);
        }

        /// <summary>
        /// Empty body: no parameter information is fetched, whereas ADO's Refresh asks the provider
        /// for a stored procedure's parameters.
        /// </summary>
        public void Refresh() { }

        public IEnumerator GetEnumerator()
        {
            return items.GetEnumerator();
        }
    }

    public class Command
    {
        readonly Parameters parameters = new Parameters();

        public Command()
        {
            // Starts as text, whereas an ADO Command starts as adCmdUnknown.
            CommandType = CommandTypeEnum.adCmdText;
            // With -1, Execute uses the connection's CommandTimeout. An ADO Command starts at 30
            // seconds and does not inherit the value set on its connection.
            CommandTimeout = -1;
        }

        public Connection ActiveConnection { get; set; }
        public string CommandText { get; set; }
        public CommandTypeEnum CommandType { get; set; }
        public int CommandTimeout { get; set; }
        public Parameters Parameters { get { return parameters; } }

        public void let_ActiveConnection(object connection)
        {
            ActiveConnection = (Connection)connection;
        }

        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adVariant, ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null)
        {
            return new Parameter { Name = Name, Type = Type, Direction = Direction, Size = Size, Value = Value };
        }

        public Recordset Execute()
        {
            object recordsAffected;
            object values = System.Type.Missing;
            return Execute(out recordsAffected, ref values, -1);
        }

        public Recordset Execute(out object RecordsAffected)
        {
            object values = System.Type.Missing;
            return Execute(out RecordsAffected, ref values, -1);
        }

        public Recordset Execute(out object RecordsAffected, object Parameters, int Options = -1)
        {
            return Execute(out RecordsAffected, ref Parameters, Options);
        }

        /// <summary>
        /// Runs the command. Parameters, when given, is an array of values for the "?" markers in
        /// order; otherwise the Parameters collection supplies them. The result is an open Recordset
        /// over the first result set with columns, or a closed one when the batch returns no rows.
        /// </summary>
        public Recordset Execute(out object RecordsAffected, ref object Parameters, int Options = -1)
        {
            Connection connection = ActiveConnection;
            SqlCommand command = new SqlCommand();
            command.Connection = connection.SqlConnection;
            command.Transaction = connection.Transaction;
            command.CommandTimeout = CommandTimeout >= 0 ? CommandTimeout : connection.CommandTimeout;
            bool procedure = CommandType == CommandTypeEnum.adCmdStoredProc || Options == (int)CommandTypeEnum.adCmdStoredProc;
            command.CommandType = procedure ? System.Data.CommandType.StoredProcedure : System.Data.CommandType.Text;

            List<object> values = new List<object>();
            object[] given = Parameters as object[];
            if (given != null) values.AddRange(given);
            else if (Parameters != null && !(Parameters is System.Reflection.Missing)) values.Add(Parameters);
            else foreach (Parameter parameter in this.parameters) values.Add(parameter.Value);

            command.CommandText = procedure ? CommandText : BindMarkers(CommandText, values.Count);
            for (int i = 0; i < values.Count; i++)
            {
                string name = procedure && i < this.parameters.Count && !string.IsNullOrEmpty(this.parameters[i].Name) ? this.parameters[i].Name : "@p" + i;
                if (!name.StartsWith("@")) name = "@" + name;
                // Every value is sent as an input with an inferred type. Parameter Type, Size and
                // Direction are not used, and output or return values are never written back into
                // Parameter.Value, as ADO would do.
                command.Parameters.AddWithValue(name, values[i] ?? DBNull.Value);
            }

            Recordset result = new Recordset();
            int affected = connection.Run(() =>
            {
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    do
                    {
                        if (reader.FieldCount > 0)
                        {
                            result.Load(reader);
                            break;
                        }
                    } while (reader.NextResult());
                    while (reader.NextResult()) { }
                    return reader.RecordsAffected;
                }
            });
            RecordsAffected = affected;
            return result;
        }

        /// <summary>Turns the positional "?" markers outside string literals into @p0, @p1, ...</summary>
        static string BindMarkers(string sql, int count)
        {
            if (count == 0 || sql == null) return sql;
            System.Text.StringBuilder text = new System.Text.StringBuilder();
            bool quoted = false;
            int next = 0;
            foreach (char c in sql)
            {
                if (c == '\'') quoted = !quoted;
                if (c == '?' && !quoted && next < count) text.Append("@p").Append(next++);
                else text.Append(c);
            }
            return text.ToString();
        }
    }

    public class CommandClass : Command { }

    public class Field
    {
        readonly Recordset owner;
        readonly int ordinal;

        internal Field(Recordset owner, int ordinal)
        {
            this.owner = owner;
            this.ordinal = ordinal;
        }

        public string Name { get { return owner.Table.Columns[ordinal].ColumnName; } }

        public object Value
        {
            get { return owner.CurrentRow[ordinal]; }
            set { owner.CurrentRow[ordinal] = value ?? DBNull.Value; }
        }

        public int ActualSize
        {
            get { return Value is DBNull ? 0 : Convert.ToString(Value).Length; }
        }
    }

    public class Fields : IEnumerable
    {
        readonly Recordset owner;

        internal Fields(Recordset owner)
        {
            this.owner = owner;
        }

        public int Count { get { return owner.Table == null ? 0 : owner.Table.Columns.Count; } }

        /// <summary>A field by position or by name (names compare without case).</summary>
        [System.Runtime.CompilerServices.IndexerName("Default")]
        public Field this[object index]
        {
            get
            {
                string name = index as string;
                int ordinal = name != null ? owner.Table.Columns.IndexOf(name) : Convert.ToInt32(index);
                if (ordinal < 0 || ordinal >= Count) throw new IndexOutOfRangeException("在对应所需名称或序数的集合中，未找到项目。");
                return new Field(owner, ordinal);
            }
        }

        public Field Item(object index)
        {
            return this[index];
        }

        public IEnumerator GetEnumerator()
        {
            for (int i = 0; i < Count; i++)
            {
                yield return new Field(owner, i);
            }
        }
    }

    public class Recordset : _Recordset
    {
        int position;

        public Recordset()
        {
            CursorLocation = CursorLocationEnum.adUseServer;
            CursorType = CursorTypeEnum.adOpenForwardOnly;
            LockType = LockTypeEnum.adLockReadOnly;
        }

        internal DataTable Table { get; private set; }

        internal DataRow CurrentRow
        {
            get
            {
                if (EOF || BOF) throw new InvalidOperationException("BOF 或 EOF 中有一个是“真”，或者当前记录已被删除，所需的操作要求一个当前的记录。");
                return Table.Rows[position];
            }
        }

        public CursorLocationEnum CursorLocation { get; set; }
        public CursorTypeEnum CursorType { get; set; }
        public LockTypeEnum LockType { get; set; }
        public object ActiveConnection { get; set; }

        public int State { get { return Table == null ? (int)ObjectStateEnum.adStateClosed : (int)ObjectStateEnum.adStateOpen; } }

        public Fields Fields { get { return new Fields(this); } }

        public Field this[object index] { get { return Fields[index]; } }

        /// <summary>
        /// An open recordset always reports its real row count here, even for a forward-only server
        /// cursor, where ADO gives -1.
        /// </summary>
        public int RecordCount { get { return Table == null ? -1 : Table.Rows.Count; } }

        public bool EOF { get { return Table == null || position >= Table.Rows.Count; } }

        public bool BOF { get { return Table == null || position < 0 || Table.Rows.Count == 0; } }

        public int AbsolutePosition
        {
            get { return position + 1; }
            set { position = value - 1; }
        }

        internal void Load(SqlDataReader reader)
        {
            DataTable table = new DataTable();
            for (int i = 0; i < reader.FieldCount; i++)
            {
                string name = reader.GetName(i);
                string unique = name;
                // A repeated column name gets a number appended, so two columns named Code become
                // Code and Code1. ADO keeps both names as they are.
                for (int n = 1; table.Columns.Contains(unique); n++) unique = name + n;
                table.Columns.Add(unique, typeof(object));
            }
            object[] values = new object[reader.FieldCount];
            while (reader.Read())
            {
                reader.GetValues(values);
                // ADO gives a uniqueidentifier as the text "{XXXXXXXX-XXXX-...}", not as a Guid.
                for (int i = 0; i < values.Length; i++)
                {
                    if (values[i] is Guid) values[i] = ((Guid)values[i]).ToString("B").ToUpperInvariant();
                }
                table.Rows.Add(values);
            }
            Table = table;
            position = 0;
        }

        /// <summary>Opens the rows of a query (Source) on an open Connection (given, or the ActiveConnection set before).</summary>
        public void Open(object Source, object ActiveConnection = null, CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified, LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (CursorType != CursorTypeEnum.adOpenUnspecified) this.CursorType = CursorType;
            if (LockType != LockTypeEnum.adLockUnspecified) this.LockType = LockType;
            object affected;
            Connection connection = ActiveConnection as Connection ?? (Connection)this.ActiveConnection;
            Recordset rows = connection.Execute(Convert.ToString(Source), out affected, Options);
            Table = rows.Table ?? new DataTable();
            position = 0;
        }

        public void Close()
        {
            if (Table == null) throw new InvalidOperationException("对象关闭时，不允许操作。");
            Table = null;
        }

        public void MoveFirst() { position = 0; }

        public void MoveLast() { position = Table.Rows.Count - 1; }

        public void MoveNext()
        {
            if (EOF) throw new InvalidOperationException("BOF 或 EOF 中有一个是“真”，或者当前记录已被删除，所需的操作要求一个当前的记录。");
            position++;
        }

        /// <summary>
        /// There is no BOF check, unlike ADO, which raises an error when MovePrevious is called
        /// with BOF already true.
        /// </summary>
        public void MovePrevious() { position--; }

        public void Move(int NumRecords, object Start = null)
        {
            // Start is ignored, so the move always counts from the current row. ADO counts from
            // the bookmark given in Start.
            position += NumRecords;
        }
    }

    public class RecordsetClass : Recordset { }
}

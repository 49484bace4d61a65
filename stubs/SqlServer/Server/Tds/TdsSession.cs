// SQL Server stand-in: one client connection: pre-login, login, and then SQL batches, RPCs,
// transaction manager requests and bulk loads, each answered with TDS 7.4 tokens.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net.Sockets;
using System.Text;
using SqlServerStandIn.Engine;

namespace SqlServerStandIn.Tds
{
    internal sealed class TdsSession : IReply
    {
        private static int nextSpid = 50;
        private readonly Server server;
        private readonly TcpClient client;
        private readonly TdsChannel channel;
        private readonly TdsWriter w;
        private readonly int spid = System.Threading.Interlocked.Increment(ref nextSpid);
        private Session session;
        private string loginDatabase;
        private bool inRpc;
        private bool pendingDone;
        private ushort pendingStatus;
        private ushort pendingCommand;
        private long pendingCount;
        private bool errors;
        private readonly Dictionary<int, (string statement, string parameters)> prepared = new Dictionary<int, (string, string)>();
        private int nextHandle;

        public TdsSession(Server server, TcpClient client)
        {
            this.server = server;
            this.client = client;
            channel = new TdsChannel(client.GetStream());
            w = new TdsWriter(channel);
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    var message = channel.Read();
                    if (message == null)
                    {
                        break;
                    }
                    if (!Handle(message))
                    {
                        break;
                    }
                }
            }
            catch (Exception e) when (e is System.IO.IOException || e is SocketException || e is ObjectDisposedException)
            {
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("[" + spid + "] " + e);
            }
            finally
            {
                session?.Dispose();
                client.Dispose();
            }
        }

        private bool Handle(TdsMessage message)
        {
            switch (message.Type)
            {
                case PacketType.PreLogin:
                    PreLogin();
                    return true;
                case PacketType.Login7:
                    return Login(message.Data);
                case PacketType.Attention:
                    // An attention is answered with its DONE only after the request read before it
                    // has finished, because Run handles one message at a time, so nothing is
                    // cancelled; SQL Server stops the running request when an attention arrives.
                    w.DoneToken(0xFD, Done.Attention, 0, 0);
                    w.End();
                    return true;
            }
            if (session == null)
            {
                return false;
            }
            errors = false;
            session.Reply = this;
            System.Threading.Monitor.Enter(session.Busy);
            try
            {
                if (message.ResetConnection)
                {
                    session.Reset(loginDatabase);
                    w.EnvChangeBinary(18, null, null);
                }
                switch (message.Type)
                {
                    case PacketType.SqlBatch:
                        {
                            var r = new TdsReader(message.Data);
                            r.AllHeaders();
                            string sql = Encoding.Unicode.GetString(message.Data, r.Position, message.Data.Length - r.Position);
                            inRpc = false;
                            session.ExecuteBatch(sql);
                            FinishBatch();
                            break;
                        }
                    case PacketType.Rpc:
                        Rpc(message.Data);
                        break;
                    case PacketType.TransactionManager:
                        TransactionManager(message.Data);
                        break;
                    case PacketType.BulkLoad:
                        BulkLoad(message.Data);
                        break;
                    default:
                        Fail(new TsqlException(4002, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect: packet type " + message.Type + "."));
                        break;
                }
            }
            catch (Exception e) when (!(e is System.IO.IOException) && !(e is SocketException))
            {
                Console.Error.WriteLine("[" + spid + "] " + e);
                pendingDone = false;
                Fail(e as TsqlException ?? new TsqlException(50000, 16, "SQL Server stand-in: " + e.Message));
                if (!session.Pg.State.HasFlag(System.Data.ConnectionState.Open))
                {
                    return false;
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(session.Busy);
            }
            return true;
        }

        private void Fail(TsqlException e)
        {
            FlushPending(true);
            ((IReply)this).Message(e, true);
            w.DoneToken(0xFD, Done.Error, 0, 0);
            w.End();
        }

        // ------------------------------------------------------------ login

        private void PreLogin()
        {
            // The ENCRYPTION option sent here says encryption is not supported, so no TLS
            // handshake follows and the login arrives in clear text, and the MARS option is off;
            // SQL Server normally offers encryption during pre-login.
            var options = new List<(byte token, byte[] data)>
            {
                (0, new byte[] { 11, 0, 0x1B, 0x59, 0, 0 }),
                (1, new byte[] { 2 }),
                (2, new byte[] { 0 }),
                (3, Array.Empty<byte>()),
                (4, new byte[] { 0 }),
            };
            int offset = options.Count * 5 + 1;
            foreach (var (token, data) in options)
            {
                w.Byte(token);
                w.Byte((byte)(offset >> 8));
                w.Byte((byte)offset);
                w.Byte((byte)(data.Length >> 8));
                w.Byte((byte)data.Length);
                offset += data.Length;
            }
            w.Byte(0xFF);
            foreach (var (_, data) in options)
            {
                w.Bytes(data);
            }
            w.End();
        }

        private static string Field(byte[] d, int at)
        {
            int offset = BitConverter.ToUInt16(d, at);
            int length = BitConverter.ToUInt16(d, at + 2);
            return Encoding.Unicode.GetString(d, offset, length * 2);
        }

        private bool Login(byte[] d)
        {
            int packetSize = BitConverter.ToInt32(d, 8);
            byte optionFlags2 = d[25];
            string host = Field(d, 36);
            string user = Field(d, 40);
            int pwOffset = BitConverter.ToUInt16(d, 44);
            int pwLength = BitConverter.ToUInt16(d, 46);
            var pw = new byte[pwLength * 2];
            for (int i = 0; i < pw.Length; i++)
            {
                byte b = (byte)(d[pwOffset + i] ^ 0xA5);
                pw[i] = (byte)((b << 4) | (b >> 4));
            }
            string password = Encoding.Unicode.GetString(pw);
            string app = Field(d, 48);
            string database = Field(d, 68);
            if ((optionFlags2 & 0x80) != 0)
            {
                return LoginFailed(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.");
            }
            string defaultDatabase;
            if (!server.CheckLogin(user, password, out defaultDatabase))
            {
                return LoginFailed(18456, "Login failed for user '" + user + "'.");
            }
            if (string.IsNullOrEmpty(database))
            {
                database = defaultDatabase ?? "master";
            }
            if (server.Schema(database) == null)
            {
                ((IReply)this).Message(new TsqlException(4060, 11, "Cannot open database \"" + database + "\" requested by the login. The login failed."), true);
                return LoginFailed(18456, "Login failed for user '" + user + "'.");
            }
            session = new Session(server, spid, user, database) { HostName = host, AppName = app };
            loginDatabase = session.Database;
            if (packetSize >= 512 && packetSize <= 32767)
            {
                channel.PacketSize = packetSize;
            }
            w.EnvChange(1, session.Database, "master");
            ((IReply)this).Message(new TsqlException(5701, 0, "Changed database context to '" + session.Database + "'."), false);
            // The collation and the us_english language are fixed for every login, whatever the
            // client or the database asks for; SQL Server reports the database's collation and the
            // requested or default language of the login.
            w.EnvChangeBinary(7, TdsWriter.Collation, null);
            w.EnvChange(2, "us_english", "");
            ((IReply)this).Message(new TsqlException(5703, 0, "Changed language setting to us_english."), false);
            w.LoginAck("Microsoft SQL Server", 11, 0, 7001);
            string size = channel.PacketSize.ToString(CultureInfo.InvariantCulture);
            w.EnvChange(4, size, size);
            w.DoneToken(0xFD, Done.Final, 0, 0);
            w.End();
            return true;
        }

        private bool LoginFailed(int number, string text)
        {
            ((IReply)this).Message(new TsqlException(number, 14, text), true);
            w.DoneToken(0xFD, Done.Error, 0, 0);
            w.End();
            return false;
        }

        // ------------------------------------------------------------ replies

        private void FlushPending(bool more)
        {
            if (pendingDone)
            {
                pendingDone = false;
                w.DoneToken(0xFD, (ushort)(pendingStatus | (more ? Done.More : 0)), pendingCommand, pendingCount);
            }
        }

        private void FinishBatch()
        {
            if (pendingDone)
            {
                FlushPending(false);
            }
            else
            {
                w.DoneToken(0xFD, errors ? Done.Error : Done.Final, 0, 0);
            }
            w.End();
        }

        void IReply.Columns(List<ResultColumn> columns)
        {
            FlushPending(true);
            current = columns;
            w.ColumnMetadata(columns);
        }

        private List<ResultColumn> current;

        void IReply.Row(object[] values)
        {
            w.Row(current, values);
            w.FlushFull();
        }

        void IReply.Done(long? count, byte command, bool error)
        {
            FlushPending(true);
            errors |= error;
            ushort status = 0;
            if (count.HasValue && !session.NoCount)
            {
                status |= Done.Count;
            }
            if (error)
            {
                status |= Done.Error;
            }
            if (inRpc || session.Depth > 0)
            {
                w.DoneToken(0xFF, (ushort)(status | Done.More), command, count ?? 0);
                return;
            }
            pendingDone = true;
            pendingStatus = status;
            pendingCommand = command;
            pendingCount = count ?? 0;
        }

        void IReply.Message(TsqlException m, bool error)
        {
            FlushPending(true);
            errors |= error;
            w.Message(error, m.Number, m.State, m.Severity, m.Message, server.Name, m.Procedure ?? "", Math.Max(m.Line, error ? 1 : 0));
        }

        void IReply.ProcedureDone(int status)
        {
            FlushPending(true);
            w.ReturnStatus(status);
            w.DoneToken(0xFE, Done.More, 0xE0, 0);
        }

        void IReply.EnvChange(byte type, string newValue, string oldValue)
        {
            FlushPending(true);
            w.EnvChange(type, newValue, oldValue);
        }

        void IReply.EnvChangeBinary(byte type, byte[] newValue, byte[] oldValue)
        {
            FlushPending(true);
            w.EnvChangeBinary(type, newValue, oldValue);
        }

        // ------------------------------------------------------------ RPC

        private sealed class RpcParameter
        {
            public string Name;
            public bool Output;
            public WireType Type;
            public object Value;
        }

        private void Rpc(byte[] data)
        {
            var r = new TdsReader(data);
            r.AllHeaders();
            inRpc = true;
            try
            {
                while (!r.AtEnd)
                {
                    string name = null;
                    int procId = 0;
                    int length = r.UShort();
                    if (length == 0xFFFF)
                    {
                        procId = r.UShort();
                    }
                    else
                    {
                        name = r.Unicode(length);
                    }
                    r.UShort();
                    var parameters = new List<RpcParameter>();
                    while (!r.AtEnd && r.Peek() != 0xFF && r.Peek() != 0x80 && r.Peek() != 0xFE)
                    {
                        var p = new RpcParameter { Name = r.BVarChar() };
                        byte flags = r.Byte();
                        p.Output = (flags & 0x01) != 0;
                        p.Type = r.TypeInfo();
                        p.Value = r.Value(p.Type);
                        parameters.Add(p);
                    }
                    bool last = r.AtEnd;
                    if (!last)
                    {
                        r.Byte();
                        last = r.AtEnd;
                    }
                    CallRpc(name, procId, parameters, last);
                }
            }
            finally
            {
                inRpc = false;
            }
            w.End();
        }

        private void CallRpc(string name, int procId, List<RpcParameter> parameters, bool last)
        {
            errors = false;
            var args = new List<Argument>();
            foreach (var p in parameters)
            {
                args.Add(new Argument
                {
                    Name = string.IsNullOrEmpty(p.Name) ? null : p.Name,
                    Value = p.Value,
                    Type = p.Type.SqlType,
                    Output = p.Output,
                });
            }
            int status = 0;
            var scope = new Scope();
            try
            {
                // Only the procedure ids for sp_executesql (10), sp_prepare (11), sp_execute (12),
                // sp_prepexec (13) and sp_unprepare (15) are handled here; the cursor procedures
                // and sp_prepexecrpc get a not-supported error, while SQL Server runs them.
                switch (procId)
                {
                    case 0:
                        if (string.Equals(name, "sp_executesql", StringComparison.OrdinalIgnoreCase) || name.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase))
                        {
                            goto case 10;
                        }
                        status = session.CallProcedure(Session.ParseName(name), args, scope, true);
                        break;
                    case 10:
                        session.ExecuteSql(Text(args, 0), args.Count > 1 ? Text(args, 1) : null, args.GetRange(Math.Min(2, args.Count), Math.Max(0, args.Count - 2)), scope);
                        break;
                    case 11:
                        args[0].OutValue = Prepare(Text(args, 2), Text(args, 1));
                        args[0].OutType = SqlType.Int;
                        break;
                    case 12:
                        {
                            var (statement, declarations) = prepared[Convert.ToInt32(args[0].Value, CultureInfo.InvariantCulture)];
                            session.ExecuteSql(statement, declarations, args.GetRange(1, args.Count - 1), scope);
                            break;
                        }
                    case 13:
                        args[0].OutValue = Prepare(Text(args, 2), Text(args, 1));
                        args[0].OutType = SqlType.Int;
                        session.ExecuteSql(Text(args, 2), Text(args, 1), args.GetRange(3, args.Count - 3), scope);
                        break;
                    case 15:
                        prepared.Remove(Convert.ToInt32(args[0].Value, CultureInfo.InvariantCulture));
                        break;
                    default:
                        throw TsqlException.NotSupported("the RPC procedure id " + procId);
                }
            }
            catch (TsqlException e)
            {
                ((IReply)this).Message(e, e.Severity > 10);
            }
            catch (BatchAbort)
            {
            }
            w.ReturnStatus(status);
            for (int i = 0; i < parameters.Count; i++)
            {
                if (!parameters[i].Output)
                {
                    continue;
                }
                var type = ReturnType(args[i].OutType, parameters[i].Type.SqlType);
                object value = args[i].OutValue;
                if (args[i].OutType == null && value == null && procId == 0)
                {
                    value = null;
                }
                w.ReturnValue((ushort)i, parameters[i].Name, type, value);
            }
            w.DoneToken(0xFE, (ushort)((last ? 0 : Done.More) | (errors ? Done.Error : 0)), 0xE0, 0);
        }

        private static SqlType ReturnType(SqlType declared, SqlType wire)
        {
            var t = declared ?? wire;
            if (t.IsString)
            {
                return t.Length < 0 || t.Length > 4000 || t.Kind == SqlTypeKind.Text || t.Kind == SqlTypeKind.NText ? SqlType.NVarCharMax : SqlType.NVarChar4000;
            }
            if (t.IsBinary)
            {
                return SqlType.VarBinaryMax;
            }
            return t;
        }

        private static string Text(List<Argument> args, int index)
        {
            return index < args.Count ? Convert.ToString(args[index].Value, CultureInfo.InvariantCulture) : null;
        }

        private int Prepare(string statement, string parameters)
        {
            int handle = ++nextHandle;
            prepared[handle] = (statement, parameters);
            return handle;
        }

        // ------------------------------------------------------------ transactions

        private void TransactionManager(byte[] data)
        {
            var r = new TdsReader(data);
            r.AllHeaders();
            int request = r.UShort();
            try
            {
                switch (request)
                {
                    case 5:
                        Isolation(r.Byte());
                        // The transaction name in a begin request is read and dropped, so the new
                        // transaction is always unnamed, unlike SQL Server, which keeps the given
                        // name.
                        TransactionName(r);
                        session.BeginTransaction(null);
                        break;
                    case 7:
                    case 8:
                        {
                            string name = TransactionName(r);
                            byte flags = r.AtEnd ? (byte)0 : r.Byte();
                            if (request == 7)
                            {
                                session.CommitTransaction();
                            }
                            else
                            {
                                session.RollbackTransaction(string.IsNullOrEmpty(name) ? null : name);
                            }
                            if ((flags & 0x01) != 0)
                            {
                                Isolation(r.Byte());
                                TransactionName(r);
                                session.BeginTransaction(null);
                            }
                            break;
                        }
                    case 9:
                        session.SaveTransaction(TransactionName(r));
                        break;
                    default:
                        // Requests other than begin, commit, rollback and save, such as the
                        // distributed transaction requests, are refused here as not supported.
                        throw TsqlException.NotSupported("the transaction manager request " + request);
                }
                w.DoneToken(0xFD, Done.Final, 0, 0);
            }
            catch (TsqlException e)
            {
                ((IReply)this).Message(e, true);
                w.DoneToken(0xFD, Done.Error, 0, 0);
            }
            w.End();
        }

        /// <summary>A transaction name in a transaction manager request: its length byte counts bytes, not characters.</summary>
        private static string TransactionName(TdsReader r)
        {
            return r.AtEnd ? "" : r.Unicode(r.Byte() / 2);
        }

        /// <summary>
        /// Level 5 (snapshot) is run as REPEATABLE READ and levels 1 and 2 (read uncommitted, read
        /// committed) clear the setting, where SQL Server would use snapshot, read uncommitted and
        /// read committed isolation.
        /// </summary>
        private void Isolation(byte level)
        {
            switch (level)
            {
                case 3:
                case 5: session.IsolationLevel = "REPEATABLE READ"; break;
                case 4: session.IsolationLevel = "SERIALIZABLE"; break;
                case 0: break;
                default: session.IsolationLevel = null; break;
            }
        }

        // ------------------------------------------------------------ bulk load

        private void BulkLoad(byte[] data)
        {
            var r = new TdsReader(data);
            var names = new List<string>();
            var wires = new List<WireType>();
            var rows = new List<object[]>();
            while (!r.AtEnd)
            {
                byte token = r.Byte();
                if (token == 0x81)
                {
                    int count = r.UShort();
                    for (int i = 0; i < count; i++)
                    {
                        r.UInt();
                        r.UShort();
                        var type = r.TypeInfo();
                        if (type.Token == 0x23 || type.Token == 0x63 || type.Token == 0x22)
                        {
                            int parts = r.Byte();
                            for (int p = 0; p < parts; p++)
                            {
                                r.UsVarChar();
                            }
                        }
                        wires.Add(type);
                        names.Add(r.BVarChar());
                    }
                }
                else if (token == 0xD1)
                {
                    var row = new object[wires.Count];
                    for (int i = 0; i < wires.Count; i++)
                    {
                        row[i] = r.Value(wires[i]);
                    }
                    rows.Add(row);
                }
                else
                {
                    break;
                }
            }
            try
            {
                int n = session.BulkLoad(names, wires.ConvertAll(x => x.SqlType), rows);
                FlushPending(true);
                w.DoneToken(0xFD, Done.Count, 0, n);
            }
            catch (TsqlException e)
            {
                ((IReply)this).Message(e, true);
                w.DoneToken(0xFD, Done.Error, 0, 0);
            }
            w.End();
        }
    }
}

// SQL Server stand-in: the system procedures the program and SqlClient call, DBCC, BACKUP and
// RESTORE, logins, and bulk loads (INSERT BULK and the rows that follow it).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    internal sealed partial class Session
    {
        private static object Arg(List<Argument> args, int index, string name)
        {
            var named = args.FirstOrDefault(a => a.Name != null && string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase));
            if (named != null)
            {
                return named.Value;
            }
            return index < args.Count && args[index].Name == null ? args[index].Value : null;
        }

        private static string ArgText(List<Argument> args, int index, string name)
        {
            object v = Arg(args, index, name);
            return v == null ? null : Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        /// <summary>Sends rows made here as one result set.</summary>
        private void SendRows(List<ResultColumn> columns, List<object[]> rows)
        {
            Reply.Columns(columns);
            foreach (var row in rows)
            {
                Reply.Row(row);
            }
            Reply.Done(rows.Count, 0xC1, false);
        }

        private static ResultColumn Col(string name, SqlType type) => new ResultColumn { Name = name, Type = type };

        private bool SystemProcedure(string name, List<Argument> args, Scope scope, out int status)
        {
            status = 0;
            switch (name.ToLowerInvariant())
            {
                case "sp_executesql":
                    ExecuteSql(ArgText(args, 0, "@stmt") ?? "", ArgText(args, 1, "@params"), args.Skip(2).ToList(), scope);
                    return true;
                case "sp_procedure_params_100_managed":
                case "sp_procedure_params_managed":
                    ProcedureParameters(ArgText(args, 0, "@procedure_name"));
                    return true;
                case "sp_tablecollations_100":
                case "sp_tablecollations_90":
                case "sp_tablecollations":
                    TableCollations(ArgText(args, 0, "@object"), scope);
                    return true;
                case "sp_configure":
                    {
                        string option = ArgText(args, 0, "@configname");
                        object value = Arg(args, 1, "@configvalue");
                        if (option != null && value != null)
                        {
                            PgNonQuery("INSERT INTO tds.configuration (name, value) VALUES ($1, $2) ON CONFLICT (name) DO UPDATE SET value = excluded.value", option, Convert.ToInt32(value, CultureInfo.InvariantCulture));
                            Reply.Message(new TsqlException(15457, 0, "Configuration option '" + option + "' changed. Run the RECONFIGURE statement to install."), false);
                        }
                        return true;
                    }
                case "sp_dboption":
                    {
                        string db = ArgText(args, 0, "@dbname");
                        string option = (ArgText(args, 1, "@optname") ?? "").ToLowerInvariant();
                        bool on = string.Equals(ArgText(args, 2, "@optvalue"), "true", StringComparison.OrdinalIgnoreCase) || ArgText(args, 2, "@optvalue") == "on";
                        if (option == "single user")
                        {
                            PgNonQuery("UPDATE tds.databases SET user_access = $1 WHERE name = $2", on ? "SINGLE_USER" : "MULTI_USER", db);
                        }
                        else if (option == "dbo use only")
                        {
                            PgNonQuery("UPDATE tds.databases SET user_access = $1 WHERE name = $2", on ? "RESTRICTED_USER" : "MULTI_USER", db);
                        }
                        else if (option == "offline")
                        {
                            PgNonQuery("UPDATE tds.databases SET state = $1 WHERE name = $2", on ? "OFFLINE" : "ONLINE", db);
                        }
                        return true;
                    }
                case "sp_rename":
                    Rename(ArgText(args, 0, "@objname"), ArgText(args, 1, "@newname"), ArgText(args, 2, "@objtype"), scope);
                    return true;
                case "sp_helptext":
                    {
                        string obj = ArgText(args, 0, "@objname");
                        var parts = SplitName(obj);
                        var module = FindModule(DatabaseSchema(parts.Count >= 3 && parts[0] != "" ? parts[0] : Database), parts.Last());
                        if (module == null)
                        {
                            throw new TsqlException(15009, 16, "The object '" + obj + "' does not exist in database '" + Database + "' or is invalid for this operation.");
                        }
                        var rows = module.Definition.Split('\n').Select(l => new object[] { l + "\n" }).ToList();
                        SendRows(new List<ResultColumn> { Col("Text", new SqlType(SqlTypeKind.NVarChar, 255)) }, rows);
                        return true;
                    }
                case "sp_databases":
                    {
                        var rows = new List<object[]>();
                        Run("SELECT name::text FROM tds.databases ORDER BY name", new List<Npgsql.NpgsqlParameter>(), r =>
                        {
                            while (r.Read())
                            {
                                rows.Add(new object[] { r.GetString(0), 0, null });
                            }
                        });
                        SendRows(new List<ResultColumn> { Col("DATABASE_NAME", new SqlType(SqlTypeKind.SysName, 128)), Col("DATABASE_SIZE", SqlType.Int), Col("REMARKS", new SqlType(SqlTypeKind.VarChar, 254)) }, rows);
                        return true;
                    }
                case "sp_addlogin":
                    AddLogin(ArgText(args, 0, "@loginame"), ArgText(args, 1, "@passwd"), ArgText(args, 2, "@defdb"));
                    return true;
                case "sp_grantlogin":
                    AddLogin(ArgText(args, 0, "@loginame"), null, null);
                    return true;
                case "sp_droplogin":
                case "sp_revokelogin":
                    PgNonQuery("DELETE FROM tds.logins WHERE name = $1", ArgText(args, 0, "@loginame") ?? "");
                    return true;
                case "sp_password":
                    PgNonQuery("UPDATE tds.logins SET password = $1 WHERE name = $2", Hash(ArgText(args, 1, "@new")), ArgText(args, 2, "@loginame") ?? UserName);
                    return true;
                case "sp_defaultdb":
                    PgNonQuery("UPDATE tds.logins SET default_database = $1 WHERE name = $2", ArgText(args, 1, "@defdb"), ArgText(args, 0, "@loginame") ?? "");
                    return true;
                case "sp_grantdbaccess":
                case "sp_adduser":
                    PgNonQuery("INSERT INTO tds.users (db, name, login) VALUES ($1, $2, $3) ON CONFLICT (db, name) DO NOTHING",
                        Database, ArgText(args, 1, "@name_in_db") ?? ArgText(args, 0, "@loginame"), ArgText(args, 0, "@loginame"));
                    return true;
                case "sp_revokedbaccess":
                case "sp_dropuser":
                    PgNonQuery("DELETE FROM tds.users WHERE db = $1 AND name = $2", Database, ArgText(args, 0, "@name_in_db") ?? "");
                    return true;
                case "sp_addrolemember":
                    PgNonQuery("UPDATE tds.users SET roles = array_append(array_remove(roles, $1), $1) WHERE db = $2 AND name = $3",
                        ArgText(args, 0, "@rolename"), Database, ArgText(args, 1, "@membername"));
                    return true;
                case "sp_droprolemember":
                    PgNonQuery("UPDATE tds.users SET roles = array_remove(roles, $1) WHERE db = $2 AND name = $3",
                        ArgText(args, 0, "@rolename"), Database, ArgText(args, 1, "@membername"));
                    return true;
                case "sp_addsrvrolemember":
                case "sp_changedbowner":
                    return true;
                case "sp_addextendedproperty":
                case "sp_updateextendedproperty":
                case "sp_dropextendedproperty":
                    // Descriptions of objects (MS_Description): the stand-in keeps none.
                    return true;
                case "sp_attach_db":
                case "sp_attach_single_file_db":
                case "sp_detach_db":
                    throw new TsqlException(5120, 16, "Unable to open the physical file: the SQL Server stand-in keeps its databases in PostgreSQL and cannot attach or detach database files.");
                case "xp_cmdshell":
                    throw new TsqlException(15281, 16, "The SQL Server stand-in runs no operating system commands (xp_cmdshell).");
                case "sp_reset_connection":
                    Reset(Database);
                    return true;
                default:
                    return false;
            }
        }

        // ------------------------------------------------------------ what SqlClient asks

        /// <summary>SqlCommandBuilder.DeriveParameters: a procedure's parameters as SqlClient reads them.</summary>
        private void ProcedureParameters(string procedure)
        {
            var parts = SplitName(procedure ?? "");
            string name = parts.Last();
            var module = FindModule(DatabaseSchema(Database), name);
            var columns = new List<ResultColumn>
            {
                Col("PROCEDURE_CATALOG", new SqlType(SqlTypeKind.SysName, 128)),
                Col("PROCEDURE_SCHEMA", new SqlType(SqlTypeKind.SysName, 128)),
                Col("PROCEDURE_NAME", new SqlType(SqlTypeKind.NVarChar, 134)),
                Col("PARAMETER_NAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("ORDINAL_POSITION", SqlType.SmallInt),
                Col("PARAMETER_TYPE", SqlType.SmallInt),
                Col("PARAMETER_HASDEFAULT", SqlType.Bit),
                Col("PARAMETER_DEFAULT", new SqlType(SqlTypeKind.NVarChar, 255)),
                Col("IS_NULLABLE", SqlType.Bit),
                Col("DATA_TYPE", SqlType.SmallInt),
                Col("CHARACTER_MAXIMUM_LENGTH", SqlType.Int),
                Col("CHARACTER_OCTET_LENGTH", SqlType.Int),
                Col("NUMERIC_PRECISION", SqlType.SmallInt),
                Col("NUMERIC_SCALE", SqlType.SmallInt),
                Col("DESCRIPTION", new SqlType(SqlTypeKind.NVarChar, 1)),
                Col("TYPE_CATALOG_NAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("TYPE_SCHEMA_NAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("TYPE_NAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("XML_CATALOGNAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("XML_SCHEMANAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("XML_SCHEMACOLLECTIONNAME", new SqlType(SqlTypeKind.SysName, 128)),
                Col("SS_DATETIME_PRECISION", SqlType.Int),
                Col("MANAGED_DATA_TYPE", SqlType.SmallInt),
            };
            var rows = new List<object[]>();
            if (module != null && module.Statement is ProcedureStatementBodyBase body)
            {
                rows.Add(ParameterRow(module.Name, "@RETURN_VALUE", 0, 4, SqlType.Int));
                for (int i = 0; i < body.Parameters.Count; i++)
                {
                    var p = (ProcedureParameter)body.Parameters[i];
                    rows.Add(ParameterRow(module.Name, p.VariableName.Value, i + 1, p.Modifier == ParameterModifier.Output ? 2 : 1, Translator.TypeOf(p.DataType)));
                }
            }
            SendRows(columns, rows);
        }

        private object[] ParameterRow(string procedure, string name, int ordinal, int direction, SqlType t)
        {
            short managed;
            switch (t.Kind)
            {
                case SqlTypeKind.BigInt: managed = 0; break;
                case SqlTypeKind.Binary: managed = 1; break;
                case SqlTypeKind.Bit: managed = 2; break;
                case SqlTypeKind.Char: managed = 3; break;
                case SqlTypeKind.DateTime: managed = 4; break;
                case SqlTypeKind.Decimal: managed = 5; break;
                case SqlTypeKind.Float: managed = 6; break;
                case SqlTypeKind.Image: managed = 7; break;
                case SqlTypeKind.Int: managed = 8; break;
                case SqlTypeKind.Money: managed = 9; break;
                case SqlTypeKind.NChar: managed = 10; break;
                case SqlTypeKind.NText: managed = 11; break;
                case SqlTypeKind.Real: managed = 13; break;
                case SqlTypeKind.UniqueIdentifier: managed = 14; break;
                case SqlTypeKind.SmallDateTime: managed = 15; break;
                case SqlTypeKind.SmallInt: managed = 16; break;
                case SqlTypeKind.SmallMoney: managed = 17; break;
                case SqlTypeKind.Text: managed = 18; break;
                case SqlTypeKind.Timestamp: managed = 19; break;
                case SqlTypeKind.TinyInt: managed = 20; break;
                case SqlTypeKind.VarBinary: managed = 21; break;
                case SqlTypeKind.VarChar: managed = 22; break;
                case SqlTypeKind.SqlVariant: managed = 23; break;
                case SqlTypeKind.Xml: managed = 25; break;
                case SqlTypeKind.Date: managed = 31; break;
                case SqlTypeKind.Time: managed = 32; break;
                case SqlTypeKind.DateTime2: managed = 33; break;
                case SqlTypeKind.DateTimeOffset: managed = 34; break;
                default: managed = 12; break;
            }
            object length = null;
            if (t.IsString || t.IsBinary)
            {
                length = t.Kind == SqlTypeKind.Text || t.Kind == SqlTypeKind.NText || t.Kind == SqlTypeKind.Image ? 1073741823 : t.Length < 0 ? 0 : t.Length;
            }
            object precision = t.Kind == SqlTypeKind.Decimal ? (short)t.Precision : t.Kind == SqlTypeKind.Int ? (short)10 : (object)null;
            object scale = t.Kind == SqlTypeKind.Decimal ? (short)t.Scale : t.Kind == SqlTypeKind.Int ? (short)0 : (object)null;
            object datetimePrecision = t.Kind == SqlTypeKind.Time || t.Kind == SqlTypeKind.DateTime2 || t.Kind == SqlTypeKind.DateTimeOffset ? 7 : (object)null;
            string typeName = t.ToString();
            int paren = typeName.IndexOf('(');
            if (paren > 0)
            {
                typeName = typeName.Substring(0, paren);
            }
            return new object[]
            {
                Database, "dbo", procedure + ";1", name, (short)ordinal, (short)direction, false, null, true, (short)0,
                length, length, precision, scale, null, Database, "dbo", typeName, null, null, null, datetimePrecision, managed,
            };
        }

        /// <summary>SqlBulkCopy asks the collation of each column of the target table.</summary>
        private void TableCollations(string objectName, Scope scope)
        {
            var parts = SplitName(objectName ?? "");
            var name = new SchemaObjectName();
            foreach (var p in parts)
            {
                name.Identifiers.Add(new Identifier { Value = p });
            }
            string table = new Translator(this, scope).ObjectName(name);
            var info = Catalog.Table(table);
            var rows = new List<object[]>();
            if (info != null)
            {
                foreach (var c in info.Columns)
                {
                    bool text = c.Type.IsString;
                    rows.Add(new object[] { c.Attnum, c.Name, text ? Tds.TdsWriter.Collation : null, text ? "Chinese_PRC_CI_AS" : null });
                }
            }
            SendRows(new List<ResultColumn>
            {
                Col("colid", SqlType.Int),
                Col("name", new SqlType(SqlTypeKind.SysName, 128)),
                Col("tds_collation", new SqlType(SqlTypeKind.Binary, 5)),
                Col("collation", new SqlType(SqlTypeKind.SysName, 128)),
            }, rows);
        }

        // ------------------------------------------------------------ renames

        private void Rename(string objectName, string newName, string kind, Scope scope)
        {
            var parts = SplitName(objectName ?? "");
            kind = (kind ?? "").ToUpperInvariant();
            var t = new Translator(this, scope);
            if (kind == "COLUMN" || kind == "INDEX")
            {
                var tableName = ParseName(string.Join(".", parts.Take(parts.Count - 1).Select(p => "[" + p + "]")));
                string table = t.ObjectName(tableName);
                var info = Catalog.Table(table) ?? throw new TsqlException(15248, 11, "Either the parameter @objname is ambiguous or the claimed @objtype (" + kind + ") is wrong.");
                if (kind == "COLUMN")
                {
                    var column = info.Column(parts.Last()) ?? throw new TsqlException(15248, 11, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.");
                    Atomic(new List<string>
                    {
                        "ALTER TABLE " + table + " RENAME COLUMN " + Catalog.Quote(column.PgName) + " TO " + Translator.Id(newName),
                        "COMMENT ON COLUMN " + table + "." + Translator.Id(newName) + " IS " + Comment(newName, column.Type),
                    });
                }
                else
                {
                    string schema = Catalog.Quote(SchemaOf(tableName));
                    Atomic(new List<string>
                    {
                        "ALTER INDEX " + schema + "." + Catalog.Quote(IndexName(tableName.BaseIdentifier.Value, parts.Last())) + " RENAME TO " + Catalog.Quote(IndexName(tableName.BaseIdentifier.Value, newName)),
                        "COMMENT ON INDEX " + schema + "." + Catalog.Quote(IndexName(tableName.BaseIdentifier.Value, newName)) + " IS " + Translator.Literal(newName),
                    });
                }
                return;
            }
            var objName = ParseName(objectName);
            string from = t.ObjectName(objName);
            var existing = Catalog.Table(from);
            if (existing != null)
            {
                string kindWord = existing.Kind == 'v' ? "VIEW" : "TABLE";
                Atomic(new List<string>
                {
                    "ALTER " + kindWord + " " + from + " RENAME TO " + Translator.Id(newName),
                    "COMMENT ON " + kindWord + " " + Catalog.Quote(existing.Schema) + "." + Translator.Id(newName) + " IS " + Translator.Literal(newName),
                });
                return;
            }
            int n = PgNonQuery("UPDATE " + ModulesTable(objName) + " SET name = $1 WHERE name = $2", newName, objName.BaseIdentifier.Value);
            Server.Modules.Clear();
            if (n == 0)
            {
                throw new TsqlException(15225, 11, "No item by the name of '" + objectName + "' could be found in the current database '" + Database + "', given that @itemtype was input as '(null)'.");
            }
        }

        // ------------------------------------------------------------ logins

        public static string Hash(string password)
        {
            return password == null ? null : Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(password)));
        }

        private void AddLogin(string login, string password, string database)
        {
            if (string.IsNullOrEmpty(login))
            {
                throw new TsqlException(15007, 16, "'' is not a valid login or you do not have permission.");
            }
            PgNonQuery("INSERT INTO tds.logins (name, password, default_database) VALUES ($1, $2, $3) ON CONFLICT (name) DO NOTHING", login, Hash(password), database);
        }

        private void CreateLogin(CreateLoginStatement login, Scope scope)
        {
            string password = null;
            if (login.Source is PasswordCreateLoginSource p)
            {
                password = p.Password is StringLiteral s ? s.Value : Convert.ToString(Evaluate(p.Password, null, scope), CultureInfo.InvariantCulture);
            }
            AddLogin(login.Name.Value, password, null);
        }

        // ------------------------------------------------------------ DBCC

        private void Dbcc(DbccStatement dbcc, Scope scope)
        {
            // DBCC's arguments: names (written bare or in brackets) and values.
            var literals = dbcc.Literals.Select(l => l.Value == null ? (object)l.Name
                : l.Value is ColumnReferenceExpression c && c.MultiPartIdentifier?.Count == 1 ? c.MultiPartIdentifier.Identifiers[0].Value
                : l.Value is IdentifierLiteral id ? id.Value
                : Evaluate(l.Value, null, scope)).ToList();
            switch (dbcc.Command)
            {
                case DbccCommand.CheckDB:
                case DbccCommand.CheckTable:
                case DbccCommand.CheckCatalog:
                case DbccCommand.CheckAlloc:
                    {
                        string db = dbcc.Command == DbccCommand.CheckDB && literals.Count > 0 && literals[0] != null && !(literals[0] is int) ? Convert.ToString(literals[0], CultureInfo.InvariantCulture) : Database;
                        string schema = Server.Schema(db) ?? throw new TsqlException(2520, 16, "Could not find database '" + db + "'. The database either does not exist, or was dropped before a statement tried to use it.");
                        // Every table of the database is read once, which is what can fail in PostgreSQL.
                        var tables = new List<string>();
                        Run("SELECT c.relname FROM pg_class c WHERE c.relnamespace = $1::regnamespace AND c.relkind = 'r'",
                            new List<Npgsql.NpgsqlParameter> { new Npgsql.NpgsqlParameter { Value = schema, NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Text } }, r =>
                        {
                            while (r.Read())
                            {
                                tables.Add(r.GetString(0));
                            }
                        });
                        foreach (var table in tables)
                        {
                            PgScalar("SELECT count(*) FROM (SELECT 1 FROM " + Catalog.Quote(schema) + "." + Catalog.Quote(table) + " LIMIT 1) t");
                        }
                        Reply.Message(new TsqlException(8989, 0, "CHECKDB found 0 allocation errors and 0 consistency errors in database '" + Server.DatabaseName(db) + "'."), false);
                        break;
                    }
                case DbccCommand.CheckIdent:
                    {
                        var name = ParseName(Convert.ToString(literals[0], CultureInfo.InvariantCulture));
                        string table = new Translator(this, scope).ObjectName(name);
                        var info = Catalog.Table(table) ?? throw new TsqlException(2501, 16, "Cannot find a table or object with the name \"" + name.BaseIdentifier.Value + "\".");
                        var identity = info.IdentityColumn ?? throw new TsqlException(7997, 16, "'" + info.Name + "' does not contain an identity column.");
                        string seq = "pg_get_serial_sequence(" + Translator.Literal(Catalog.Quote(info.Schema) + "." + Catalog.Quote(info.PgName)) + ", " + Translator.Literal(identity.PgName) + ")";
                        bool reseed = literals.Count > 1 && string.Equals(Convert.ToString(literals[1], CultureInfo.InvariantCulture), "RESEED", StringComparison.OrdinalIgnoreCase)
                            || dbcc.Literals.Count > 1 && dbcc.Literals[1].Value is ColumnReferenceExpression c && c.MultiPartIdentifier.Identifiers[0].Value.Equals("RESEED", StringComparison.OrdinalIgnoreCase);
                        if (reseed)
                        {
                            object value = literals.Count > 2 ? literals[2] : PgScalar("SELECT coalesce(max(" + Catalog.Quote(identity.PgName) + "), 0) FROM " + table);
                            PgNonQuery("SELECT setval(" + seq + ", $1, true)", Convert.ToInt64(value, CultureInfo.InvariantCulture));
                        }
                        object current = PgScalar("SELECT last_value FROM pg_sequences WHERE schemaname || '.' || sequencename = (SELECT n.nspname || '.' || c.relname FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE c.oid = " + seq + "::regclass)");
                        object max = PgScalar("SELECT max(" + Catalog.Quote(identity.PgName) + ") FROM " + table);
                        Reply.Message(new TsqlException(7998, 0, "Checking identity information: current identity value '" + (current ?? "NULL") + "', current column value '" + (max ?? "NULL") + "'."), false);
                        break;
                    }
                case DbccCommand.ShrinkFile:
                case DbccCommand.ShrinkDatabase:
                    Reply.Message(new TsqlException(0, 0, "DBCC " + dbcc.Command.ToString().ToUpperInvariant() + ": the SQL Server stand-in keeps its data in PostgreSQL, which reclaims free space itself; there is no file to shrink."), false);
                    break;
                case DbccCommand.FreeProcCache:
                case DbccCommand.FreeSystemCache:
                case DbccCommand.FlushProcInDB:
                    Server.Modules.Clear();
                    break;
            }
            Reply.Message(new TsqlException(2528, 0, "DBCC execution completed. If DBCC printed error messages, contact your system administrator."), false);
        }

        // ------------------------------------------------------------ BACKUP and RESTORE

        private static string PgTool(string tool)
        {
            foreach (var dir in Directory.Exists("/usr/lib/postgresql") ? Directory.GetDirectories("/usr/lib/postgresql").OrderByDescending(d => d) : Enumerable.Empty<string>())
            {
                string path = Path.Combine(dir, "bin", tool);
                if (File.Exists(path))
                {
                    return path;
                }
            }
            return tool;
        }

        /// <summary>A backup device's path as the client wrote it, with its backslashes as this machine writes them.</summary>
        private static string DevicePath(string path)
        {
            return Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
        }

        private string DeviceOf(IList<DeviceInfo> devices, Scope scope)
        {
            var device = devices.FirstOrDefault() ?? throw new TsqlException(3206, 16, "No backup device was given.");
            object value = device.PhysicalDevice != null ? Evaluate(device.PhysicalDevice, null, scope) : device.LogicalDevice?.Value;
            return DevicePath(Convert.ToString(value, CultureInfo.InvariantCulture));
        }

        private void Backup(BackupDatabaseStatement backup, Scope scope)
        {
            string db = NameOf(backup.DatabaseName, scope);
            string schema = Server.Schema(db) ?? throw new TsqlException(911, 16, "Database '" + db + "' does not exist. Make sure that the name is entered correctly.");
            string file = DeviceOf(backup.Devices, scope);
            string dir = Path.GetDirectoryName(Path.GetFullPath(file));
            if (!Directory.Exists(dir))
            {
                throw new TsqlException(3201, 16, "Cannot open backup device '" + file + "'. Operating system error 3(The system cannot find the path specified.).");
            }
            // The backup is PostgreSQL's dump of the database's schema: its tables, data, views and procedures.
            var settings = Server.Settings;
            var psi = new ProcessStartInfo(PgTool("pg_dump"))
            {
                RedirectStandardError = true,
                UseShellExecute = false,
            };
            foreach (var a in new[] { "-h", settings.PostgreSqlHost, "-p", settings.PostgreSqlPort.ToString(CultureInfo.InvariantCulture), "-U", settings.PostgreSqlUser,
                "-n", schema, "--no-owner", "--no-privileges", "-f", file, settings.PostgreSqlDatabase })
            {
                psi.ArgumentList.Add(a);
            }
            using (var p = Process.Start(psi))
            {
                string errors = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0)
                {
                    throw new TsqlException(3013, 16, "BACKUP DATABASE is terminating abnormally. " + errors.Trim());
                }
            }
            File.WriteAllText(file, "-- SQL Server stand-in backup of database " + Server.DatabaseName(db) + " (schema " + schema + ")\n" + File.ReadAllText(file));
            long size = new FileInfo(file).Length;
            Reply.Message(new TsqlException(3014, 0, "BACKUP DATABASE successfully processed " + (size / 8192 + 1) + " pages."), false);
        }

        private void Restore(RestoreStatement restore, Scope scope)
        {
            if (restore.Kind != RestoreStatementKind.Database)
            {
                Reply.Message(new TsqlException(0, 0, "RESTORE " + restore.Kind + ": nothing to do for the stand-in."), false);
                return;
            }
            string db = NameOf(restore.DatabaseName, scope);
            string file = DeviceOf(restore.Devices, scope);
            if (!File.Exists(file))
            {
                throw new TsqlException(3201, 16, "Cannot open backup device '" + file + "'. Operating system error 2(The system cannot find the file specified.).");
            }
            string header = File.ReadLines(file).FirstOrDefault() ?? "";
            int at = header.IndexOf("(schema ", StringComparison.Ordinal);
            if (!header.StartsWith("-- SQL Server stand-in backup", StringComparison.Ordinal) || at < 0)
            {
                throw new TsqlException(3241, 16, "The media family on device '" + file + "' is incorrectly formed. SQL Server cannot process this media family.");
            }
            string dumped = header.Substring(at + 8).TrimEnd(')');
            if (string.Equals(db, Database, StringComparison.OrdinalIgnoreCase))
            {
                throw new TsqlException(3101, 16, "Exclusive access could not be obtained because the database is in use.");
            }
            if (Server.Schema(db) != null)
            {
                DropDatabase(db, false);
            }
            if (PgScalar("SELECT 1 FROM pg_namespace WHERE nspname = $1", dumped) != null)
            {
                throw new TsqlException(3154, 16, "The backup set holds a backup of a database other than the existing '" + db + "' database, which is still in use.");
            }
            var settings = Server.Settings;
            var psi = new ProcessStartInfo(PgTool("psql")) { RedirectStandardError = true, RedirectStandardOutput = true, UseShellExecute = false };
            foreach (var a in new[] { "-h", settings.PostgreSqlHost, "-p", settings.PostgreSqlPort.ToString(CultureInfo.InvariantCulture), "-U", settings.PostgreSqlUser,
                "-v", "ON_ERROR_STOP=1", "-q", "-1", "-f", file, settings.PostgreSqlDatabase })
            {
                psi.ArgumentList.Add(a);
            }
            using (var p = Process.Start(psi))
            {
                p.StandardOutput.ReadToEnd();
                string errors = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0)
                {
                    throw new TsqlException(3013, 16, "RESTORE DATABASE is terminating abnormally. " + errors.Trim());
                }
            }
            var statements = new List<string>();
            if (dumped != db.ToLowerInvariant())
            {
                statements.Add("ALTER SCHEMA " + Catalog.Quote(dumped) + " RENAME TO " + Catalog.Quote(db.ToLowerInvariant()));
            }
            statements.Add("INSERT INTO tds.databases (name, schema_name) VALUES (" + Translator.Literal(db) + ", " + Translator.Literal(db.ToLowerInvariant()) + ")");
            statements.Add("PERFORM tds.create_catalog_views(" + Translator.Literal(db.ToLowerInvariant()) + ")");
            Atomic(statements);
            Server.ReloadDatabases(Pg);
            Server.Modules.Clear();
            Reply.Message(new TsqlException(3014, 0, "RESTORE DATABASE successfully processed the backup of database '" + db + "'."), false);
        }

        // ------------------------------------------------------------ bulk loads

        internal sealed class PendingBulk
        {
            public string Table;
            public List<string> Columns;
        }

        public PendingBulk Bulk;

        private void PrepareBulk(InsertBulkStatement bulk, Scope scope)
        {
            var t = new Translator(this, scope);
            string table = t.ObjectName(bulk.To);
            if (Catalog.Table(table) == null)
            {
                throw new TsqlException(208, 16, "Invalid object name '" + bulk.To.BaseIdentifier.Value + "'.");
            }
            Bulk = new PendingBulk
            {
                Table = table,
                Columns = bulk.ColumnDefinitions.Select(c => c.Column.ColumnIdentifier.Value).ToList(),
            };
        }

        /// <summary>The rows of a bulk load message, into the table that INSERT BULK named.</summary>
        public int BulkLoad(List<string> names, List<SqlType> types, List<object[]> rows)
        {
            var bulk = Bulk ?? throw new TsqlException(4804, 21, "While reading current row from host, a premature end-of-message was encountered: no INSERT BULK came before the rows.");
            Bulk = null;
            var info = Catalog.Table(bulk.Table);
            var columns = names.Select(n => info.Column(n)?.PgName ?? n.ToLowerInvariant()).ToList();
            string list = " (" + string.Join(", ", columns.Select(Catalog.Quote)) + ")";
            var scope = new Scope();
            int count = InsertRows(bulk.Table, list, types, rows, scope);
            var identity = info.IdentityColumn;
            if (identity != null && columns.Contains(identity.PgName))
            {
                PgNonQuery("SELECT setval(pg_get_serial_sequence($1, $2), greatest((SELECT max(" + Catalog.Quote(identity.PgName) + ") FROM " + bulk.Table + "), 1))",
                    Catalog.Quote(info.Schema) + "." + Catalog.Quote(info.PgName), identity.PgName);
            }
            return count;
        }
    }
}

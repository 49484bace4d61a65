// SQL Server stand-in: what all sessions share: settings, the PostgreSQL database, the list of
// databases and the parsed procedures.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text.Json;
using System.Threading;
using Npgsql;

namespace SqlServerStandIn.Engine
{
    internal sealed class Settings
    {
        public string Address { get; set; } = "127.0.0.1";
        public int Port { get; set; } = 1433;
        public string Login { get; set; } = "sa";
        public string Password { get; set; } = "RetailPos1";
        public int PostgreSqlPort { get; set; } = 5433;
        public string PostgreSqlHost { get; set; } = "127.0.0.1";
        public string PostgreSqlDatabase { get; set; } = "sqlserver";
        public string PostgreSqlUser { get; set; } = "postgres";

        public static Settings Load(string path)
        {
            if (path == null || !File.Exists(path))
            {
                return new Settings();
            }
            return JsonSerializer.Deserialize<Settings>(File.ReadAllText(path)) ?? new Settings();
        }
    }

    internal sealed class Server
    {
        public readonly Settings Settings;
        public readonly string PgConnectionString;
        public readonly bool Trace = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") == "1";
        public string Version;
        public string ProductVersion = "11.0.7001.0";
        public string Name = Environment.MachineName;
        private long transactionIds;
        /// <summary>
        /// Each T-SQL database here is a schema in the one PostgreSQL database named in Settings,
        /// and this map turns a database name (any case) into that schema. SQL Server instead keeps
        /// each database apart with its own files.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> schemas = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly ConcurrentDictionary<string, string> names = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public readonly ConcurrentDictionary<string, Module> Modules = new ConcurrentDictionary<string, Module>(StringComparer.OrdinalIgnoreCase);
        public readonly ConcurrentDictionary<int, Session> Sessions = new ConcurrentDictionary<int, Session>();

        public Server(Settings settings)
        {
            Settings = settings;
            PgConnectionString = new NpgsqlConnectionStringBuilder
            {
                Host = settings.PostgreSqlHost,
                Port = settings.PostgreSqlPort,
                Username = settings.PostgreSqlUser,
                Database = settings.PostgreSqlDatabase,
                Pooling = false,
                Enlist = false,
                NoResetOnClose = true,
                Timeout = 30,
                CommandTimeout = 0,
                IncludeErrorDetail = true,
            }.ConnectionString;
        }

        /// <summary>Makes the PostgreSQL database if needed and runs Setup.sql in it.</summary>
        public void Prepare()
        {
            var admin = new NpgsqlConnectionStringBuilder(PgConnectionString) { Database = "postgres" };
            using (var c = new NpgsqlConnection(admin.ConnectionString))
            {
                c.Open();
                using var check = new NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = $1", c);
                check.Parameters.Add(new NpgsqlParameter { Value = Settings.PostgreSqlDatabase });
                if (check.ExecuteScalar() == null)
                {
                    using var create = new NpgsqlCommand("CREATE DATABASE " + Catalog.Quote(Settings.PostgreSqlDatabase) + " ENCODING 'UTF8' TEMPLATE template0", c);
                    create.ExecuteNonQuery();
                }
            }
            string setup;
            using (var s = Assembly.GetExecutingAssembly().GetManifestResourceStream("Setup.sql"))
            using (var reader = new StreamReader(s))
            {
                setup = reader.ReadToEnd();
            }
            using (var c = new NpgsqlConnection(PgConnectionString))
            {
                c.Open();
                using (var cmd = new NpgsqlCommand(setup, c))
                {
                    cmd.ExecuteNonQuery();
                }
                // citext may be new: the type list that Npgsql keeps for this database is read again.
                c.ReloadTypes();
                using (var cmd = new NpgsqlCommand("SELECT version()", c))
                {
                    string pg = (string)cmd.ExecuteScalar();
                    // The version text is built from the fixed ProductVersion and the part of
                    // PostgreSQL's version() text before its first comma. SQL Server reports its
                    // own build and platform instead.
                    Version = "Microsoft SQL Server 2012 - " + ProductVersion + " (X64) (SQL Server stand-in on " + pg.Split(',')[0] + ")";
                }
                ReloadDatabases(c);
                using (var cmd = new NpgsqlCommand("INSERT INTO tds.logins (name) VALUES ($1) ON CONFLICT (name) DO NOTHING", c))
                {
                    cmd.Parameters.Add(new NpgsqlParameter { Value = Settings.Login });
                    cmd.ExecuteNonQuery();
                }
            }
        }

        public long NextTransactionId() => Interlocked.Increment(ref transactionIds);

        public void ReloadDatabases(NpgsqlConnection c)
        {
            schemas.Clear();
            names.Clear();
            using (var cmd = new NpgsqlCommand("SELECT name::text, schema_name FROM tds.databases", c))
            using (var r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    schemas[r.GetString(0)] = r.GetString(1);
                    names[r.GetString(0)] = r.GetString(0);
                }
            }
        }

        /// <summary>The PostgreSQL schema of a database; null when there is no such database.</summary>
        public string Schema(string database)
        {
            return database != null && schemas.TryGetValue(database, out var s) ? s : null;
        }

        public string DatabaseName(string database)
        {
            return names.TryGetValue(database, out var n) ? n : database;
        }

        /// <summary>The configured login, or one that sp_addlogin / CREATE LOGIN made.</summary>
        public bool CheckLogin(string login, string password, out string defaultDatabase)
        {
            defaultDatabase = null;
            using (var c = new NpgsqlConnection(PgConnectionString))
            {
                c.Open();
                using var cmd = new NpgsqlCommand("SELECT password, default_database::text FROM tds.logins WHERE name = $1", c);
                cmd.Parameters.Add(new NpgsqlParameter { Value = login ?? "" });
                using var r = cmd.ExecuteReader();
                if (r.Read())
                {
                    defaultDatabase = r.IsDBNull(1) ? null : r.GetString(1);
                    if (!r.IsDBNull(0))
                    {
                        return r.GetString(0) == Session.Hash(password);
                    }
                }
            }
            return string.Equals(login, Settings.Login, StringComparison.OrdinalIgnoreCase) && password == Settings.Password;
        }
    }

    /// <summary>A procedure or function as CREATE stored it, parsed once.</summary>
    internal sealed class Module
    {
        public int Id;
        public string Name;
        public string Type;
        public string Definition;
        public Microsoft.SqlServer.TransactSql.ScriptDom.TSqlStatement Statement;
    }
}

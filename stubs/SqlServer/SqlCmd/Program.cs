// SQL Server stand-in: a small sqlcmd. Runs T-SQL scripts (a file, or every *.sql of a folder in
// name order, batches split on GO lines) or a query through a SQL Server over TDS with
// System.Data.SqlClient, and prints messages and results. Defaults come from ../settings.json.
//   mono sqlcmd.exe [-S server[,port]] [-U login] [-P password] [-d database] [--create]
//                   [-i file-or-folder]... [-Q query]
// --create drops the database named by -d if it exists and creates it anew before the scripts run.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn.SqlCmd
{
    internal static class Program
    {
        private static readonly Regex Go = new Regex(@"^\s*GO(?:\s+(\d+))?\s*(?:--.*)?$", RegexOptions.IgnoreCase);

        private static int Main(string[] args)
        {
            string settings = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "settings.json");
            // Unlike sqlcmd, which uses Windows authentication when no -U is given, this one
            // always signs in with a SQL login; the defaults come from settings.json.
            string server = Setting(settings, "Address", "127.0.0.1") + "," + Setting(settings, "Port", "1433");
            string login = Setting(settings, "Login", "sa");
            string password = Setting(settings, "Password", "");
            string database = "master";
            bool create = false;
            var inputs = new List<string>();
            var queries = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                string a = args[i];
                string Next() => i + 1 < args.Length ? args[++i] : throw new ArgumentException("missing value after " + a);
                switch (a)
                {
                    case "-S": server = Next(); break;
                    case "-U": login = Next(); break;
                    case "-P": password = Next(); break;
                    case "-d": database = Next(); break;
                    case "-i": inputs.Add(Next()); break;
                    case "-Q": queries.Add(Next()); break;
                    case "--create": create = true; break;
                    default:
                        // Any option other than those above, including sqlcmd's -E, -v, -o or -b,
                        // only prints the usage and returns 2.
                        Console.Error.WriteLine("usage: sqlcmd [-S server[,port]] [-U login] [-P password] [-d database] [--create] [-i file-or-folder]... [-Q query]");
                        return 2;
                }
            }
            var builder = new SqlConnectionStringBuilder { DataSource = server, UserID = login, Password = password, InitialCatalog = database, Pooling = false, ConnectTimeout = 30 };
            try
            {
                if (create)
                {
                    var master = new SqlConnectionStringBuilder(builder.ConnectionString) { InitialCatalog = "master" };
                    using (var c = Open(master.ConnectionString))
                    {
                        string quoted = "[" + database.Replace("]", "]]") + "]";
                        Run(c, "IF DB_ID(N'" + database.Replace("'", "''") + "') IS NOT NULL DROP DATABASE " + quoted, "(create)", 1);
                        Run(c, "CREATE DATABASE " + quoted, "(create)", 1);
                    }
                }
                using (var c = Open(builder.ConnectionString))
                {
                    foreach (string file in inputs.SelectMany(Files))
                    {
                        if (c.Database != database)
                        {
                            c.ChangeDatabase(database);
                        }
                        Console.WriteLine("-- " + file);
                        RunScript(c, File.ReadAllText(file, Encoding.UTF8), file);
                    }
                    foreach (string q in queries)
                    {
                        RunScript(c, q, "(query)");
                    }
                }
                return 0;
            }
            catch (SqlException e)
            {
                foreach (SqlError error in e.Errors)
                {
                    Console.Error.WriteLine("Msg " + error.Number + ", Level " + error.Class + ", State " + error.State + ", Line " + error.LineNumber);
                    Console.Error.WriteLine(error.Message);
                }
                return 1;
            }
            catch (ScriptException e)
            {
                Console.Error.WriteLine(e.Message);
                return 1;
            }
        }

        private sealed class ScriptException : Exception
        {
            public ScriptException(string message) : base(message)
            {
            }
        }

        private static string Setting(string file, string name, string fallback)
        {
            if (!File.Exists(file))
            {
                return fallback;
            }
            var m = Regex.Match(File.ReadAllText(file), "\"" + name + "\"\\s*:\\s*\"?([^\",}]*)\"?");
            return m.Success ? m.Groups[1].Value.Trim() : fallback;
        }

        private static IEnumerable<string> Files(string input)
        {
            if (Directory.Exists(input))
            {
                return Directory.GetFiles(input, "*.sql").OrderBy(f => Path.GetFileName(f), StringComparer.Ordinal);
            }
            if (File.Exists(input))
            {
                return new[] { input };
            }
            throw new ScriptException("Sqlcmd: '" + input + "': Invalid filename.");
        }

        private static SqlConnection Open(string connectionString)
        {
            var c = new SqlConnection(connectionString);
            c.InfoMessage += (s, e) =>
            {
                foreach (SqlError m in e.Errors)
                {
                    if (m.Number != 5701 && m.Number != 5703)
                    {
                        Console.WriteLine(m.Message);
                    }
                }
            };
            c.Open();
            return c;
        }

        /// <summary>Splits a script on GO lines and runs each batch (GO n runs it n times).</summary>
        private static void RunScript(SqlConnection c, string script, string file)
        {
            var batch = new StringBuilder();
            int line = 0;
            int start = 1;
            foreach (string text in script.Replace("\r\n", "\n").Split('\n'))
            {
                line++;
                var go = Go.Match(text);
                if (go.Success)
                {
                    int times = go.Groups[1].Success ? int.Parse(go.Groups[1].Value) : 1;
                    Batch(c, batch.ToString(), file, start, times);
                    batch.Clear();
                    start = line + 1;
                    continue;
                }
                batch.Append(text).Append('\n');
            }
            Batch(c, batch.ToString(), file, start, 1);
        }

        private static void Batch(SqlConnection c, string sql, string file, int line, int times)
        {
            if (sql.Trim().Length == 0)
            {
                return;
            }
            for (int i = 0; i < times; i++)
            {
                try
                {
                    Run(c, sql, file, line);
                }
                catch (SqlException e)
                {
                    var sb = new StringBuilder();
                    foreach (SqlError error in e.Errors)
                    {
                        // The line is counted from the top of the script file, while sqlcmd gives
                        // the line within the batch along with the server name.
                        sb.AppendLine("Msg " + error.Number + ", Level " + error.Class + ", State " + error.State + ", " + file + " line " + (line + Math.Max(error.LineNumber, 1) - 1));
                        sb.AppendLine(error.Message);
                    }
                    // The first failing batch stops all later repeats, batches, files and queries,
                    // and the exit code is 1; sqlcmd carries on after errors unless -b is given.
                    throw new ScriptException(sb.ToString().TrimEnd());
                }
            }
        }

        private static void Run(SqlConnection c, string sql, string file, int line)
        {
            using (var cmd = new SqlCommand(sql, c) { CommandTimeout = 0 })
            using (var r = cmd.ExecuteReader())
            {
                do
                {
                    if (r.FieldCount == 0)
                    {
                        continue;
                    }
                    // Columns are separated by tabs, with no line of dashes under the names,
                    // unlike sqlcmd's padded columns.
                    Console.WriteLine(string.Join("\t", Enumerable.Range(0, r.FieldCount).Select(r.GetName)));
                    int rows = 0;
                    while (r.Read())
                    {
                        rows++;
                        Console.WriteLine(string.Join("\t", Enumerable.Range(0, r.FieldCount).Select(i => r.IsDBNull(i) ? "NULL" : Convert.ToString(r.GetValue(i)))));
                    }
                    // Only result sets get a row count here; INSERT, UPDATE and DELETE counts,
                    // which sqlcmd prints, are not shown.
                    Console.WriteLine("(" + rows + " rows affected)");
                }
                while (r.NextResult());
            }
        }
    }
}

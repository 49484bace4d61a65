using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.DirectoryServices;
using System.EnterpriseServices;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using UFIDA.Retail.Compression;

namespace UFIDA.Retail.HotFix
{
    /// <summary>
    /// 执行补丁配置中的升级项：复制、删除文件和目录，执行数据库脚本，运行程序，导入设置，解压文件，安装组件，
    /// 以及在服务器上登记下发给门店的补丁项。每项的结果通过 OutPutMsg 报告；failed 为 true 时由向导选择重试或中止。
    /// 被覆盖的文件先备份到程序目录下的 Bak 目录。
    /// </summary>
    public class UpdateClient
    {
        public delegate void LogEventHandler(string message, int progress, bool failed);

        public event LogEventHandler OutPutMsg;

        private static readonly Regex goLine = new Regex(@"^\s*GO\s*$", RegexOptions.IgnoreCase | RegexOptions.Multiline);
        private readonly List<string> componentApplications = new List<string>();
        private int lastProgress;
        private string runType = string.Empty;

        /// <summary>
        /// 当前升级项的类型，如 RETAILFRONT
        /// </summary>
        public string RunType
        {
            get { return runType; }
            set { runType = value; }
        }

        private string BakPath
        {
            get { return Path.Combine(Application.StartupPath, "Bak"); }
        }

        private void Report(string message, int progress, bool failed)
        {
            lastProgress = progress;
            if (OutPutMsg != null)
            {
                OutPutMsg(message, progress, failed);
            }
        }

        /// <summary>
        /// 补丁配置和向导用反斜杠拼接路径，这里换成本机的目录分隔符
        /// </summary>
        private static string Local(string path)
        {
            return path == null ? null : path.Replace('\\', Path.DirectorySeparatorChar);
        }

        /// <summary>
        /// 操作系统的位数："32" 或 "64"，与升级项的 osversion 属性比较
        /// </summary>
        public string Detect32bit()
        {
            return Environment.Is64BitOperatingSystem ? "64" : "32";
        }

        #region 文件和目录
        public void CopyFile(string sourceFile, string targetDirectory, string fileName, int progress, bool backup)
        {
            try
            {
                CopyOne(Local(sourceFile), Path.Combine(Local(targetDirectory), Local(fileName)), backup ? Path.Combine(BakPath, Local(fileName)) : null);
                Report(string.Format(HotFix.RES_STR_INFO_0033, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0034, fileName, ex.Message), progress, true);
            }
        }

        public void RollBackFile(string backupFile, string targetDirectory, int progress)
        {
            string fileName = Path.GetFileName(Local(backupFile));
            try
            {
                CopyOne(Local(backupFile), Path.Combine(Local(targetDirectory), fileName), null);
                Report(string.Format(HotFix.RES_STR_INFO_0057, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0034, fileName, ex.Message), progress, true);
            }
        }

        public void CopyDirectory(string sourceDirectory, string targetDirectory, int progress, bool backup)
        {
            DateTime newest = DateTime.MinValue;
            CopyDirectory(sourceDirectory, targetDirectory, progress, backup, DateTime.MinValue, ref newest);
        }

        /// <summary>
        /// 只复制修改时间晚于 lastFileDateTime（上次补丁的文件时间）的文件，fileDateTime 取复制文件中最晚的修改时间
        /// </summary>
        public void CopyDirectoryForFront(string sourceDirectory, string targetDirectory, int progress, bool backup, DateTime lastFileDateTime, ref DateTime fileDateTime)
        {
            CopyDirectory(sourceDirectory, targetDirectory, progress, backup, lastFileDateTime, ref fileDateTime);
        }

        private void CopyDirectory(string sourceDirectory, string targetDirectory, int progress, bool backup, DateTime after, ref DateTime newest)
        {
            try
            {
                string source = Local(sourceDirectory).TrimEnd(Path.DirectorySeparatorChar);
                string target = Local(targetDirectory);
                string bak = Path.Combine(BakPath, Path.GetFileName(target.TrimEnd(Path.DirectorySeparatorChar)));
                foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
                {
                    DateTime written = File.GetLastWriteTime(file);
                    if (written <= after)
                    {
                        continue;
                    }
                    string relative = file.Substring(source.Length + 1);
                    CopyOne(file, Path.Combine(target, relative), backup ? Path.Combine(bak, relative) : null);
                    if (written > newest)
                    {
                        newest = written;
                    }
                }
                Report(string.Format(HotFix.RES_STR_INFO_0035, targetDirectory), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0036, targetDirectory, ex.Message), progress, true);
            }
        }

        private static void CopyOne(string source, string target, string backup)
        {
            if (File.Exists(target))
            {
                File.SetAttributes(target, FileAttributes.Normal);
                if (backup != null)
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(backup));
                    File.Copy(target, backup, true);
                }
            }
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.Copy(source, target, true);
        }

        public void DelFile(string fileName, string directory, int progress)
        {
            try
            {
                string path = Path.Combine(Local(directory), Local(fileName));
                if (File.Exists(path))
                {
                    File.SetAttributes(path, FileAttributes.Normal);
                    File.Delete(path);
                }
                Report(string.Format(HotFix.RES_STR_INFO_0037, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0038, fileName, ex.Message), progress, true);
            }
        }

        public void DelDirectory(string directoryName, string directory, int progress)
        {
            try
            {
                string path = Path.Combine(Local(directory), Local(directoryName));
                if (Directory.Exists(path))
                {
                    Directory.Delete(path, true);
                }
                Report(string.Format(HotFix.RES_STR_INFO_0039, directoryName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0040, directoryName, ex.Message), progress, true);
            }
        }

        /// <summary>
        /// 设置包（导出的模板和设置目录的压缩包）解压到安装目录的 Data\XML 下，覆盖已有的文件
        /// </summary>
        public void ImportSettings(string installPath, string settingsFile, int progress)
        {
            string fileName = Path.GetFileName(Local(settingsFile));
            try
            {
                ZipHelper.DeCompress(Local(settingsFile), Path.Combine(Path.Combine(Local(installPath), "Data"), "XML"));
                Report(string.Format(HotFix.RES_STR_INFO_0047, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0048, fileName, ex.Message), progress, true);
            }
        }

        public void DeCompressFile(string zipFile, string targetDirectory, int progress)
        {
            string fileName = Path.GetFileName(Local(zipFile));
            try
            {
                ZipHelper.DeCompress(Local(zipFile), Local(targetDirectory));
                Report(string.Format(HotFix.RES_STR_INFO_0049, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0050, fileName, ex.Message), progress, true);
            }
        }
        #endregion

        #region 数据库
        /// <summary>
        /// 脚本按单独成行的 GO 分成批执行；没有字节顺序标记的文件按系统默认编码读取
        /// </summary>
        private static string[] ReadBatches(string sqlFile)
        {
            string script;
            using (StreamReader reader = new StreamReader(Local(sqlFile), Encoding.Default, true))
            {
                script = reader.ReadToEnd();
            }
            List<string> batches = new List<string>();
            foreach (string batch in goLine.Split(script))
            {
                if (batch.Trim().Length > 0)
                {
                    batches.Add(batch);
                }
            }
            return batches.ToArray();
        }

        private static void Open(SqlConnection conn)
        {
            if (conn.State != ConnectionState.Open)
            {
                conn.Open();
            }
        }

        private static void Execute(SqlConnection conn, SqlTransaction tran, string sql)
        {
            Open(conn);
            using (SqlCommand command = new SqlCommand(sql, conn, tran))
            {
                command.CommandTimeout = 0;
                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// 在共用的事务中执行脚本；事务在第一次执行时开始，由向导在全部升级项完成后提交
        /// </summary>
        public void ExeSqlFile(ref SqlConnection conn, ref SqlTransaction tran, string sqlFile, int progress)
        {
            string fileName = Path.GetFileName(Local(sqlFile));
            try
            {
                foreach (string batch in ReadBatches(sqlFile))
                {
                    if (tran == null)
                    {
                        Open(conn);
                        tran = conn.BeginTransaction();
                    }
                    Execute(conn, tran, batch);
                }
                Report(string.Format(HotFix.RES_STR_INFO_0041, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0042, fileName, ex.Message), progress, true);
            }
        }

        public void ExeSqlFile(SqlConnection conn, string sqlFile, int progress)
        {
            ExeSqlFile(conn, sqlFile, progress, conn.Database);
        }

        /// <summary>
        /// 不用事务执行脚本，失败时抛出异常
        /// </summary>
        public void ExeSqlFile(SqlConnection conn, string sqlFile, int progress, string dataBaseName)
        {
            foreach (string batch in ReadBatches(sqlFile))
            {
                Execute(conn, null, batch);
            }
            Report(string.Format(HotFix.RES_STR_INFO_0043, Path.GetFileName(Local(sqlFile)), dataBaseName), progress, false);
        }

        public void ExeSqlString(SqlConnection conn, string sql)
        {
            Execute(conn, null, sql);
        }

        public void ExeSqlString(ref SqlConnection conn, ref SqlTransaction tran, string sql, int progress)
        {
            if (string.IsNullOrEmpty(sql))
            {
                return;
            }
            try
            {
                if (tran == null)
                {
                    Open(conn);
                    tran = conn.BeginTransaction();
                }
                Execute(conn, tran, sql);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0044, ex.Message), progress, true);
            }
        }

        /// <summary>
        /// 返回第一行第一列的文本，没有结果时为空串；连接原来关着的，用完再关上
        /// </summary>
        public string ExecuteScalar(SqlConnection conn, string sql)
        {
            bool close = conn.State != ConnectionState.Open;
            try
            {
                Open(conn);
                using (SqlCommand command = new SqlCommand(sql, conn))
                {
                    object value = command.ExecuteScalar();
                    return value == null || value is DBNull ? string.Empty : value.ToString();
                }
            }
            finally
            {
                if (close)
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// 服务器上的门店补丁项：文件（或目录）复制到门店补丁的下载目录，返回在交换库 HotFixItemList 中登记它的语句
        /// </summary>
        public string InstallRetailFrontHotFixItem(string startupPath, string frontRootPath, string file, string version, string action, string target, bool shouldBak, int progress)
        {
            try
            {
                string source = Path.Combine(Path.Combine(Local(startupPath), "UpdateFile"), Local(file));
                string destination = Path.Combine(Local(frontRootPath), Local(file));
                DateTime written;
                if (Directory.Exists(source))
                {
                    foreach (string each in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
                    {
                        CopyOne(each, Path.Combine(destination, each.Substring(source.Length + 1)), null);
                    }
                    written = Directory.GetLastWriteTime(source);
                }
                else
                {
                    CopyOne(source, destination, null);
                    written = File.GetLastWriteTime(source);
                }
                Report(string.Format(HotFix.RES_STR_INFO_0056, file), progress, false);
                // FormMain runs the returned text with ExeSqlString in the exchange database's transaction, so the
                // values go in as escaped literals and not as parameters.
                return string.Format("DELETE FROM HotFixItemList WHERE fchrHotFixItemName={0} AND fchrTarget={2} AND ftinAction={1}\r\n"
                    + "INSERT INTO HotFixItemList(fchrHotFixItemID,fchrHotFixItemName,fchrMainVersion,ftinAction,fchrTarget,fbitOverride,fchrCondition,fdtmLastModifyTime) "
                    + "VALUES(NEWID(),{0},{3},{1},{2},{4},'',{5})",
                    Quote(file), Quote(action), Quote(target), Quote(version), shouldBak ? 1 : 0, Quote(written.ToString("yyyy-MM-dd HH:mm:ss")));
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0034, file, ex.Message), progress, true);
                return string.Empty;
            }
        }

        private static string Quote(string value)
        {
            return "'" + (value ?? string.Empty).Replace("'", "''") + "'";
        }
        #endregion

        #region 程序、组件和站点
        /// <summary>
        /// 运行系统工具（如 iisreset）；没有运行起来只作提示，不算升级项失败
        /// </summary>
        public void RunExeFile(string fileName, string arguments, bool waitForExit)
        {
            try
            {
                Run(Local(fileName), arguments, null, waitForExit);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0046, fileName, ex.Message), lastProgress, false);
            }
        }

        public void RunExeFile(string fileName, string arguments, string workDirectory, bool waitForExit, int progress)
        {
            try
            {
                Run(Path.Combine(Local(workDirectory), Local(fileName)), arguments, Local(workDirectory), waitForExit);
                Report(string.Format(HotFix.RES_STR_INFO_0045, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0046, fileName, ex.Message), progress, true);
            }
        }

        private static void Run(string fileName, string arguments, string workDirectory, bool waitForExit)
        {
            ProcessStartInfo info = new ProcessStartInfo(fileName, arguments ?? string.Empty);
            info.UseShellExecute = false;
            if (!string.IsNullOrEmpty(workDirectory))
            {
                info.WorkingDirectory = workDirectory;
            }
            using (Process process = Process.Start(info))
            {
                if (waitForExit)
                {
                    process.WaitForExit();
                }
            }
        }

        /// <summary>
        /// 关闭组件服务（COM+）中所有非系统的应用程序，替换组件前释放其文件
        /// </summary>
        public void StopAllRelationCom(int progress)
        {
            try
            {
                dynamic catalog;
                dynamic applications = GetApplications(out catalog);
                for (int i = 0; i < applications.Count; i++)
                {
                    dynamic application = applications.Item(i);
                    if (!(bool)application.Value["IsSystem"])
                    {
                        catalog.ShutdownApplication((string)application.Name);
                    }
                }
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0053, ex.Message), progress, false);
            }
        }

        public void InstallComponent(string applicationName, string componentFile, int progress)
        {
            InstallComponent(applicationName, componentFile, progress, null, null);
        }

        /// <summary>
        /// 把组件装入名为 applicationName 的组件服务应用程序（没有时创建）；给出帐户时应用程序以该帐户运行
        /// </summary>
        public void InstallComponent(string applicationName, string componentFile, int progress, string userName, string password)
        {
            string fileName = Path.GetFileName(Local(componentFile));
            try
            {
                string application = applicationName;
                string typeLibrary = null;
                new RegistrationHelper().InstallAssembly(Local(componentFile), ref application, ref typeLibrary, InstallationFlags.FindOrCreateTargetApplication);
                if (!componentApplications.Contains(application))
                {
                    componentApplications.Add(application);
                }
                if (!string.IsNullOrEmpty(userName))
                {
                    SetIdentity(application, userName, password);
                }
                Report(string.Format(HotFix.RES_STR_INFO_0051, fileName), progress, false);
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0052, fileName, ex.Message), progress, true);
            }
        }

        /// <summary>
        /// 本次安装过组件的应用程序都改用给出的帐户运行
        /// </summary>
        public void ChangeAllComponentIdentity(string userName, string password)
        {
            try
            {
                foreach (string application in componentApplications)
                {
                    SetIdentity(application, userName, password);
                }
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0054, ex.Message), lastProgress, false);
            }
        }

        private static dynamic GetApplications(out dynamic catalog)
        {
            catalog = Activator.CreateInstance(Type.GetTypeFromProgID("COMAdmin.COMAdminCatalog", true));
            dynamic applications = catalog.GetCollection("Applications");
            applications.Populate();
            return applications;
        }

        private static void SetIdentity(string applicationName, string userName, string password)
        {
            dynamic catalog;
            dynamic applications = GetApplications(out catalog);
            for (int i = 0; i < applications.Count; i++)
            {
                dynamic application = applications.Item(i);
                if (string.Equals((string)application.Name, applicationName, StringComparison.OrdinalIgnoreCase))
                {
                    application.Value["Identity"] = userName;
                    application.Value["Password"] = password ?? string.Empty;
                }
            }
            applications.SaveChanges();
        }

        /// <summary>
        /// IIS 重新启动后启动各应用程序池和网站
        /// </summary>
        public void SetAppPoolAndSite()
        {
            try
            {
                using (DirectoryEntry pools = new DirectoryEntry("IIS://localhost/W3SVC/AppPools"))
                {
                    foreach (DirectoryEntry pool in pools.Children)
                    {
                        pool.Invoke("Start", new object[0]);
                    }
                }
                using (DirectoryEntry service = new DirectoryEntry("IIS://localhost/W3SVC"))
                {
                    foreach (DirectoryEntry site in service.Children)
                    {
                        if (site.SchemaClassName == "IIsWebServer")
                        {
                            site.Invoke("Start", new object[0]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Report(string.Format(HotFix.RES_STR_INFO_0055, ex.Message), lastProgress, false);
            }
        }
        #endregion
    }
}

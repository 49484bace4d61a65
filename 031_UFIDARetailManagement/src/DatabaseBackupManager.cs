/*
 * Makes SQL Server backups of the configured database into a backup folder under the install
 * directory and keeps an XML index of them there. Each successful backup gets a time-stamped .bak
 * name from GetBackupFilePath, and SaveBackupInfo records it as a DatabaseBackup element keyed by
 * its file path. AutoBackupDatabase and BackupDatabaseForExit wrap a backup in a waiting form and
 * then prune old backups. ClearObsoleteBackup and ClearTodayBackup read that index to pick which
 * files to delete, so they only see backups that were recorded there.
 */
namespace UFIDA.Retail.Management
{
    using UFIDA.Retail.Utility;

    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Windows.Forms;
    using System.Xml;
    using UFIDA.Retail.Common;

    public class DatabaseBackupManager
    {
        public bool SaveBackupInfo(string databaseName, string backupFilePath)
        {
            try
            {
                // The index file sits in the same backup folder that GetBackupFilePath creates, so
                // a backup made earlier in the run has already created the folder.
                string backupInfoFilePath = GetBackupInfoFilePath();
                XmlDocument backupInfoDoc = new XmlDocument();
                // With no index yet, an empty DatabaseBackups root is built so the lookup below
                // always has a document element to search.
                if (!File.Exists(backupInfoFilePath))
                {
                    XmlElement root = backupInfoDoc.CreateElement("DatabaseBackups");
                    backupInfoDoc.AppendChild(root);
                }
                else
                {
                    backupInfoDoc.Load(backupInfoFilePath);
                }

                XmlElement backupNode = GetDatabaseBackupNode(backupInfoDoc, backupFilePath);
                string backupName = GetBackupName(backupFilePath);
                backupNode.Attributes["Name"].Value = backupName;
                // DateTime.ToString() uses the current culture and whole seconds; the clean-up
                // methods read this value back to compare dates.
                backupNode.Attributes["BackupTime"].Value = DateTime.Now.ToString();
                backupNode.Attributes["FilePath"].Value = backupFilePath;
                backupInfoDoc.Save(backupInfoFilePath);
                return true;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                return true;
            }
        }

        private string GetBackupInfoFilePath()
        {
            string installDir = AppConfig.Instance.InstallDir;
            string databaseBackupDirectory = System.IO.Path.Combine(installDir, ApplicationConstraints.DatabaseBackupDirectory);
            string filePath = System.IO.Path.Combine(databaseBackupDirectory, ApplicationConstraints.DatabaseBackupInfoFileName);
            return filePath;
        }

        private XmlElement GetDatabaseBackupNode(XmlDocument doc, string backupFilePath)
        {
            // The lookup searches only direct children of the root whose FilePath equals the path,
            // so saving the same path twice updates one element instead of adding another.
            string xPath = string.Format("DatabaseBackup[@FilePath=\"{0}\"]", backupFilePath);
            XmlElement node = doc.DocumentElement.SelectSingleNode(xPath) as XmlElement;
            // A new element is given all three attributes, empty, so the caller can assign through
            // the Attributes indexer without getting null.
            if (node == null)
            {
                node = doc.CreateElement("DatabaseBackup");
                doc.DocumentElement.AppendChild(node);

                XmlAttribute nameAttribute = doc.CreateAttribute("Name");
                node.Attributes.Append(nameAttribute);

                XmlAttribute backupTimeAttribute = doc.CreateAttribute("BackupTime");
                node.Attributes.Append(backupTimeAttribute);

                XmlAttribute filePathAttribute = doc.CreateAttribute("FilePath");
                node.Attributes.Append(filePathAttribute);
            }

            return node;
        }

        private string GetBackupName(string backupFilePath)
        {
            string backupName = System.IO.Path.GetFileName(backupFilePath);
            return backupName;
        }

        public bool BackupDatabase()
        {
            // Without showBackupPath the backup is skipped when one from the same minute already
            // exists (see the overload).
            return BackupDatabase(false);
        }

        public bool AutoBackupDatabase()
        {
            FrmAutoBackupWaiting frmWaiting = new FrmAutoBackupWaiting();
            frmWaiting.Show();
            // Refresh paints the form right away, because the backup below runs on this thread and
            // blocks message processing until it finishes.
            frmWaiting.Refresh();
            bool result = BackupDatabase();
            frmWaiting.Close();
            if (!result)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0001);
                return false;
            }

            // Pruning runs only after a successful backup.
            ClearObsoleteBackup();
            return true;
        }

        private void ClearObsoleteBackup()
        {
            string backupInfoFilePath = GetBackupInfoFilePath();
            if (!System.IO.File.Exists(backupInfoFilePath))
            {
                return;
            }

            XmlDocument backupInfoDoc = new XmlDocument();
            backupInfoDoc.Load(backupInfoFilePath);
            // Entries dated on or after today minus this many days are kept. For example, with 7,
            // a backup from 7 days ago stays and one from 8 days ago is removed.
            int remainDays = SysPara.GetInteger("AutoBackupRemainDays");
            // The //DatabaseBackup path matches these elements at any depth, not only under the
            // root.
            XmlNodeList nodeList = backupInfoDoc.DocumentElement.SelectNodes("//DatabaseBackup");
            foreach (XmlElement node in nodeList)
            {
                DateTime backupTime = Tools.GetDateAttribute(node, "BackupTime");
                if (backupTime.Date >= DateTime.Now.AddDays(-1 * remainDays).Date)
                {
                    continue;
                }

                string backupFilePath = Tools.GetStringAttribute(node, "FilePath");
                // Both the file and its index entry are removed only when the file still exists;
                // an entry whose file is already gone stays in the index.
                if (System.IO.File.Exists(backupFilePath))
                {
                    System.IO.File.Delete(backupFilePath);
                    node.ParentNode.RemoveChild(node);
                }
            }

            backupInfoDoc.Save(backupInfoFilePath);
        }

        public bool BackupDatabaseForExit()
        {
            try
            {
                FormWaiting frmWaiting = new FormWaiting();
                // TopMost is set just long enough to bring the form in front of other windows,
                // then cleared so it does not stay above them.
                frmWaiting.TopMost = true;
                frmWaiting.Show();
                frmWaiting.BringToFront();
                frmWaiting.Refresh();
                frmWaiting.TopMost = false;

                bool isSuccess = BackupDatabase();
                if (!isSuccess)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Management.RES_STR_INFO_0002);
                    return false;
                }

                // Exceptions from either clean-up reach the catch below and make the method return
                // false, even though the backup itself succeeded.
                ClearObsoleteBackup();
                // Runs after the backup so the backup just made is the newest one today and is the
                // one that survives.
                ClearTodayBackup();

                frmWaiting.Close();
                return true;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                Logger.WriteLine(e.StackTrace);
                return false;
            }
        }

        private void ClearTodayBackup()
        {
            try
            {
                string backupInfoFilePath = GetBackupInfoFilePath();
                if (!System.IO.File.Exists(backupInfoFilePath))
                {
                    return;
                }

                XmlDocument backupInfoDoc = new XmlDocument();
                backupInfoDoc.Load(backupInfoFilePath);
                XmlNodeList nodeList = backupInfoDoc.DocumentElement.SelectNodes("//DatabaseBackup");
                // SortedList orders today's entries by time, oldest first. Two entries with the
                // same time make Add throw; the catch below then logs it and nothing is saved.
                SortedList<DateTime, XmlElement> todayBackups = new SortedList<DateTime, XmlElement>();
                foreach (XmlElement node in nodeList)
                {
                    DateTime backupTime = Tools.GetDateAttribute(node, "BackupTime");
                    if (backupTime.Date < DateTime.Now.Date)
                    {
                        continue;
                    }

                    if (backupTime.Date > DateTime.Now.Date)
                    {
                        continue;
                    }

                    todayBackups.Add(backupTime, node);
                }

                // Removes the oldest entry until one is left. For example, with backups at 09:00,
                // 12:00 and 18:00, the first two are deleted and only 18:00 remains.
                while (todayBackups.Count > 1)
                {
                    XmlElement node = todayBackups.Values[0];
                    string backupFilePath = Tools.GetStringAttribute(node, "FilePath");
                    System.IO.File.Delete(backupFilePath);
                    node.ParentNode.RemoveChild(node);
                    todayBackups.Remove(todayBackups.Keys[0]);
                }

                backupInfoDoc.Save(backupInfoFilePath);
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                Logger.WriteLine(e.StackTrace);
            }
        }

        private string GetBackupFilePath()
        {
            string installDir = AppConfig.Instance.InstallDir;
            string databaseBackupDirectory = System.IO.Path.Combine(installDir, ApplicationConstraints.DatabaseBackupDirectory);
            if (!System.IO.Directory.Exists(databaseBackupDirectory))
            {
                System.IO.Directory.CreateDirectory(databaseBackupDirectory);
            }

            DateTime timeNow = DateTime.Now;
            // The name is the local time as yyyyMMddHHmmss plus .bak, 18 characters. Padding every
            // part after the year to two digits keeps names the same length, so they sort by time;
            // 9:05 becomes 0905.
            string filePath = string.Format("{0}\\{1}{2}{3}{4}{5}{6}.bak",
                databaseBackupDirectory,
                timeNow.Year,
                timeNow.Month.ToString().PadLeft(2, '0'),
                timeNow.Day.ToString().PadLeft(2, '0'),
                timeNow.Hour.ToString().PadLeft(2, '0'),
                timeNow.Minute.ToString().PadLeft(2, '0'),
                timeNow.Second.ToString().PadLeft(2, '0'));
            return filePath;
        }

        public bool BackupDatabase(bool showBackupPath)
        {
            try
            {
                string backupFilePath = GetBackupFilePath();

                if(!showBackupPath)
                {
                    string databaseBackupDirectory = System.IO.Path.Combine(AppConfig.Instance.InstallDir, ApplicationConstraints.DatabaseBackupDirectory);
                    string backupFileName = System.IO.Path.GetFileName(backupFilePath);

                    // The first 12 characters of the name are year through minute, so the search
                    // finds any backup made in the same minute. A name from GetBackupFilePath is
                    // always longer than 12 characters.
                    if (backupFileName.Length > 12)
                    {
                        string[] files = System.IO.Directory.GetFiles(databaseBackupDirectory, backupFileName.Substring(0, 12) + "*.bak");
                        if (files.Length > 0)
                        {
                            // An existing backup from this minute counts as success, and nothing
                            // is written to the index.
                            return true;
                        }
                    }
                }

                // The timeout is changed only if the connection string contains exactly "Connect
                // Timeout=30"; otherwise the string is used as it is.
                string connectionString = SysPara.ConnectionString.Replace("Connect Timeout=30", string.Format("Connect Timeout={0}", AppConfig.Instance.BackupConnectionTimeout));
                string databaseName = AppConfig.Instance.DatabaseName;
                SQLServerAgent agent = new SQLServerAgent();

                CursorHelper.SetCursorWaiting();
                bool isSuccess = agent.BackupDatabase(connectionString, databaseName, backupFilePath, AppConfig.Instance.BackupConnectionTimeout);
                if (isSuccess)
                {
                    // The result of SaveBackupInfo is not checked, so a backup whose index entry
                    // fails to save is still reported as successful, and the clean-up methods will
                    // not see it.
                    SaveBackupInfo(databaseName, backupFilePath);
                    if (showBackupPath)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_Management.RES_STR_INFO_0003 + backupFilePath);
                    }
                    return true;
                }

                return false;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                Logger.WriteLine(e.StackTrace);
                return false;
            }
        }
    }
}

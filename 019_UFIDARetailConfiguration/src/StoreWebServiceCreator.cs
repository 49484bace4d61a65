/*
 * Sets up the store-end web service as an IIS virtual directory under the site bound to ":80:"
 * (via the IIS metabase), pointing at the store web-service folder under the application root.
 * Both entry points run the same sequence. First they check IIS and re-register ASP.NET 2.0 if
 * needed, then confirm the folder exists and call SQLServerAgent.GrandLogin for the ASP.NET worker
 * accounts, then create or update the virtual directory. Create is interactive: it shows messages
 * and asks before updating an existing directory. CreateForStart is silent and leaves an existing
 * directory untouched. The static appPoolId is the one pool name used both when creating and when
 * updating.
 */
using System;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Security.Principal;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;


namespace UFIDA.Retail.Configuration
{
    public class StoreWebServiceCreator
    {
        /// <summary>
        /// Pool name shared by CreateDirecory and UpdateDirectory, so a created directory and a
        /// later update both point at the same pool.
        /// </summary>
        private static string appPoolId = "U8连锁零售管理系统门店端应用程序池";

        #region properties
        private string _directoryName;
        public string DirectoryName
        {
            get { return _directoryName; }
            set { _directoryName = value; }
        }
        #endregion

        #region public methods
        /// <summary>
        /// Returns false at the first failing step. The IIS check must come first because it also
        /// locates the site root that every later step reads.
        /// </summary>
        public bool Create()
        {
            bool checkResult = CheckIIS(true);
            if (!checkResult) return false;

            Tracer.WriteLine("门店Web服务路径");
            string s_directory = GetStoreWSRootPath();
            if (!Directory.Exists(s_directory))
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0006);
                return false;
            }
            Tracer.WriteLine("ASP.NET 辅助进程(aspnet_wp.exe)的帐户...");
            GrandASPNET();
            string directoryName = ApplicationConstraints.StoreWSDirectory;
            // The name alone is not enough: only a child whose KeyType is IIsWebVirtualDir counts
            // as existing, and any other child of the same name leads to the create path.
            bool isExisting = IsDirectoryExist(directoryName);
            if (!isExisting)
            {
                Tracer.WriteLine("创建虚拟目录...");
                return CreateDirecory(true);
            }
            else
            {
                Tracer.WriteLine("更新路径...");
                return UpdateDirectory();
            }
        }

        /// <summary>
        /// Silent variant of Create: messages are suppressed, and an existing virtual directory is
        /// reported as success without any update.
        /// </summary>
        public bool CreateForStart()
        {
            bool checkResult = CheckIIS(false);
            if (!checkResult) return false;

            string s_directory = GetStoreWSRootPath();
            if (!Directory.Exists(s_directory))
            {
                return false;
            }
            GrandASPNET();
            string directoryName = ApplicationConstraints.StoreWSDirectory;
            bool isExisting = IsDirectoryExist(directoryName);
            if (!isExisting)
            {
                return CreateDirecory(false);
            }
            return true;
        }
        #endregion

        #region private methods

        /// <summary>
        /// Both accounts are attempted even if the first fails, because &amp;= does not
        /// short-circuit. A failure is only traced and does not stop setup.
        /// </summary>
        private void GrandASPNET()
        {
            SQLServerAgent agent = new SQLServerAgent();
            // 授权登录名
            string accout = System.IO.Path.Combine(Environment.MachineName, "ASPNET");

            string conStr = AppConfig.Instance.GetConnectionString();
            bool r = agent.GrandLogin(conStr, accout);
            r &= agent.GrandLogin(conStr, @"NT AUTHORITY\NETWORK SERVICE");
            if (!r)
                Tracer.WriteLine("ASP.NET 辅助进程(aspnet_wp.exe)的帐户" + agent.ErrorMessage);
        }

        private string GetStoreWSRootPath()
        {
            return Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.StoreWSDirectory);
        }


        //修改
        private bool UpdateDirectory()
        {
            // Answering No leaves IIS unchanged and makes Create return false.
            DialogResult result = RetailMessageBox.ShowQuestion(UFIDA_Retail_Configuration.RES_STR_INFO_0007);
            if (DialogResult.No == result)
                return false;

            string directory = GetStoreWSRootPath();
            string directoryName = ApplicationConstraints.StoreWSDirectory;
            try
            {
                DirectoryEntry webRootEntry = GetDefaultWebSiteRootEntry();
                Tracer.WriteLine("UpdateDirectory");
                // Find throws if the directory has vanished since IsDirectoryExist ran; the catch
                // below turns that into an error message and false.
                DirectoryEntry webRootChildEntry = webRootEntry.Children.Find(directoryName, "IIsWebVirtualDir");
                webRootChildEntry.Properties["Path"].Value = directory;
                // The pool is assigned only if it could be found or created; otherwise only the
                // new Path is committed.
                if (UpdateAppPool(appPoolId))
                {
                     Tracer.WriteLine(appPoolId);
                     webRootChildEntry.Properties["AppPoolId"][0] = appPoolId;
                     webRootChildEntry.Properties["AppIsolated"][0] = 2;
                }
                webRootChildEntry.CommitChanges();
                RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0008);
                return true;
            }
            catch(Exception e)
            {
                Logger.WriteLine("UpdateDirectory:" + e.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0009);
                return false;
            }
        }

        /// <summary>
        /// isShowMessage only controls dialogs. Success and failure are still reported through the
        /// return value and the log.
        /// </summary>
        private bool CreateDirecory(bool isShowMessage)
        {
            string directory = GetStoreWSRootPath();
            string directoryName = ApplicationConstraints.StoreWSDirectory;

            try
            {
                DirectoryEntry webRootEntry = GetDefaultWebSiteRootEntry();
                DirectoryEntry newVDir = webRootEntry.Children.Add(directoryName, "IIsWebVirtualDir");
                // On OS version 5.0 the path is set through InvokeSet and no application pool is
                // assigned. All other versions use the Properties collection and the shared pool.
                if (Environment.OSVersion.Version.Major == 5 && Environment.OSVersion.Version.Minor == 0 )
                {
                    newVDir.InvokeSet("Path", new object[] { directory });
                }
                else
                {
                    newVDir.Properties["Path"].Value = directory;
                    // CreateAppPool adds a new pool and fails if a pool of that name already
                    // exists, so the directory keeps its default pool in that case.
                    if (CreateAppPool(appPoolId))
                    {
                       newVDir.Properties["AppPoolId"][0] = appPoolId;
                       newVDir.Properties["AppIsolated"][0] = 2;
                    }
                }
                newVDir.CommitChanges();
                // AppCreate runs after CommitChanges, so the directory already exists in the
                // metabase when it is made an application.
                newVDir.Invoke("AppCreate", new object[] { true }); //AppCreate

                // Errors inside ChangeProcessModel are caught there, so a failed machine.config
                // edit gives at most a warning and the directory is still reported as created.
                ChangeProcessModel(isShowMessage);
                if (isShowMessage)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Configuration.RES_STR_INFO_0010);
                }
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                if (isShowMessage)
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0011);
                }
                return false;
            }
        }

        /// <summary>
        /// Edits the ASP.NET 2.0 machine.config, found under the parent of the system directory
        /// (for example C:\Windows\System32 gives
        /// C:\Windows\Microsoft.NET\Framework\v2.0.50727\CONFIG).
        /// </summary>
        private void ChangeProcessModel(bool isShowMessage)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                string machinePath = Path.Combine(new DirectoryInfo(Environment.SystemDirectory).Parent.FullName, @"Microsoft.NET\Framework\v2.0.50727\CONFIG\machine.config");
                doc.Load(machinePath);
                XmlNode node = doc.SelectSingleNode("configuration/system.web/processModel");
                if (node != null)
                {
                    // The attribute is added when absent so that the assignment below never
                    // indexes a null attribute.
                    if (node.Attributes["userName"] == null)
                    {
                        XmlAttribute xmlAttr = doc.CreateAttribute("userName");
                        node.Attributes.Append(xmlAttr);
                    }

                    node.Attributes["userName"].Value = "SYSTEM";
                }
                // The file is saved even when no processModel node was found, in which case it is
                // written back unchanged.
                doc.Save(machinePath);
            }
            catch (Exception se)
            {
                Logger.WriteLine(se.Message);
                if (isShowMessage)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0012);
                }
            }
        }

        /// <summary>
        /// Returns true only when both the W3SVC entry and a ":80:" site root are found. Any
        /// exception gives the same warning as a missing IIS.
        /// </summary>
        private bool CheckIIS(bool isShowMessage)
        {
            try
            {
                DirectoryEntry isEntry = GetIISDirectoryEntry();
                if (isEntry == null)
                {
                    if (isShowMessage)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0013);
                    }
                    return false;
                }
                DirectoryEntry wwEntry = GetDefaultWebSiteRootEntry();
                Tracer.WriteLine("GetDefaultWebSiteRootEntry");
                if (wwEntry == null)
                {
                    if (isShowMessage)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0014);
                    }
                    return false;
                }
                Tracer.WriteLine("注册Framework 2.0");
                // Runs only after the site root is confirmed, because RegIIS reads that entry's
                // ScriptMaps.
                RegIIS(wwEntry);
                return true;
            }
            catch (Exception se)
            {
                Logger.WriteLine("CheckIIS :" + se.Message);
                if (isShowMessage)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Configuration.RES_STR_INFO_0013);
                }
                return false;
            }
        }

        /// <summary>
        /// Re-registers ASP.NET 2.0 when any ".asmx," script map does not mention v2.0.50727. For
        /// example, a map containing "v1.1.4322" triggers it, while a 2.0 map does not. It stops
        /// after the first run, so aspnet_regiis runs at most once.
        /// </summary>
        private void RegIIS(DirectoryEntry d)
        {
            PropertyValueCollection maps = d.Properties["ScriptMaps"];
            for (int i = 0; i < maps.Count; i++)
            {
                string val = maps[i].ToString();
                if (val.ToLower().StartsWith(".asmx,") && val.IndexOf("v2.0.50727") == -1)
                {
                    RunExeFile("aspnet_regiis.exe", "-r", Path.Combine(Directory.GetParent(Environment.SystemDirectory).FullName, @"Microsoft.NET\Framework\v2.0.50727"));
                    return;
                }
            }
        }

        private DirectoryEntry GetIISDirectoryEntry()
        {
            return new DirectoryEntry(string.Format(@"IIS://{0}/W3SVC", Environment.MachineName));
        }

        /// <summary>
        /// The name comparison is case-sensitive. KeyType may come back as an array or a single
        /// string; for an array its first element is used.
        /// </summary>
        private bool IsDirectoryExist(string directoryName)
        {
            DirectoryEntry webRootEntry = GetDefaultWebSiteRootEntry();
            foreach (DirectoryEntry childEntry in webRootEntry.Children)
            {
                if (childEntry.Name == directoryName)
                {
                    string keytype = null;
                    if (childEntry.Properties["KeyType"].Value is System.Array)
                    {
                        keytype = ((System.Array)childEntry.Properties["KeyType"].Value).GetValue(0).ToString();
                    }
                    if (childEntry.Properties["KeyType"].Value is string)
                    {
                        keytype = childEntry.Properties["KeyType"].Value.ToString();
                    }
                    if (keytype == "IIsWebVirtualDir")
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Walks the W3SVC children and considers only names of exactly one digit from 1 to 9. "1"
        /// qualifies, but "0", "10" and "AppPools" do not. The first such site whose first binding
        /// is exactly ":80:" wins, and its "Root" virtual directory is returned. It returns null if
        /// none match.
        /// </summary>
        private DirectoryEntry GetDefaultWebSiteRootEntry()
        {
            Tracer.WriteLine("Get default web site root entry...");
            DirectoryEntry webRootEntry = new DirectoryEntry(string.Format(@"IIS://{0}/W3SVC", Environment.MachineName));
            foreach (DirectoryEntry e in webRootEntry.Children)
            {
                Tracer.WriteLine(e.Name);
                if (e.Name.Length == 1 && "123456789".Contains(e.Name))
                {
                    Tracer.WriteLine("Invoke Get...");
                    // ServerBindings may be multi-valued; an array result is reduced to its first
                    // element, otherwise the property value is used directly.
                    object result = e.Invoke("Get", new object[] { "ServerBindings" });
                    string serverbinding = "";
                    if (result is System.Array)
                    {
                        System.Array arrayResult = (System.Array)result;
                        serverbinding = arrayResult.GetValue(0).ToString();
                    }
                    else
                    {
                        serverbinding = e.Properties["ServerBindings"].Value.ToString();
                    }
                    Tracer.WriteLine(serverbinding);

                    if (serverbinding == ":80:")
                    {
                        Tracer.WriteLine(Environment.OSVersion.Version.Major.ToString());
                        // The site is started only when the OS major version is below 6.
                        if (Environment.OSVersion.Version.Major < 6)
                        {
                            Tracer.WriteLine("Invoke start...");
                            e.Invoke("Start", null);
                        }
                        DirectoryEntry webRootChildEntry = e.Children.Find("Root", "IIsWebVirtualDir");
                        return webRootChildEntry;
                    }
                }
            }
            Tracer.WriteLine("return null");
            return null;
        }

        /// <summary>
        /// Runs the program from the working directory with a hidden window and blocks until it
        /// exits. Exceptions are logged and swallowed, and the exit code is not examined, so
        /// callers cannot tell whether it succeeded.
        /// </summary>
        public void RunExeFile(string fileName,string strParam,string workingDirectory)
        {
            try
            {
                System.Diagnostics.Process aProcess = new System.Diagnostics.Process();
                aProcess.StartInfo.FileName = Path.Combine(workingDirectory,fileName);
                aProcess.StartInfo.WorkingDirectory = workingDirectory;
                // Arguments are set only when the parameter is neither empty nor null.
                if(strParam!=string.Empty && strParam!=null)
                {
                    aProcess.StartInfo.Arguments =strParam;
                }
                aProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                aProcess.Start();
                aProcess.WaitForExit();
            }
            catch (Exception se)
            {
                Logger.WriteLine(se.Message);
            }
        }
        #endregion

        #region resetting app pool of IIS
        
        /// <summary>
        /// Adds a new pool under the local AppPools node and commits it. Any exception, including a
        /// name already in use, is logged and reported as false.
        /// </summary>
        public static bool CreateAppPool(string AppPoolId) 
        {
            string sAppPoolId = AppPoolId;
            try
            {
                DirectoryEntry objAppPools = new DirectoryEntry("IIS://localhost/W3SVC/AppPools");

                DirectoryEntry NewAppPool = objAppPools.Children.Add(sAppPoolId, "IIsApplicationPool");
                NewAppPool.Properties["AppPoolIdentityType"][0] = 0;
                NewAppPool.CommitChanges();
            }
            catch(Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reuses the first child whose schema class is IIsApplicationPool and whose name matches,
        /// or adds one if none is found. The identity type is then set and committed either way, so
        /// the call works both for existing and missing pools.
        /// </summary>
        public static bool UpdateAppPool(string AppPoolId)
        {
            string sAppPoolId = AppPoolId;
            try
            {
                DirectoryEntry objAppPools = new DirectoryEntry("IIS://localhost/W3SVC/AppPools");

                    DirectoryEntry newEntry = null;
                    foreach (DirectoryEntry entry in objAppPools.Children)
                    {
                        if (entry.SchemaClassName.Equals("IIsApplicationPool") && entry.Name.Equals(sAppPoolId))
                        {
                            newEntry = entry;
                            break;
                        }
                    }
                    if (newEntry == null)
                    {
                        newEntry = objAppPools.Children.Add(sAppPoolId, "IIsApplicationPool");
                    }
                newEntry.Properties["AppPoolIdentityType"][0] = 0;
                newEntry.CommitChanges();
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
            return true;
        }
        
        #endregion
    }
}

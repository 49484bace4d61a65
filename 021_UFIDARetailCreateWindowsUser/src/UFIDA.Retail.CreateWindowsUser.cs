/*
 * Manages local Windows accounts through the WinNT ADSI provider and gives an account SQL Server
 * access. CreateNTUser asks IsExists first, creates the account and adds it to the local
 * Administrators group only when it is absent, then calls CreateSqlUser either way, which runs an
 * embedded script against master. Addenvoice separately appends J1 to a comma-separated Model
 * attribute in an XML file. Failures are caught inside each method and become false, an event log
 * entry, or nothing.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Data.SqlClient;
using UFIDA.Retail.DataExchange;
using System.IO;
using System.Reflection;
using System.Diagnostics;

namespace UFIDA.Retail.CreateWindowsUser
{
    public class User
    {
        private static bool CreateSqlUser(string userName)
        {
            // Stays false unless every step through ExecuteNonQuery succeeds; exceptions are
            // logged under a fixed source name, not rethrown.
            bool returnVal = false;
            try
            {
                // If this resource name is missing, the stream is null and the StreamReader
                // constructor throws, which reaches the catch.
                string path = "UFIDA.Retail.CreateWindowsUser.RunSql.txt";
                string sql = string.Empty;
                using (Stream s = Assembly.GetExecutingAssembly().GetManifestResourceStream(path))
                {
                    StreamReader sr = new StreamReader(s);

                    sql = sr.ReadToEnd();

                    sr.Close();
                }

                // The script is a composite format string: {0} becomes the machine name and {1}
                // the user name, so any literal braces in it must be doubled.
                sql = string.Format(sql, Environment.MachineName, userName);
                
                // 连锁系统中配置文件中的连接字符串是公司节点的连接字符串，需要先找到用户名和密码等信息，再找到master信息，拼接后再执行sql
                ServerConfig SC = ServerConfig.GetConfigObject();
                using (SqlConnection conn = new SqlConnection(SC.GetBackConnectionString("master")))
                {
                    conn.Open();

                    using (SqlCommand command = new SqlCommand(sql, conn))
                    {
                        // The whole script goes as a single command, so it cannot contain GO batch
                        // separators.
                        command.ExecuteNonQuery();
                    }

                    conn.Close();
                }

                returnVal = true;
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry("UFIDA.Retail.CreateWindowsUser", ex.Message);
            }

            return returnVal;
        }

        /// <summary>
        /// 添加一个新NT系统的用户
        /// </summary>
        /// <param name="userName">用户名</param>
        /// <param name="userPassword">用户密码</param>
        /// <returns>添加是否成功</returns>
        public static bool CreateNTUser(string userName, string userPassword, string desc)
        {
            // Ends up as CreateSqlUser's result alone; any exception while creating the Windows
            // account is logged and leaves it false.
            bool rs = false;

            DirectoryEntry localPC = null;

            try
            {
                //绑定到本地SAM
                localPC = new DirectoryEntry("WinNT://" + Environment.MachineName);

                // An existing account keeps its password, properties and groups unchanged; only
                // the SQL step runs.
                if (!IsExists(userName))
                {
                    // Main passes an empty string, so its call always uses this fixed default.
                    if (string.IsNullOrEmpty(userPassword))
                    {
                        userPassword = "<DEFAULT_PASSWORD>";
                    }
                    //添加一个用户
                    DirectoryEntry newUser = localPC.Children.Add(userName, "User");
                    
                    //设定一系列属性
                    newUser.Properties["FullName"].Add(userName);
                    newUser.Invoke("SetPassword", new object[] { userPassword });
                    newUser.Invoke("Put", new object[] { "Description", desc });
                    //密码永不过期
                    newUser.Invoke("Put", new object[] { "UserFlags", 66049 });

                    //保存
                    newUser.CommitChanges();

                    //添加到管理员组
                    DirectoryEntry grp;

                    // The group add uses the new user's ADsPath and comes after CommitChanges,
                    // since the account must exist before it can join.
                    grp = localPC.Children.Find("Administrators", "group");

                    if (grp.Name != "")
                        grp.Invoke("Add", new object[] { newUser.Path.ToString() });
                }
                //添加Sql服务器的登录名及建用户等过程
                rs = CreateSqlUser(userName);
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry(AppDomain.CurrentDomain.FriendlyName, ex.Message);
            }

            return rs;
        }

        /// <summary>
        /// 在U8DRP_Model.xml中添加模块J1
        /// </summary>
        public static void Addenvoice()
        {
            // Any failure, such as an unwritable file or bad XML, is silently ignored; a missing
            // file is simply skipped.
            try
            {
                string path = @"C:\Windows\System32\U8DRP_Model.xml";
                // IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one, so a 64-bit process
                // uses the SysWOW64 copy.
                if (IntPtr.Size == 4)
                {//32位
                    path = @"C:\Windows\System32\U8DRP_Model.xml";
                }
                else
                { //64位
                    path = @"C:\Windows\SysWOW64\U8DRP_Model.xml";
                }
                if (File.Exists(path))
                {
                    System.Xml.XmlDocument document = new System.Xml.XmlDocument();
                    document.Load(path);
                    String Model = document.DocumentElement.GetAttribute("Model");
                    // Tokens are matched exactly with no trimming: "A,B" becomes "A,B,J1" and is
                    // saved, "A,J1" returns without writing, and " J1" would not match. A missing
                    // attribute reads as "" and becomes ",J1".
                    String[] Models = Model.Split(new string[] { "," }, StringSplitOptions.None);
                    foreach (string s in Models)
                    {
                        if (s == "J1")
                        {
                            return;
                        }
                    }
                    Model += ",J1";
                    document.DocumentElement.SetAttribute("Model", Model);
                    document.Save(path);
                }
            }
            catch
            {
            }
        }


        /// <summary>
        /// 删除指定的NT系统用户名
        /// </summary>
        /// <param name="userName">用户名</param>
        /// <returns>删除是否成功</returns>
        public static bool DelNTUser(string userName)
        {
            try
            {
                // Find throws when no such user exists, so that case returns false through the
                // catch.
                DirectoryEntry localPC = new DirectoryEntry("WinNt://" + Environment.MachineName);

                DirectoryEntry User = localPC.Children.Find(userName, "User");

                localPC.Children.Remove(User);

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 修改Nt系统用户的密码。
        /// </summary>
        /// <param name="userName">用户名</param>
        /// <param name="userPassword">用户密码</param>
        /// <returns>修改是否成功</returns>
        public static bool InitNTPwd(string userName, string userPassword)
        {
            try
            {
                DirectoryEntry localPC = new DirectoryEntry("WinNt://" + Environment.MachineName);

                DirectoryEntry NewUser = localPC.Children.Find(userName, "User");

                // An unknown user or a rejected password throws and yields false; the entries are
                // closed only on the success path.
                NewUser.Invoke("SetPassword", new object[] { userPassword });
                NewUser.CommitChanges();

                NewUser.Close();
                localPC.Close();

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 判断指定的NT系统用户名是否存在
        /// </summary>
        /// <param name="userName">用户名</param>  
        /// <returns>是否存在</returns>
        public static bool IsExists(string userName)
        {
            bool rs = false;
            DirectoryEntry localPC = null;

            try
            {
                localPC = new DirectoryEntry("WinNT://" + Environment.MachineName);
                // Iterate through each child
                foreach (DirectoryEntry child in localPC.Children)
                {
                    // Only entries of class User are compared, case-insensitively, so "irm_pc"
                    // matches "IRM_PC"; a null userName throws here and is logged.
                    if (child.SchemaClassName == "User" && child.Name.ToLower() == userName.ToLower())
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry(AppDomain.CurrentDomain.FriendlyName, ex.Message);
            }

            // Reached when no user matched or enumeration failed; both give false.
            return rs;
        }
    }
}

/*
 * Reads and writes the connection settings for the encryption-device monitor, and starts and stops
 * its Windows service. The settings are attributes on the root element of U8DRP_Model.xml in the
 * system folder; each getter reads the whole file fresh on every call, and the setter loads the
 * file and then saves all four attributes back. Before the U8DRP_DogMonitor service starts, the
 * U8AuthServer and U8AllAuthServer services are restarted.
 */
using System;
using System.IO;
using System.Xml;
using System.ServiceProcess;

namespace JALRORO.U8DRP.Tools.Setting.DogMonitorSet
{
	internal class Set
	{
		public Set()
		{
		}

		/// <summary>
		/// Returns a four-element array: [0] Server, [1] MasterServer, [2] SlaverServer and [3] the
		/// hot-standby flag as "true" or "false". Any exception is swallowed, so a missing file or
		/// bad XML yields three empty strings and "false".
		/// </summary>
		public static string[] GetDogServerInfos()
		{
			string server = "";
            string masterServer = "";
            string slaverServer = "";
            string supportHotStandby = "false";

			#region 获取配置中，加密机服务器的IP地址
			string filepath;
			FileStream fs;
			StreamReader sr;
			string downloadset;

			// If an exception occurs partway through, the values already read are kept and the
			// rest stay at their defaults.
			try
			{
				filepath = Environment.GetFolderPath(Environment.SpecialFolder.System) 
					+ "\\U8DRP_Model.xml"; 
				fs = new FileStream(filepath,FileMode.Open);
				sr = new StreamReader(fs);	
				downloadset = sr.ReadToEnd();		
				sr.Close();	
				fs.Close();

				XmlDocument doc = new XmlDocument() ;
				// With no resolver, loading does not fetch external DTDs or entities that the file
				// refers to.
				doc.XmlResolver = null;
				doc.LoadXml(downloadset);

				server = doc.DocumentElement.GetAttribute("Server");
				if (server == null)
					server = "";

                masterServer = doc.DocumentElement.GetAttribute("MasterServer");
                if (masterServer == null)
                    masterServer = "";

                slaverServer = doc.DocumentElement.GetAttribute("SlaverServer");
                if (slaverServer == null)
                    slaverServer = "";

			    supportHotStandby = doc.DocumentElement.GetAttribute("SupportHotStandby");
                if (supportHotStandby == null)
			        supportHotStandby = "";
                // Normalises the flag. A stored "1" becomes true. "True" or "true", which
                // bool.TryParse accepts in any case, also become true. Anything else, such as
                // "yes" or an empty string, fails the parse and becomes false.
                if (supportHotStandby == "1")
                    supportHotStandby = "true";
			    bool bSupportHotStandby = false;
			    bool.TryParse(supportHotStandby, out bSupportHotStandby);
                supportHotStandby = bSupportHotStandby ? "true" : "false";
			}
			catch
			{
				
			}
			#endregion


            string[] infos = new string[4];
		    infos[0] = server;
            infos[1] = masterServer;
            infos[2] = slaverServer;
            infos[3] = supportHotStandby;

            return infos;
		}

        /// <summary>
        /// 获取配置中，加密机服务器的IP地址
        /// </summary>
        public static string GetDogServer()
        {
            string server = "";
            #region 获取配置中，加密机服务器的IP地址
            try
            {
                string filepath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    + "\\U8DRP_Model.xml";
                FileStream fs = new FileStream(filepath, FileMode.Open);
                StreamReader sr = new StreamReader(fs);
                string downloadset = sr.ReadToEnd();
                sr.Close();
                fs.Close();

                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(downloadset);

                // The attribute is returned unchanged, even when the caller has hot standby
                // enabled.
                server = doc.DocumentElement.GetAttribute("Server");
                if (server == null)
                    server = "";
            }
            catch
            {

            }
            #endregion
            return server;
        }

        /// <summary>
        /// 获取配置中，加密机服务器的IP地址
        /// </summary>
        /// <param name="isMaster">为TURE时返回主加密服务器地址，否则返回备用加密服务器地址</param>
        public static string GetDogServer(bool isMaster)
        {
            string server = "";
            #region 获取配置中，加密机服务器的IP地址
            try
            {
                string filepath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    + "\\U8DRP_Model.xml";
                FileStream fs = new FileStream(filepath, FileMode.Open);
                StreamReader sr = new StreamReader(fs);
                string downloadset = sr.ReadToEnd();
                sr.Close();
                fs.Close();

                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(downloadset);

                string supportHotStandby = doc.DocumentElement.GetAttribute("SupportHotStandby");
                if (supportHotStandby == null)
                    supportHotStandby = "";
                if (supportHotStandby == "1")
                    supportHotStandby = "true";
                bool bSupportHotStandby = false;
                bool.TryParse(supportHotStandby, out bSupportHotStandby);

                if (isMaster)
                {
                    if (bSupportHotStandby)
                    {
                        server = doc.DocumentElement.GetAttribute("MasterServer");
                    }
                    else
                    {
                        server = doc.DocumentElement.GetAttribute("Server");
                    }
                }
                else
                {
                    server = doc.DocumentElement.GetAttribute("SlaverServer");
                }
                if (server == null)
                    server = "";
            }
            catch
            {

            }
            #endregion
            return server;
        }

	    /// <summary>
	    /// Overwrites all four root attributes in one pass. The file must already exist, because
	    /// FileMode.Open does not create it, and any read, parse or save failure is ignored without
	    /// notice.
	    /// </summary>
	    public static void SetDogServer(string server, string masterServer, string slaverServer, bool supportHotStandby)
		{
			FileStream fs = null;
            StreamReader sr = null;
            try
            {
                #region 设置配置中，加密机服务器的IP地址
                string filepath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    + "\\U8DRP_Model.xml";
                fs = new FileStream(filepath, FileMode.Open);
                sr = new StreamReader(fs);
                string downloadset = sr.ReadToEnd();
                // The reader and stream are closed before doc.Save reopens the same path for
                // writing.
                sr.Close();
                fs.Close();

                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(downloadset);

                doc.DocumentElement.SetAttribute("Server", server);
                doc.DocumentElement.SetAttribute("MasterServer", masterServer);
                doc.DocumentElement.SetAttribute("SlaverServer", slaverServer);
                // bool.ToString writes "True" or "False", which the getters read back through
                // bool.TryParse.
                doc.DocumentElement.SetAttribute("SupportHotStandby", supportHotStandby.ToString());

                doc.Save(filepath);
                #endregion
            }
            catch
			{
   
			}
            finally
            {
            }
		}

		/// <summary>
		/// 查询U8加密检测的状态
		/// </summary>
		/// <returns>-1=not found; 0=Stopped; 1=Running; 2=Paused; 3=Stopping; 4=Starting; 5=Pausing</returns>
		public static int GetServiceState()
		{
			// Maps the service status to an integer, with -1 when the service cannot be queried.
			ServiceController obj = null;
			int state = -1;
			try
			{
				obj = new ServiceController("U8DRP_DogMonitor");

				if (obj == null)
				{
					return -1;
				}
				// Reading Status on a service that is not installed throws; the catch turns this
				// into -1. ContinuePending is not among the mapped states, so it also yields -1.
				if (obj.Status == ServiceControllerStatus.Stopped)
					state = 0;
				else if (obj.Status == ServiceControllerStatus.Running)
					state = 1;
				else if (obj.Status == ServiceControllerStatus.Paused)
					state = 2;
				else if (obj.Status == ServiceControllerStatus.StopPending)
					state = 3;
				else if (obj.Status == ServiceControllerStatus.StartPending)
					state = 4;
				else if (obj.Status == ServiceControllerStatus.PausePending)
					state = 5;
			}
			catch
			{
				return -1;
			}
			return state;
		}

        public static void Service_Start()
        {
            SetSvr(true);
        }

        public static void Service_Stop()
        {
            SetSvr(false);
        }

        /// <summary>
        /// Starts or stops U8DRP_DogMonitor and blocks until it reaches the target state.
        /// Exceptions from Start, Stop or the wait are not caught here, so they reach the caller of
        /// Service_Start or Service_Stop.
        /// </summary>
        private static void SetSvr(bool start)
        {
            ServiceController svr = new ServiceController("U8DRP_DogMonitor");
            if (svr == null) 
                throw new ApplicationException("U8加密监听服务没有安装或安装错误。");

            if (start)
            {
                // The authorisation services are restarted before the monitor starts. Each of
                // their four waits can take up to two minutes, so this step alone can block for
                // about eight minutes.
                RestartU8Service();

        		svr.Start();
        		// If the two-minute limit passes, WaitForStatus throws a timeout exception to the
        		// caller.
        		svr.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0,2,0));        
            }
            else
            {
        		svr.Stop();
                svr.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(0,2,0));
            }
        }

        /// <summary>
        /// Stops and then starts each authorisation service, waiting up to two minutes for each
        /// change of state. If Stop throws, for example because that service is not running, the
        /// Start for that service is skipped.
        /// </summary>
        private static void RestartU8Service()
        {
            #region 重新启动U8授权服务
            try
            {
                ServiceController svr_auth_server = new ServiceController("U8AuthServer");
                if (svr_auth_server != null)
                {
                    svr_auth_server.Stop();
                    svr_auth_server.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(0, 2, 0));

                    svr_auth_server.Start();
                    svr_auth_server.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 2, 0));
                }
            }
            catch
            { }

            // This service has its own try block, so a failure with U8AuthServer does not stop
            // this restart from being tried.
            try
            {
                ServiceController svr_all_auth_server = new ServiceController("U8AllAuthServer");
                if (svr_all_auth_server != null)
                {
                    svr_all_auth_server.Stop();
                    svr_all_auth_server.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(0, 2, 0));

                    svr_all_auth_server.Start();
                    svr_all_auth_server.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 2, 0));
                }
            }
            catch
            { }
            #endregion
        }
    }
}

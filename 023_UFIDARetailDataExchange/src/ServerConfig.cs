/*
 * Holds the server's settings for the data exchange service and round-trips them through an XML
 * file with XmlSerializer. GetConfigObject and SetConfigObject both call GetConfigFile, which
 * finds the install folder in the local-machine registry (or falls back to the parent of the
 * application folder) and resolves it to a cdxs\bin\App.config path. Once loaded, the object
 * builds SQL Server connection strings from its server, user and database fields. The stored
 * password is kept Base64-encoded, and Decrypt turns it back into plain text each time a
 * connection string is built.
 */
using System;
using System.Xml.Serialization;
using System.IO;

namespace UFIDA.Retail.DataExchange
{
	/// <summary>
	/// Represent the configuration for data exchange server.
	/// </summary>
	[XmlRoot("ServerConfig",Namespace="http://www.ufida.com/Retail",IsNullable=false)]
	public sealed class ServerConfig
	{
		/// <summary>
		/// Registry subkeys searched in order by GetConfigFile: first the two non-Wow6432Node keys
		/// (older name, then newer name), then the two Wow6432Node keys in the same order.
		/// </summary>
		private const string Const_RegistryPath   ="SOFTWARE\\用友网络科技股份有限公司\\用友连锁零售管理系统-零售管理端";
		private const string Const_64RegistryPath ="SOFTWARE\\Wow6432Node\\用友网络科技股份有限公司\\用友连锁零售管理系统-零售管理端";
		private const string Const_RegistryPathNew   ="SOFTWARE\\用友网络科技股份有限公司\\用友U8+连锁零售管理系统-零售管理端";
		private const string Const_64RegistryPathNew ="SOFTWARE\\Wow6432Node\\用友网络科技股份有限公司\\用友U8+连锁零售管理系统-零售管理端";
		private const string Const_ConfigFile = "App.config";

		string m_strConfigPath;
		string m_strLogQPath;
		string m_strBackUpPath;
		string m_strInstallDir;
		DateTime m_dtLastBackuped;
		/// <summary>
		/// Defaults here stay in effect whenever the loaded XML omits the element, because
		/// XmlSerializer first builds the object through the parameterless constructor.
		/// </summary>
		int m_SaveDays = 30;
		bool m_IsDataItemLog;
		bool m_IsCompress;

		string m_strDataServer;
		string m_strDataUser;
		string m_strDataPwd;
		string m_strDataBase;
		string m_strBackDataBase;
		bool m_bSSPI;
		
		bool m_IsResetMySelf  = true;
		int  m_MaxReadThead   = 5;
		int m_MaxWriteThread  = 1;

		bool m_CanCDXS        = true;
		bool m_StoreProcess   = true;
		bool m_StoreCard      = true;
		bool m_TargetManager  = true;
		bool m_PreSale        = true;
		bool m_GiftToken      = true;
		bool m_OweSale        = true;
		int m_ResetDays       = 1; //上次重置距今的天数
		/// <summary>
		/// DateTime.Parse of a time-only string attaches the current date, so only the time-of-day
		/// part of this default carries meaning.
		/// </summary>
		DateTime m_ResetTime  = DateTime.Parse("23:59:59");//自动置时间
		bool m_EInvoice       = true;//门店EInvoice模块加密

		#region ServerConfig construct
		/// <summary>
		/// XmlSerializer uses this constructor, so InstallDir starts as the application base
		/// directory and is replaced only if the XML supplies a value.
		/// </summary>
		public ServerConfig()
		{
			InstallDir = System.AppDomain.CurrentDomain.BaseDirectory;
		}
		/// <summary>
		/// Takes a file path and keeps only its folder as InstallDir. For example,
		/// "D:\\srv\\App.config" gives "D:\\srv". A bare file name like "App.config" yields an
		/// empty folder, and an invalid path makes GetDirectoryName throw; both fall back to the
		/// base directory.
		/// </summary>
		public ServerConfig(string strConfigPath)
		{
			string strPath = null;
			try
			{				
				strPath  =System.IO.Path.GetDirectoryName(strConfigPath);
				if( string.Empty == strPath )
				{
					strPath =System.AppDomain.CurrentDomain.BaseDirectory;
				}				
			}
			catch{strPath =System.AppDomain.CurrentDomain.BaseDirectory;}
			InstallDir = strPath;		
		}
		#endregion

		#region License Management
		[System.ComponentModel.Category("加密信息")]
		public bool CanCDXS
		{
			get { return m_CanCDXS; }
			set { m_CanCDXS = value; }
		}
		[System.ComponentModel.Category("加密信息")]
		public bool StoreProcess
		{
			get { return m_StoreProcess; }
			set { m_StoreProcess = value; }
		}
		[System.ComponentModel.Category("加密信息")]
		public bool StoreCard
		{
			get { return m_StoreCard; }
			set { m_StoreCard = value; }
		}
		[System.ComponentModel.Category("加密信息")]
		public bool TargetManager
		{
			get { return m_TargetManager; }
			set { m_TargetManager = value; }
		}
		[System.ComponentModel.Category("加密信息")]
		public bool PreSale
		{
			get { return m_PreSale; }
			set { m_PreSale = value; }
		}
		[System.ComponentModel.Category("加密信息")]
		public bool GiftToken
		{
			get { return m_GiftToken; }
			set { m_GiftToken = value; }
		}
		[System.ComponentModel.Category("加密信息")]
		public bool OweSale
		{
			get { return m_OweSale; }
			set { m_OweSale = value; }
		}
		#endregion

		#region 数据整合系统变量
		public int MaxReadThead
		{
			get { return m_MaxReadThead; }
			set { m_MaxReadThead = value; }
		}



		/// <summary>
		/// 限制并发写线程数
		/// </summary>
		public int MaxWriteThread
		{
			get { return m_MaxWriteThread; }
			set { m_MaxWriteThread = value; }
		}

		public bool IsResetMySelf
		{
			get { return m_IsResetMySelf; }
			set { m_IsResetMySelf = value; }
		}

		public int ResetDays
		{
			get { return m_ResetDays; }
			set { m_ResetDays = value; }
		}

		public DateTime ResetTime
		{
			get { return m_ResetTime; }
			set { m_ResetTime = value; }
		}


		/// <summary>
		/// 	门店EInvoice模块加密
		/// </summary>
		[System.ComponentModel.Category("加密信息")]
		public bool EInvoice
		{
			get { return m_EInvoice; }
			set { m_EInvoice = value; }
		}

	
		#endregion
        
		#region Server config parameter
		[System.ComponentModel.Category("常规")]
		public bool IsDataItemLog
		{
			get { return m_IsDataItemLog;}
			set { m_IsDataItemLog = value;}
		}
		[System.ComponentModel.Category("常规")]
		public bool IsCompress
		{
			get { return m_IsCompress;}
			set { m_IsCompress = value;}
		}
		[System.ComponentModel.Category("常规")]
		public int SaveDays
		{
			get{return m_SaveDays;}
			set{m_SaveDays = value;}
		}

		[System.ComponentModel.Category("常规")]
		public DateTime LastBackuped
		{
			get{return m_dtLastBackuped;}
			set{m_dtLastBackuped =value;}
		}

		[System.ComponentModel.Category("常规")]
		public string LogQueuePath
		{
			get{return m_strLogQPath;}
			set{m_strLogQPath = value;}
		}
		[System.ComponentModel.Category("常规")]
		public string InstallDir
		{
			get{return m_strInstallDir;}
			set{m_strInstallDir = value;}
		}

		[System.ComponentModel.Category("常规")]
		public string ConfigPath
		{
			get{return m_strConfigPath;}
			set{m_strConfigPath = value; }
		}
		[System.ComponentModel.Category("常规")]		
		public string ConfigFile
		{
			// Plain concatenation with no separator check. ConfigPath "D:\\cfg" gives
			// "D:\\cfg\\App.config", and a null ConfigPath gives "\\App.config". This property and
			// the two path properties below have no setter, so XmlSerializer neither writes nor
			// reads them.
			get{return m_strConfigPath + "\\App.config";}
		}

		[System.ComponentModel.Category("常规")]
		public string BackupPath
		{
			get{return m_strBackUpPath; }
			set{m_strBackUpPath = value; }
		}
		[System.ComponentModel.Category("常规")]
		public string XmlDataSchemaPath
		{
			get{return m_strConfigPath; }
		}

		[System.ComponentModel.Category("常规")]
		public string XmlDataStorePath
		{
			// Derived from ConfigPath in the same way. For example, "D:\\cfg" gives
			// "D:\\cfg\\datastore".
			get { return m_strConfigPath + "\\datastore"; }
		}
		#endregion

		#region Database Configuration
		[System.ComponentModel.Category("数据库")]
		public string DataServer
		{
			get { return m_strDataServer;}
			set { m_strDataServer = value;}
		}
		/// <summary>
		/// Sql server database name.
		/// </summary>
		[System.ComponentModel.Category("数据库")]
		public string DataBase
		{
			get {return m_strDataBase;}
			set {m_strDataBase = value; }
		}

		[System.ComponentModel.Category("数据库")]
		public string BackDataBase
		{
			get {return m_strBackDataBase;}
			set {m_strBackDataBase = value; }
		}
		[System.ComponentModel.Category("数据库")]
		public bool SSPI
		{
			get { return m_bSSPI;}
			set { m_bSSPI = value; }
		}
		/// <summary>
		/// Sql server database username.
		/// </summary>
		[System.ComponentModel.Category("数据库")]
		public string DataUser
		{
			get {return m_strDataUser; }
			set {m_strDataUser = value;}
		}
		
		[System.ComponentModel.Category("数据库")]
		public string DataPassowrd
		{
			get{return m_strDataPwd;}
			set{m_strDataPwd = value;}
		}

		/// <summary>
		/// Opens and closes a connection purely as a probe. It returns true when Open succeeds, and
		/// any failure reaches the caller as an exception, not as a false result.
		/// </summary>
		[System.ComponentModel.Category("加密信息")]
		public static bool TestDataConnection(string DataConnectionString)
		{
			bool b =false;
			using( System.Data.SqlClient.SqlConnection sqlConn = new System.Data.SqlClient.SqlConnection(DataConnectionString))
			{
				try
				{				
					sqlConn.Open();
					b =true;
					sqlConn.Close();				
				}
				catch(System.Data.SqlClient.SqlException sqlErr)
				{
					throw new Exception(sqlErr.Message);
				}
				catch(Exception err)
				{
					throw err;
				}
			}
			return b;

		}

		/// <summary>
		/// Builds the main connection string. With SSPI off it requires server, user and database
		/// to be non-blank after trimming, and it embeds the password after Decrypt. With SSPI on,
		/// the user and password are left out entirely. Both forms set a 60-second connect timeout
		/// and a pool size of 512.
		/// </summary>
		public string GetConnectionString()
		{
			string strConn = "";
			if( m_bSSPI == false )
			{
				if(m_strDataServer == null || 
					m_strDataServer.Trim().Length <= 0 || 
					m_strDataUser == null ||
					m_strDataUser.Trim().Length <= 0	||
					m_strDataBase == null ||
					m_strDataBase.Trim().Length <= 0)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				// Decrypt expects DataPassowrd in Base64 form, as produced by Encrypt. A value
				// that is not valid Base64 throws FormatException here.
				strConn=string.Format("DATA SOURCE={0};INITIAL CATALOG={1};USER ID={2};PASSWORD={3};CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, m_strDataBase, m_strDataUser,Decrypt(m_strDataPwd));
			}
			else
			{
				if(m_strDataServer == null || 
					m_strDataServer.Trim().Length <= 0 || 
					m_strDataBase == null ||
					m_strDataBase.Trim().Length <= 0)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn= string.Format("DATA SOURCE={0};INITIAL CATALOG={1};Integrated Security=SSPI;CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, m_strDataBase);
			} 
			return strConn;
		}
		/// <summary>
		/// Same construction as GetConnectionString, but the catalog is BackDataBase, and that
		/// field is what gets validated instead of DataBase.
		/// </summary>
		public string GetBackConnectionString()
		{
			string strConn = "";
			if( m_bSSPI == false )
			{
				if(m_strDataServer == null || 
					m_strDataServer.Trim().Length <= 0 || 
					m_strDataUser == null ||
					m_strDataUser.Trim().Length <= 0	||
					m_strBackDataBase == null ||
					m_strBackDataBase.Trim().Length <= 0)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn=string.Format("DATA SOURCE={0};INITIAL CATALOG={1};USER ID={2};PASSWORD={3};CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, m_strBackDataBase, m_strDataUser,Decrypt(m_strDataPwd));
			}
			else
			{
				if(m_strDataServer == null || 
					m_strDataServer.Trim().Length <= 0 || 
					m_strBackDataBase == null ||
					m_strBackDataBase.Trim().Length <= 0)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn= string.Format("DATA SOURCE={0};INITIAL CATALOG={1};Integrated Security=SSPI;CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, m_strBackDataBase);
			} 
			return strConn;
		}

		/// <summary>
		/// Fixed catalog name. It is not a public property, so it is never read from or written to
		/// the XML file.
		/// </summary>
		private string m_strDBDataBase = "U8DRP_DataBase";

		/// <summary>
		/// Connects to the fixed catalog above, using the configured server and credentials, with
		/// the same SSPI and password handling as the other builders.
		/// </summary>
		public string GetDataBaseConnectionString()
		{
			string strConn = "";
			if( m_bSSPI == false )
			{
				if(m_strDataServer == null || 
					m_strDataServer.Trim().Length <= 0 || 
					m_strDataUser == null ||
					m_strDataUser.Trim().Length <= 0	||
					m_strDataBase == null ||
					m_strDBDataBase.Trim().Length <= 0)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn=string.Format("DATA SOURCE={0};INITIAL CATALOG={1};USER ID={2};PASSWORD={3};CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, m_strDBDataBase, m_strDataUser,Decrypt(m_strDataPwd));
			}
			else
			{
				if(m_strDataServer == null || 
					m_strDataServer.Trim().Length <= 0 || 
					m_strDBDataBase == null ||
					m_strDBDataBase.Trim().Length <= 0)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn= string.Format("DATA SOURCE={0};INITIAL CATALOG={1};Integrated Security=SSPI;CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, m_strDBDataBase);
			} 
			return strConn;
		}


		/// <summary>
		/// Uses the caller's catalog name without checking it. Only the server and user are checked
		/// for null or empty here, and a value of spaces passes this check.
		/// </summary>
		public string GetBackConnectionString(string dbName)
		{
			string strConn = "";
			if( !m_bSSPI )
			{
				if( string.IsNullOrEmpty(m_strDataServer) || string.IsNullOrEmpty(m_strDataUser)	)
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn=string.Format("DATA SOURCE={0};INITIAL CATALOG={1};USER ID={2};PASSWORD={3};CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, dbName, m_strDataUser,Decrypt(m_strDataPwd));
			}
			else
			{
				if( string.IsNullOrEmpty(m_strDataServer) || string.IsNullOrEmpty(m_strDataUser) )
				{
					throw new Exception("不正确的数据访问连接信息");
				}
				strConn= string.Format("DATA SOURCE={0};INITIAL CATALOG={1};Integrated Security=SSPI;CONNECT TIMEOUT=60;Max Pool Size=512", m_strDataServer, dbName);
			} 
			return strConn;
		}

		/// <summary>
		/// Performs no validation. An empty serverName falls back to DataServer and an empty dbName
		/// falls back to DataBase. For example, (null, "Hist") gives DATA SOURCE set to DataServer
		/// with INITIAL CATALOG=Hist.
		/// </summary>
		public string GetBackConnectionString(string serverName,string dbName)
		{
			string strConn = "";
			if(string.IsNullOrEmpty(serverName))
			{
				serverName =m_strDataServer;
			}
			if(string.IsNullOrEmpty(dbName))
			{
				dbName = m_strDataBase;
			}
			if( !m_bSSPI )
			{
				strConn=string.Format("DATA SOURCE={0};INITIAL CATALOG={1};USER ID={2};PASSWORD={3};CONNECT TIMEOUT=60;Max Pool Size=512", serverName, dbName, m_strDataUser,Decrypt(m_strDataPwd));
			}
			else
			{
				strConn= string.Format("DATA SOURCE={0};INITIAL CATALOG={1};Integrated Security=SSPI;CONNECT TIMEOUT=60;Max Pool Size=512", serverName, dbName);
			} 
			return strConn;
		}
		#endregion

		#region Static Methods
		// Try find configuration file in registry
		private static string GetConfigFile()
		{
			string strPath = string.Empty;          
			Microsoft.Win32.RegistryKey regKey=
				Microsoft.Win32.Registry.LocalMachine.OpenSubKey( Const_RegistryPath );
			// A key that exists but has no subkeys is treated the same as a missing one, so the
			// newer key name is tried next.
			if( null == regKey || (regKey!=null && 0==regKey.SubKeyCount) )
			{
				regKey=
					Microsoft.Win32.Registry.LocalMachine.OpenSubKey( Const_RegistryPathNew );
			}
			if( regKey != null && regKey.SubKeyCount > 0 )
			{
                // Only the first subkey name returned is used, and the install folder is read from
                // its "InstallDir" value.
                regKey = regKey.OpenSubKey( regKey.GetSubKeyNames()[0] );
				if( null != regKey )
				{
					strPath = regKey.GetValue("InstallDir",string.Empty).ToString();
				}
			}
			// The Wow6432Node keys are consulted only when the non-Wow6432Node search produced no
			// path.
			if( string.Empty == strPath )
			{
				regKey=
					Microsoft.Win32.Registry.LocalMachine.OpenSubKey( Const_64RegistryPath);
				if( null == regKey || (regKey!=null && 0==regKey.SubKeyCount) )
				{
					regKey=
						Microsoft.Win32.Registry.LocalMachine.OpenSubKey( Const_64RegistryPathNew );
				}
				if( regKey != null && regKey.SubKeyCount > 0 )
				{
					regKey = regKey.OpenSubKey( regKey.GetSubKeyNames()[0] );
					if( null != regKey )
					{
						strPath = regKey.GetValue("InstallDir",string.Empty).ToString();
					}
				}
				else
				{
					// Used when neither Wow6432Node key has subkeys: the parent of the
					// application's base directory becomes the install root.
					strPath =System.AppDomain.CurrentDomain.BaseDirectory;
					DirectoryInfo di = new DirectoryInfo( strPath );
					if( di.Exists )
					{
						strPath = di.Parent.FullName;
					}
				}
			}
			// The comparison ignores case, so "C:\\App\\CDXS" is kept as is, while "C:\\App"
			// becomes "C:\\App\\cdxs".
			if(!strPath.ToLower().EndsWith("cdxs"))
			{
				strPath+="\\cdxs";
			}
			// For example, "C:\\App\\cdxs" resolves to "C:\\App\\cdxs\\bin\\App.config".
			string strConfigFile =string.Format(@"{0}\bin\{1}",strPath,Const_ConfigFile);


			return strConfigFile;
		}
		/// <summary>
		/// Reads the whole object from the resolved file. A missing file throws from the FileStream
		/// constructor, and malformed XML throws from Deserialize.
		/// </summary>
		public static ServerConfig GetConfigObject()
		{
			string strConfigFile = GetConfigFile();
			XmlSerializer serializer = 
				new XmlSerializer( typeof(ServerConfig) );
			// FileShare.ReadWrite lets the file be opened even while another handle has it open
			// for writing.
			FileStream fs = 
				new FileStream( strConfigFile, 
				FileMode.Open, FileAccess.Read,FileShare.ReadWrite );               
			ServerConfig svrConfig = 
				(ServerConfig) serializer.Deserialize( fs );
			fs.Close();                
			return svrConfig;         
		}

		/// <summary>
		/// A null argument is silently ignored. Otherwise the file at the same resolved path is
		/// fully overwritten with the serialized public read/write properties.
		/// </summary>
		public static void SetConfigObject(ServerConfig oConfig)
		{
			if( null == oConfig )
				return; 
			string strConfigFile = GetConfigFile();
            XmlSerializer serializer = new XmlSerializer( typeof(ServerConfig) );            
			TextWriter writer = new StreamWriter(strConfigFile);
			serializer.Serialize(writer , oConfig);
			writer.Close();
		}
		
		
		#endregion

		#region Help methods
		/// <summary>
		/// Produces Base64 of the UTF-8 bytes; for example, "abc" becomes "YWJj". DataPassowrd must
		/// hold this form for the connection string builders to work.
		/// </summary>
		public static string Encrypt(string text)
		{
			if( null == text) return null;
			return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text));
		}

		/// <summary>
		/// Inverse of Encrypt. "YWJj" returns "abc", and null passes through as null.
		/// </summary>
		public static string Decrypt(string text)
		{
			if( null == text) return null;
			return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text));
		}
		#endregion
	}
}

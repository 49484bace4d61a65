using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataExchange.Front
{
	/// <summary>
	/// One run of the data exchange with the head office (through Agent): the connection and
	/// version check, the store's data items, requesting download items and importing their data
	/// into the store database, uploading upload items and following them until the head office
	/// has taken them. Each step reports through CDXSMessageOutPut; a failure that ends the run
	/// through CDXSShowMessageBox; the end of queued work through CDXSFinished. The state of every
	/// item is kept in the table DataExchangeStatus.
	/// </summary>
	public class CDXSTask
	{
		public event CDXSTaskShowMsgHandler CDXSShowMessageBox;
		public event CDXSTaskMessageHandler CDXSMessageOutPut;
		public event CDXSTaskFinished CDXSFinished;

		private Agent agent;
		private bool isCompressed = true;
		private bool isRequestAll;
		private bool isSecured;
		private bool isContinue = true;
		private bool showDetail = true;
		private bool needRestart;
		private bool isAutoTask;
		private DataItemInfo storeStocksItem;
		/// <summary>Upload items the head office has not taken yet.</summary>
		private ArrayList waitList = new ArrayList();
		private Timer taskTimer;
		private Timer autoTaskTimer;

		public CDXSTask()
			: this(true, false, false)
		{
		}

		/// <param name="compressed">data travels GZip-compressed</param>
		/// <param name="requestAll">download items are requested in full, not since their last download</param>
		/// <param name="autoTask">unattended: messages go to the log only</param>
		public CDXSTask(bool compressed, bool requestAll, bool autoTask)
		{
			this.isCompressed = compressed;
			this.isRequestAll = requestAll;
			this.isAutoTask = autoTask;

			taskTimer = new Timer();
			taskTimer.Interval = 5000;
			taskTimer.Tick += new EventHandler(TaskTimer_Tick);
			autoTaskTimer = new Timer();
			autoTaskTimer.Interval = 5000;
			autoTaskTimer.Tick += new EventHandler(TaskTimer_Tick);
		}

		#region 属性

		public bool IsCompressed
		{
			get { return isCompressed; }
			set { isCompressed = value; }
		}

		public bool IsRequestAll
		{
			get { return isRequestAll; }
			set { isRequestAll = value; }
		}

		public bool IsSecured
		{
			get { return isSecured; }
			set { isSecured = value; }
		}

		/// <summary>False once the head office can no longer be reached in this run.</summary>
		public bool IsContinue
		{
			get { return isContinue; }
			set { isContinue = value; }
		}

		public bool ShowDetail
		{
			get { return showDetail; }
			set { showDetail = value; }
		}

		/// <summary>An item whose content follows the network state was downloaded: the terminal must start again.</summary>
		public bool NeedRestart
		{
			get { return needRestart; }
			set { needRestart = value; }
		}

		/// <summary>The store stock upload item, sent last in a run that uploads.</summary>
		public DataItemInfo StoreStocksItem
		{
			get { return storeStocksItem; }
			set { storeStocksItem = value; }
		}

		/// <summary>Follows the waiting uploads of an interactive run.</summary>
		public Timer TaskTimer
		{
			get { return taskTimer; }
		}

		/// <summary>Follows the waiting uploads of an unattended run.</summary>
		public Timer AutoTaskTimer
		{
			get { return autoTaskTimer; }
		}

		/// <summary>Uploads are still waiting for the head office.</summary>
		public bool IsWorking
		{
			get { return waitList.Count > 0; }
		}

		public bool CanClose
		{
			get { return waitList.Count == 0; }
		}

		#endregion

		#region 连接

		/// <summary>
		/// Connects to the head office and checks the store's registration; false (with the
		/// reason shown) when either fails.
		/// </summary>
		public bool PreDataExchange()
		{
			AppConfig config = AppConfig.Instance;
			agent = new Agent();
			agent.RemoteHost = config.RemoteServer;
			agent.ID = config.UserId;
			agent.RegKey = config.RegKey;
			agent.UICultureName = config.UICultureName;
			if (config.NetworkCredentialEnabled)
			{
				agent.EnableProxy = true;
				agent.ProxyDomain = config.NetworkCredentialDomain;
				agent.ProxyUser = config.NetworkCredentialUserName;
				agent.ProxyPwd = config.NetworkCredentialPassword;
			}
			isContinue = true;
			OutPut(null, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0001, ImageStatus.Information);
			try
			{
				string xmlValidate = agent.ValidateUser(agent.ID, agent.RegKey, config.UseDataService);
				XmlDocument doc = new XmlDocument();
				doc.XmlResolver = null;
				doc.LoadXml(xmlValidate);
				if (doc.DocumentElement.GetAttribute("pass") != "1")
				{
					isContinue = false;
					ShowMessageBox(doc.DocumentElement.GetAttribute("desc"));
					return false;
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine("PreDataExchange: " + AnswerText(ex));
				isContinue = false;
				ShowMessageBox(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0002, config.RemoteServer, AnswerText(ex)));
				return false;
			}
			OutPut(null, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0003, ImageStatus.Successed);
			return true;
		}

		public void CloseNetworkConnection()
		{
			agent = null;
		}

		/// <summary>Stops following the uploads and drops the connection.</summary>
		public void Close()
		{
			taskTimer.Stop();
			autoTaskTimer.Stop();
			waitList.Clear();
			CloseNetworkConnection();
		}

		/// <summary>Starts a new run: nothing waiting, the connection usable again.</summary>
		public void ReSet()
		{
			taskTimer.Stop();
			autoTaskTimer.Stop();
			waitList.Clear();
			isContinue = true;
		}

		/// <summary>The head office's exchange version must be this program's.</summary>
		public bool CheckServerVersion()
		{
			try
			{
				string serverVersion = GetAgent().GetServerVersion();
				if (serverVersion != ProductInformation.InnerVersion)
				{
					ShowMessageBox(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0004, serverVersion, ProductInformation.InnerVersion));
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				isContinue = false;
				ShowMessageBox(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0049, AnswerText(ex)));
				return false;
			}
		}

		/// <summary>Sets this machine's clock to the head office's.</summary>
		public void SyncDateTime()
		{
			try
			{
				if (agent == null)
					return;
				Tools.SetDateTime(agent.GetServerDateTime());
			}
			catch (Exception ex)
			{
				Logger.WriteLine("SyncDateTime: " + AnswerText(ex));
			}
		}

		private Agent GetAgent()
		{
			if (agent == null && !PreDataExchange())
				throw new InvalidOperationException(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0005);
			return agent;
		}

		#endregion

		#region 数据项

		public DataItemCollection GetAllDataItemList()
		{
			return GetAllDataItemList(true);
		}

		/// <summary>
		/// The store's data items as the head office defines them (DataItems/DataItem with Id,
		/// Name, Title, AccessMode Download|Upload, Enabled, ContentType, Format), each with the
		/// state the store recorded; null when they cannot be had (shown when showMsg).
		/// </summary>
		public DataItemCollection GetAllDataItemList(bool showMsg)
		{
			DataItemCollection items = new DataItemCollection();
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.XmlResolver = null;
				doc.LoadXml(GetAgent().GetDataItemList(agent.ID, agent.RegKey));
				foreach (XmlElement node in doc.DocumentElement.SelectNodes("DataItem"))
				{
					DataItemInfo item = new DataItemInfo();
					item.Id = node.GetAttribute("Id");
					item.Name = node.GetAttribute("Name");
					item.Title = node.GetAttribute("Title");
					item.SchemaId = node.GetAttribute("SchemaId");
					item.ContentType = node.GetAttribute("ContentType");
					item.Format = node.GetAttribute("Format");
					item.Enabled = node.GetAttribute("Enabled") != "false";
					item.AccessMode = node.GetAttribute("AccessMode") == "Upload" ? DataItemAccessModeType.Upload : DataItemAccessModeType.Download;
					ReadItemStatus(item);
					items.Add(item);
				}
			}
			catch (Exception ex)
			{
				Logger.WriteLine("GetAllDataItemList: " + AnswerText(ex));
				if (showMsg)
					ShowMessageBox(string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0049, AnswerText(ex)));
				return null;
			}
			return items;
		}

		/// <summary>The item with the state recorded for it now.</summary>
		public DataItemInfo GetDataItemInfo(DataItemInfo item)
		{
			ReadItemStatus(item);
			return item;
		}

		/// <summary>
		/// True when an upload item still holds documents the head office has not taken, so the
		/// store's stocks cannot be replaced by the head office's.
		/// </summary>
		public bool IsExistsNoFinishedVoucher(DataItemCollection items)
		{
			if (items == null)
				return false;
			foreach (DataItemInfo item in items)
			{
				ReadItemStatus(item);
				if (item.AccessMode == DataItemAccessModeType.Upload && item.Name != "StoreStocks"
					&& item.Status != DataItemStatusType.Imported && item.Status != DataItemStatusType.OK
					&& item.Status != DataItemStatusType.Finished && item.Status != DataItemStatusType.DataItemInitiate)
					return true;
			}
			return false;
		}

		private void ReadItemStatus(DataItemInfo item)
		{
			DataTable table = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
				"SELECT fintStatus, fintSize, fdtmLastDownLoaded, fdtmLastUploaded, fdtmLastProcessed FROM DataExchangeStatus WHERE fchrName=@name",
				new SqlParameter("@name", item.Name)).Tables[0];
			if (table.Rows.Count == 0)
			{
				item.Status = DataItemStatusType.DataItemInitiate;
				return;
			}
			DataRow row = table.Rows[0];
			item.Status = (DataItemStatusType)Tools.GetIntColumnValue(row["fintStatus"]);
			item.Size = Tools.GetIntColumnValue(row["fintSize"]);
			if (row["fdtmLastDownLoaded"] != DBNull.Value) item.LastDownloaded = (DateTime)row["fdtmLastDownLoaded"];
			if (row["fdtmLastUploaded"] != DBNull.Value) item.LastUploaded = (DateTime)row["fdtmLastUploaded"];
			if (row["fdtmLastProcessed"] != DBNull.Value) item.LastProcessed = (DateTime)row["fdtmLastProcessed"];
		}

		private void SaveItemStatus(DataItemInfo item, DataItemStatusType status)
		{
			item.Status = status;
			SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text,
				@"DELETE FROM DataExchangeStatus WHERE fchrName=@name;
				  INSERT INTO DataExchangeStatus(fchrName, fchrTitle, fbitDownload, fintStatus, fintSize, fdtmLastDownLoaded, fdtmLastUploaded, fdtmLastProcessed)
				  VALUES(@name, @title, @download, @status, @size, @downloaded, @uploaded, @processed)",
				new SqlParameter("@name", item.Name),
				new SqlParameter("@title", item.Title),
				new SqlParameter("@download", item.AccessMode == DataItemAccessModeType.Download),
				new SqlParameter("@status", (int)status),
				new SqlParameter("@size", item.Size),
				new SqlParameter("@downloaded", DateOrNull(item.LastDownloaded)),
				new SqlParameter("@uploaded", DateOrNull(item.LastUploaded)),
				new SqlParameter("@processed", DateOrNull(item.LastProcessed)));
		}

		private static object DateOrNull(DateTime value)
		{
			return value == DateTime.MinValue ? (object)DBNull.Value : value;
		}

		#endregion

		#region 下载

		/// <summary>
		/// Requests a download item's data (all of it, or what changed since its last download)
		/// and imports it; for an upload item, asks the head office whether it has taken it.
		/// </summary>
		public void DoRequest(DataItemInfo item)
		{
			if (!isContinue)
				return;
			if (item.AccessMode == DataItemAccessModeType.Upload)
			{
				DoWaitList(item);
				return;
			}
			byte[] data;
			try
			{
				OutPut(item, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0006, ImageStatus.Information);
				bool all = isRequestAll || item.LastDownloaded == DateTime.MinValue;
				data = GetAgent().RequestData(agent.ID, agent.RegKey, item.Name, all, item.LastDownloaded, isCompressed);
			}
			catch (Exception ex)
			{
				isContinue = false;
				item.Message = AnswerText(ex);
				SaveItemStatus(item, DataItemStatusType.Server_Download_Failed);
				OutPut(item, string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0049, AnswerText(ex)), ImageStatus.Exclamation);
				return;
			}
			if (data == null || data.Length == 0)
			{
				SaveItemStatus(item, DataItemStatusType.NoNewData);
				OutPut(item, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0007, ImageStatus.Successed);
				return;
			}
			item.LastDownloaded = DateTime.Now;
			SaveItemStatus(item, DataItemStatusType.DataItemDataFileDownload);
			ImportData(item, isCompressed ? UnCompress(data) : data);
		}

		/// <summary>Carries an item that stopped half way on to its end.</summary>
		public void DoWithItemInfo(DataItemInfo item)
		{
			if (item.AccessMode == DataItemAccessModeType.Upload)
				DoWaitList(item);
			else
				DoRequest(item);
		}

		/// <summary>
		/// Imports a download item's data from a file (DataSet XML) that the user picks, for a
		/// store that cannot reach the head office.
		/// </summary>
		public void DoDownloadOnLocal(DataItemInfo item)
		{
			OpenFileDialog dialog = new OpenFileDialog();
			dialog.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*";
			if (dialog.ShowDialog() != DialogResult.OK)
				return;
			try
			{
				item.LastDownloaded = DateTime.Now;
				ImportData(item, File.ReadAllBytes(dialog.FileName));
			}
			catch (Exception ex)
			{
				OutPut(item, AnswerText(ex), ImageStatus.Exclamation);
			}
		}

		/// <summary>
		/// Writes each table of the data into the store table of the same name: a full download
		/// replaces the table, an incremental one replaces the rows with the same key (first
		/// column).
		/// </summary>
		public void ImportData(DataItemInfo item, byte[] data)
		{
			SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
			SqlTransaction tran = null;
			try
			{
				DataSet ds = new DataSet();
				ds.ReadXml(new MemoryStream(data), XmlReadMode.ReadSchema);
				SaveItemStatus(item, DataItemStatusType.Client_Import_Running);
				SqlAccess.Open(conn);
				tran = conn.BeginTransaction();
				int rows = 0;
				bool all = isRequestAll || item.Size < 0;
				foreach (DataTable table in ds.Tables)
				{
					string tableName = "[" + table.TableName.Replace("]", "]]") + "]";
					if (all)
					{
						SqlAccess.ExecuteNonQuery(tran, CommandType.Text, "DELETE FROM " + tableName);
					}
					else if (table.Columns.Count > 0)
					{
						string keyColumn = "[" + table.Columns[0].ColumnName.Replace("]", "]]") + "]";
						foreach (DataRow row in table.Rows)
						{
							SqlAccess.ExecuteNonQuery(tran, CommandType.Text, "DELETE FROM " + tableName + " WHERE " + keyColumn + "=@key",
								new SqlParameter("@key", row[0]));
						}
					}
					rows += table.Rows.Count;
				}
				SqlAccess.ExecuteSqlBulkCopy(tran, conn, ds);
				tran.Commit();
				item.Size = rows;
				item.LastProcessed = DateTime.Now;
				SaveItemStatus(item, DataItemStatusType.Imported);
				if (item.ContentType.ToLower() == "true")
					needRestart = true;
				OutPut(item, string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0008, rows), ImageStatus.Successed);
			}
			catch (Exception ex)
			{
				if (tran != null)
				{
					try { tran.Rollback(); } catch { }
				}
				Logger.WriteLine("ImportData " + item.Name + ": " + ex.ToString());
				item.Message = AnswerText(ex);
				SaveItemStatus(item, DataItemStatusType.DataItemErrorOfDataImport);
				OutPut(item, string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0009, AnswerText(ex)), ImageStatus.Exclamation);
			}
			finally
			{
				SqlAccess.Close(conn);
			}
		}

		/// <summary>
		/// The back office's stocks of this store into ItemStocks (franchise stores); the number of
		/// rows, or the reason in sErr.
		/// </summary>
		public int DownloadBackItemStocks(ref string sErr)
		{
			try
			{
				string msg = string.Empty;
				DataSet ds = GetAgent().GetBackItemStocks(Tools.GetStringSysPara("StoreId"), ref msg);
				if (!string.IsNullOrEmpty(msg))
				{
					sErr = msg;
					return 0;
				}
				if (ds == null || ds.Tables.Count == 0)
					return 0;
				ds.Tables[0].TableName = "ItemStocks";
				SqlAccess.ExecuteSqlBulkCopy(null, SysPara.ConnectionString, ds);
				return ds.Tables[0].Rows.Count;
			}
			catch (Exception ex)
			{
				sErr = AnswerText(ex);
				return 0;
			}
		}

		#endregion

		#region 上传

		/// <summary>
		/// Sends an upload item's data: the rows its query (Format) gives, as DataSet XML.
		/// The item then waits until the head office has taken it.
		/// </summary>
		public void DoUpload(DataItemInfo item)
		{
			if (!isContinue)
				return;
			try
			{
				OutPut(item, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0010, ImageStatus.Information);
				DataSet ds = ReadUploadData(item);
				MemoryStream ms = new MemoryStream();
				ds.WriteXml(ms, XmlWriteMode.WriteSchema);
				byte[] data = ms.ToArray();
				SaveItemStatus(item, DataItemStatusType.DataItemDataFilePress);
				string answer = GetAgent().UploadData(agent.ID, agent.RegKey, item.Name, isCompressed ? Compress(data) : data, isCompressed);
				item.Size = ds.Tables.Count > 0 ? ds.Tables[0].Rows.Count : 0;
				item.LastUploaded = DateTime.Now;
				SaveItemStatus(item, DataItemStatusType.Waiting);
				OutPut(item, answer, ImageStatus.Information);
				if (!waitList.Contains(item))
					waitList.Add(item);
			}
			catch (Exception ex)
			{
				isContinue = false;
				item.Message = AnswerText(ex);
				SaveItemStatus(item, DataItemStatusType.DataItemErrorOfDataFile);
				OutPut(item, string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0049, AnswerText(ex)), ImageStatus.Exclamation);
			}
		}

		/// <summary>The rows of an upload item: those its query (Format) gives on the store database.</summary>
		public DataSet ReadUploadData(DataItemInfo item)
		{
			DataSet ds = new DataSet("NewDataSet");
			if (!string.IsNullOrEmpty(item.Format))
			{
				SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, item.Format, ds, item.Name);
			}
			return ds;
		}

		/// <summary>Asks whether the head office has taken an uploaded item ("OK" when it has).</summary>
		public void DoWaitList(DataItemInfo item)
		{
			try
			{
				string status = GetAgent().GetUploadStatus(agent.ID, agent.RegKey, item.Name);
				if (status == "OK")
				{
					item.LastProcessed = DateTime.Now;
					SaveItemStatus(item, DataItemStatusType.OK);
					waitList.Remove(item);
					OutPut(item, UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0011, ImageStatus.Successed);
				}
				else
				{
					SaveItemStatus(item, DataItemStatusType.Waiting);
					if (!waitList.Contains(item))
						waitList.Add(item);
					if (showDetail)
						OutPut(item, status, ImageStatus.Information);
				}
			}
			catch (Exception ex)
			{
				waitList.Remove(item);
				isContinue = false;
				OutPut(item, string.Format(UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0049, AnswerText(ex)), ImageStatus.Exclamation);
			}
		}

		private void TaskTimer_Tick(object sender, EventArgs e)
		{
			Timer timer = (Timer)sender;
			timer.Stop();
			foreach (DataItemInfo item in (ArrayList)waitList.Clone())
			{
				DoWaitList(item);
			}
			if (waitList.Count > 0)
			{
				timer.Start();
				return;
			}
			if (CDXSFinished != null)
				CDXSFinished();
		}

		#endregion

		/// <summary>
		/// The text of the head office's answer: of a SOAP fault, its message without the
		/// server's exception type and stack trace.
		/// </summary>
		public static string AnswerText(Exception ex)
		{
			if (!(ex is System.Web.Services.Protocols.SoapException))
				return ex.Message;
			string text = System.Text.RegularExpressions.Regex.Split(ex.Message, @"\r?\n\s+at ")[0];
			int inner = text.LastIndexOf("---> ");
			if (inner >= 0)
				text = text.Substring(inner + 5);
			return System.Text.RegularExpressions.Regex.Replace(text, @"^[\w.]+Exception: ", "").Trim();
		}

		private static byte[] Compress(byte[] data)
		{
			MemoryStream ms = new MemoryStream();
			using (GZipStream zip = new GZipStream(ms, CompressionMode.Compress))
			{
				zip.Write(data, 0, data.Length);
			}
			return ms.ToArray();
		}

		private static byte[] UnCompress(byte[] data)
		{
			MemoryStream result = new MemoryStream();
			using (GZipStream zip = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
			{
				zip.CopyTo(result);
			}
			return result.ToArray();
		}

		private void OutPut(DataItemInfo item, string desc, ImageStatus status)
		{
			if (isAutoTask)
				Tracer.WriteLine("CDXS: " + (item == null ? "" : "[" + item.Title + "] ") + desc);
			if (CDXSMessageOutPut != null)
				CDXSMessageOutPut(item, desc, status);
		}

		private void ShowMessageBox(string desc)
		{
			Logger.WriteLine("CDXS: " + desc);
			if (CDXSShowMessageBox != null)
				CDXSShowMessageBox(desc);
		}
	}
}

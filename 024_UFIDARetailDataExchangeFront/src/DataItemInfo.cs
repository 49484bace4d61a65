/*
 * Describes the data items a store exchanges with head office. Two enums give each item's stage or
 * result, and its direction or transfer mode. DataItemInfo holds the fields of one item, and
 * DataItemCollection keeps items in the order they were added, with lookup by index and by name.
 * Both classes are marked Serializable, so their public fields can go through .NET serialization.
 */
using System;
using System.Collections;

namespace UFIDA.Retail.DataExchange.Front
{
	/// <summary>
	/// 数据项的状态：门店与总部交换一个数据项时经过的各个阶段。
	/// </summary>
	public enum DataItemStatusType
	{
		/// <summary>
		/// This is the default value (0) and the starting Status of every new DataItemInfo.
		/// </summary>
		Undefined,
		/// <summary>等待交换</summary>
		DataItemWait,
		/// <summary>初始化（从未交换过）</summary>
		DataItemInitiate,
		/// <summary>已取得文件信息（下载）</summary>
		DataItemFileInfoDownload,
		/// <summary>数据文件已下载</summary>
		DataItemDataFileDownload,
		/// <summary>数据文件已解压</summary>
		DataItemDataFileUnPress,
		/// <summary>数据文件已压缩（上传）</summary>
		DataItemDataFilePress,
		/// <summary>数据文件已上传</summary>
		DataItemDataFileUpload,
		/// <summary>已提交文件信息（上传）</summary>
		DataItemFileInfoUpload,
		/// <summary>数据文件错误</summary>
		DataItemErrorOfDataFile,
		/// <summary>数据导入错误</summary>
		DataItemErrorOfDataImport,
		/// <summary>已导入</summary>
		Imported,
		/// <summary>
		/// The members from here on have no descriptions. Some name states of a whole server or
		/// client download or import, and others name import results for one data item.
		/// </summary>
		Finished,
		Ready,
		OK,
		ServerLock,
		ServerBusy,
		ClientBusy,
		Waiting,
		WaitList,
		NoNewData,
		Server_Download_Running,
		Server_Download_Successfully,
		Server_Download_Failed,
		Client_Download_Successfully,
		Client_Download_Failed,
		Client_Import_Running,
		Client_Import_Successfully,
		Client_Import_Failed,
		DataItem_Import_Successfully,
		DataItem_Import_Failed,
		DataItem_Import_Warning,
		DataItem_Import_Conflict,
		DataItem_Import_Skipped,
	}

	/// <summary>
	/// 数据项的方向（下载、上传、只读）和传输方式（全量、增量）。
	/// </summary>
	public enum DataItemAccessModeType
	{
		/// <summary>
		/// Direction members and transfer-mode members share one plain enum, so a single AccessMode
		/// value holds either a direction or a mode, never both.
		/// </summary>
		ReadOnly,
		Download,
		Upload,
		Full_Mode,
		Incremental_Mode,
	}

	/// <summary>
	/// 一个交换数据项：总部定义它的名称、标题、方向和内容，门店记录它的状态和最近交换的时间。
	/// </summary>
	[Serializable]
	public class DataItemInfo
	{
		public bool Enabled = true;
		public DataItemStatusType Status = DataItemStatusType.Undefined;
		public DataItemAccessModeType AccessMode = DataItemAccessModeType.ReadOnly;
		/// <summary>
		/// All three times start at DateTime.MinValue, a value earlier than any real timestamp.
		/// </summary>
		public DateTime LastUploaded = DateTime.MinValue;
		public DateTime LastDownloaded = DateTime.MinValue;
		public DateTime LastProcessed = DateTime.MinValue;
		/// <summary>最近一次交换的数据行数，-1 为未知。</summary>
		public int Size = -1;
		public string Id = string.Empty;
		public string Name = string.Empty;
		public string Title = string.Empty;
		public string SchemaId = string.Empty;
		public string FileName = string.Empty;
		/// <summary>"true" 表示随网络状态变化的数据项，下载后要重新启动零售终端。</summary>
		public string ContentType = string.Empty;
		/// <summary>上传数据项在本地取数据的查询语句。</summary>
		public string Format = string.Empty;
		public string Message = string.Empty;
	}

	/// <summary>
	/// 数据项的集合，按总部给出的顺序。
	/// </summary>
	[Serializable]
	public class DataItemCollection : CollectionBase
	{
		/// <summary>
		/// This is a read-only indexer over CollectionBase's list, and an index out of range throws
		/// ArgumentOutOfRangeException.
		/// </summary>
		public DataItemInfo this[int index]
		{
			get { return (DataItemInfo)List[index]; }
		}

		public int Add(DataItemInfo item)
		{
			// Returns the position of the new item. No duplicate check is made, so two items may
			// share a Name; Find then returns the one added first.
			return List.Add(item);
		}

		/// <summary>The item of that name (any case), or null.</summary>
		public DataItemInfo Find(string name)
		{
			foreach (DataItemInfo item in List)
			{
				// The search is a linear scan in the order items were added.
				if (string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase))
					return item;
			}
			return null;
		}
	}
}

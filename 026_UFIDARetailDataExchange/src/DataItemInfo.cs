using System;

namespace UFIDA.Retail.DataExchange
{
	/// <summary>
	/// 标识数据集的状态
	/// </summary>
	public enum DataItemStatusType
	{
	/*0 */		Undefined,			// 未定义
	/*1 */		Created,			// 首次创建
	/*2 */		Uploaded,			// 已经上传
	/*3 */		Downloaded,			// 已经下载
	/*4 */		Uploading,			// 正在上载
	/*5 */		Downloading,		// 正在下载
	/*6 */		Requesting,			// 正在请求
	/*7 */		Requested,			// 已经请求
	/*8 */		RequestFailed,		// 请求不成功
	/*9 */		Processing,			// 正在处理
	/*10*/		Processed,			// 已经处理
	/*11*/		UploadFailed,		// 上载不成功
	/*12*/      DownloadFailed,		// 下载不成功
	/*13*/      ProcessFailed,		// 处理不成功
	}

	/// <summary>
	/// 标识数据集的访问模式
	/// </summary>
	public enum DataItemAccessModeType
	{
	/*0 */		ReadOnly,			// 只读
	/*1 */		WriteOnly,			// 只写
	}

	/// <summary>
	/// 标识数据集操作
	/// </summary>
	internal enum DataItemOperationType
	{
	/*0 */		DoNull,				// 空
	/*1 */		DoCreate,			// 创建
	/*2 */		DoBeginUpload,		// 开始上载
	/*3 */		DoEndUpload,		// 结束上载
	/*4 */		DoBeginDownload,	// 开始下载
	/*5 */		DoEndDownload,		// 结束下载
	/*6 */		DoBeginRequest,		// 开始请求
	/*7 */		DoEndRequest,		// 结束请求
	/*8 */		DoBeginProcess,		// 开始处理
	/*9 */		DoEndProcess,		// 结束处理
	}

	/// <summary>
	/// 数据集优先级
	/// </summary>
	public enum DataItemPriority
	{
		/// <summary>
		/// Explicit values rise with priority. Priority stores them as int, so renumbering changes
		/// the meaning of stored data.
		/// </summary>
		Lowest=0,
		VeryLow=1,
		Low=2,
		Normal=3,
		AboveNormal=4,
		High=5,
		VeryHigh=6,
		Highest=7
	}

	/// <summary>
	/// 存储数据集状态的数据结构
	/// </summary>
	[Serializable]
	public struct DataItemInfo
	{
		public bool					Enabled;		// 是否启用该数据集
		public DataItemStatusType	Status;			// 状态字段
		public DataItemAccessModeType 
									AccessMode;		// 访问模式（远程访问对于数据集的权限）
		public DateTime				LastUploaded;	// 最后一次拷贝到服务器的时间
		public DateTime				LastDownloaded;	// 最后一次下载到本地的时间
		public DateTime				LastProcessed;	// 最后一次处理的时间
		public int					Size;			// 物理文件大小
		public string				Id;				// 数据集Id
		public string				Name;			// 数据集名称
		public string				Title;			// 数据集标题
		public string				SchemaId;		// 架构Id
		public string				FileName;		// 文件名(不一定是全路径)
		public string				ContentType;	// 文件的关联类型
		public string				UserId;			// 用户Id
		public string				Format;			// 数据集格式
		public string				Message;		// 从请求的结果中获得的消息
		public string				AccountId;		// 客户的账户Id
		public string				LogEnabled;		// 是否启用日志
		public int					Priority;		// 优先级，默认是3（Normal）
		public string				DataSourceId;	// 数据源Id
		public string				UICultureName;	// UI配置的语言信息

		/// <summary>
		/// A struct constructor must assign every field. default(DataItemInfo) skips this, leaving
		/// Priority 0 (Lowest) and LogEnabled and UICultureName null.
		/// </summary>
		public DataItemInfo(string DataItemId, string ClientId)
		{
			Id				= DataItemId;
			Name			= null;
			Title			= null;
			SchemaId		= null;
			FileName		= null;
			ContentType		= null;
			UserId			= ClientId;
			Status			= DataItemStatusType.Undefined;
			// -1 marks the size as unknown, apart from any real file length, including 0.
			Size			= -1;
			AccessMode		= DataItemAccessModeType.ReadOnly;
			Format			= null;
			Message			= null;
			// DateTime.MinValue stands for never uploaded, downloaded or processed.
			LastUploaded	= DateTime.MinValue;
			LastDownloaded	= DateTime.MinValue;
			LastProcessed	= DateTime.MinValue;
			Enabled			= false;
			AccountId		= null;
			// LogEnabled is a string, so the default is the text "false", not a bool.
			LogEnabled		= "false";
			// Stored as int, so this is 3. Values outside 0 to 7 are not rejected.
			Priority		= (int)DataItemPriority.Normal;
			DataSourceId	= null;
			UICultureName	= "zh-CN";
		}
	}
}

/*
 * Wraps a DataItemInfo for display by exposing its fields as read-only properties, all grouped
 * under one Category attribute so a property grid can list them together. Three of the properties
 * are hidden with Browsable(false). The status property turns the raw enum into localized text
 * through ParseStatus. Both static parsers map enum values to resource strings and can be called
 * without an instance.
 */
using System;
using System.ComponentModel;

namespace UFIDA.Retail.DataExchange.Front
{
	/// <summary>
	/// 数据项信息的显示包装。
	/// </summary>
	public sealed class DataItemWrapper
	{
		/// <summary>
		/// Assigned only in the constructor and read by every getter; no member replaces it.
		/// </summary>
		private DataItemInfo _info;

		public DataItemWrapper(DataItemInfo info)
		{
			_info = info;
		}
		
		[Category("数据项信息")]
		public string 名称
		{
			get {return _info.Name;}
		}

		/// <summary>
		/// Browsable(false) hides this property from the grid, but code can still read it.
		/// </summary>
		[Category("数据项信息")]
		[Browsable(false)]
		public string 数据项标识
		{
			get {return _info.Id;}
		}

		[Category("数据项信息")]
		[Browsable(false)]
		public string 数据项定义标识
		{
			get {return _info.SchemaId;}
		}

		[Category("数据项信息")]
		public string 状态
		{
			// Shows the localized label from ParseStatus instead of the raw enum name.
			get {return ParseStatus(_info.Status);}
		}

		[Category("数据项信息")]
		public string 详细信息
		{
			get {return _info.Message;}
		}

		[Category("数据项信息")]
		public DateTime 最近上载时间
		{
			get {return _info.LastUploaded;}
		}

		[Category("数据项信息")]
		public DateTime 最近处理时间
		{
			get {return _info.LastProcessed;}
		}

		[Category("数据项信息")]
		public DateTime 最近下载时间
		{
			get {return _info.LastDownloaded;}
		}

		/// <summary>
		/// Maps each listed status to its own resource string. Any value without a case, including
		/// an integer cast to the enum, falls through to the default.
		/// </summary>
		public static string ParseStatus(DataItemStatusType statustype)
		{
			switch (statustype)
			{
				case DataItemStatusType.Server_Download_Running : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0124; 
				case DataItemStatusType.DataItem_Import_Successfully : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0125; 
				case DataItemStatusType.Server_Download_Failed : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0126; 
				case DataItemStatusType.Client_Download_Failed : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0127;
				case DataItemStatusType.Client_Import_Running : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0128; 
				case DataItemStatusType.DataItem_Import_Skipped : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0129; 
				case DataItemStatusType.Client_Download_Successfully : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0130; 
				case DataItemStatusType.DataItem_Import_Failed : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0131; 
				case DataItemStatusType.DataItem_Import_Warning : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0132; 
				case DataItemStatusType.DataItem_Import_Conflict : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0133; 
				case DataItemStatusType.Server_Download_Successfully : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0134; 
				case DataItemStatusType.Client_Import_Failed : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0135; 
				case DataItemStatusType.Client_Import_Successfully : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0136; 
				// This fallback string is the same one ParseAccessMode returns for unknown modes.
				default : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0137; 
			}
		}

		/// <summary>
		/// Only full and incremental modes get their own text; every other value returns the shared
		/// fallback string.
		/// </summary>
		public static string ParseAccessMode(DataItemAccessModeType accesstype)
		{
			switch (accesstype)
			{
				case DataItemAccessModeType.Full_Mode : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0138;
				case DataItemAccessModeType.Incremental_Mode : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0139;
				default : return global::UFIDA.Retail.DataExchange.Front.UFIDA_Retail_DataExchange_Front.RES_STR_INFO_0137; 
			}
		}

	}
}

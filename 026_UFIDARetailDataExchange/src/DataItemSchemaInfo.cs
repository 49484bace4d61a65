/*
 * Holds one data item schema's settings: an enabled flag, its data source, the parser's assembly
 * and type names, and two optional parameter tables.
 */
using System;
using System.Collections;

namespace UFIDA.Retail.DataExchange
{
	/// <summary>
	/// 存储数据集架构状态的数据结构
	/// </summary>
	[Serializable]
	public struct DataItemSchemaInfo
	{
		public bool			Enabled;			// 是否被启用
		public string		DataSourceId;		// 数据源Id
		public string		DataItemSchemaId;	// 数据集架构Id
		public string		AssemblyName;		// 解析器类型所在的目标程序集名称
		public string		TypeName;			// 解析器类型名称
		public Hashtable	DataSourceParams;	// 其他参数可以判断是否是相同的数据源
		public Hashtable	DataItemParams;		// 数据集中的其他参数

		public DataItemSchemaInfo(string SchemaId)
		{
			// A new schema starts enabled, unlike a new DataItemInfo, which starts disabled; both
			// parameter tables stay null until assigned, so callers must check them for null
			// before use.
			Enabled				= true;
			DataSourceId		= null;
			DataItemSchemaId	= SchemaId;
			AssemblyName		= null;
			TypeName			= null;
			DataSourceParams	= null;
			DataItemParams		= null;
		}
	}
}

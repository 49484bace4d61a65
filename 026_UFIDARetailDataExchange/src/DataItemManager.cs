using System.Collections;

namespace UFIDA.Retail.DataExchange
{
	/// <summary>
	/// 检查DataItemSchema是否有效的条件回调函数
	/// </summary>
	internal delegate bool CheckConditionDelegate(object ConditionExpression);
	/// <summary>
	/// 修改DataItem状态的回调函数
	/// </summary>
	internal delegate bool UpdateDataItemStatusDelegate(string DataStorePath, string XPathString, Hashtable inParams);
}

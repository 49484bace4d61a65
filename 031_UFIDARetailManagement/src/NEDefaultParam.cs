/*
 * Holds a parameter's raw text for read-only display, showing the placeholder [无参数值] when no value
 * was given.
 */
using System.ComponentModel;
using System.Security;

namespace UFIDA.Retail.Management
{
	/// <summary>
	/// 业务系统参数默认型数据封装
	/// </summary>
	public class NEDefaultParam:ParamBase
	{
		public NEDefaultParam(string Name, string Value, object oData,string Desc):base(Name,oData,Desc)
		{
			if(null ==Value ||Value.Length<=0)
			{
				_value="[无参数值]";
			}
			else
			{
				_value=Value ;
			}
		}
        [Description("参数的值"), Category("系统参数"), TypeConverter(typeof(ChineseBoolConverter))]
		public string 值
		{
			get
			{
				// Returned unchanged; unlike the numeric wrappers, no numeric check is made on the
				// stored text.
				return _value;
			}
		}
	}
}

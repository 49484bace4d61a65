/*
 * Shows a parameter whose stored text is a key into ValueObjs, displaying the matching entry's
 * text rather than the key itself.
 */
using System.ComponentModel;
using System.Security;

namespace UFIDA.Retail.Management
{
	/// <summary>
	/// 业务系统输入性参数封装
	/// </summary>
	public class NEStringParam : ParamBase
	{
		public NEStringParam(string Name,string Value,object oData,string Desc):base(Name,oData,Desc)
		{
			if(Value==null || Value.Length <= 0 )
			{
				// Null or empty input is normalized to "" before it is used as the lookup key.
				_value="";
			}
			else
			{
				_value=Value ;
			}
		}

        [Description("参数的值"), Category("系统参数"), TypeConverter(typeof(ParamValueListConverter))]
		public string 值
		{
			get
			{
				return ValueObjs[_value].ToString();
			}
		}

	}
}

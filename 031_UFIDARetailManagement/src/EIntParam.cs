/*
 * Wraps an integer business parameter for a property grid. The value is kept as text in _value and
 * exposed as an int through 值, which converts in both directions.
 */
using System;
using System.ComponentModel;
using System.Security;

namespace UFIDA.Retail.Management
{
	/// <summary>
	/// 业务系统参数整型数据封装
	/// </summary>
	public class EIntParam:ParamBase
	{
       		
		/// <summary>
		/// 参数结构基本类型
		/// </summary>
		/// <param name="Value">参数值</param>
		/// <param name="oData">参数实型数据</param>
		/// <param name="Desc">参数描述</param>
		public EIntParam(string Name,string Value, object oData,string Desc)
            :base(Name,oData,Desc)
		{		
			// Null, empty or input rejected by IsNumeric falls back to "0", so 值 reads as 0 for
			// such input; for example "abc" is stored as "0".
			if(Value==null || Value.Length <= 0 || !IsNumeric(Value))
			{
				_value="0";
			}
			else
			{
				_value =Value;
			}
		}
        [TypeConverter(typeof(System.ComponentModel.UInt16Converter)), Description("参数的值"), Category("系统参数")]
		public int 值
		{
			get
			{
				return  Convert.ToInt32(_value);
			}
			set
			{
				_value=value.ToString();
			}
		}

	}
}

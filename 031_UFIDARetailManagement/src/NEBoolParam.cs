/*
 * Presents a 0/1 business parameter as a read-only 是/否 value in a property grid, using
 * ChineseBoolConverter for the drop-down. Null, empty or non-numeric input is stored as "0".
 */
using System.ComponentModel;
using System.Security;

namespace UFIDA.Retail.Management
{
	/// <summary>
	/// 业务系统参数封装
	/// </summary>
	public class NEBoolParam:ParamBase
	{
	
		/// <summary>
		///参数封装结构体
		/// </summary>
		/// <param name="Name">参数名称</param>
		/// <param name="Value">参数值</param>
		/// <param name="oData">参数数据</param>
		/// <param name="Desc">参数描述</param>
        public NEBoolParam(string Name,string Value,object oData,string Desc):base(Name,oData,Desc)
        {
            if(null==Value ||Value.Length <= 0 || !IsNumeric(Value))
			{
				_value="0";
			}
			else
			{
				_value=Value ;
			}
		}
        [TypeConverter(typeof(ChineseBoolConverter)), Description("参数的值"), Category("系统参数")]
		public string 值
		{
			get
			{
				// Only the exact string "1" maps to 是; "0", "2" or any other stored text shows as
				// 否.
				if("1"==_value )
				{
					return "是";
				}
                return "否";
			}
		}

	}
}

using System;
using System.ComponentModel;

namespace UFIDA.Retail.Management
{
	/// <summary>
	/// 参数值的下拉列表：属性编辑器中列出 ParamBase.ValueList 的值。
	/// </summary>
	public class ParamValueListConverter : StringConverter
	{
		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			// The list is shared by every parameter; with none set the list is empty.
			return new StandardValuesCollection(ParamBase.ValueList ?? new string[0]);
		}

		public override Boolean GetStandardValuesExclusive(ITypeDescriptorContext context)
		{
			// Only the listed values may be chosen.
			return true;
		}

		public override Boolean GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return true;
		}
	}
}

/*
 * Supplies a fixed 是/否 (yes/no) drop-down for editing string properties in a property grid. The
 * two values are only suggestions, so the editor still accepts typed text.
 */
using System;
using System.ComponentModel;
namespace UFIDA.Retail.Management
{
	/// <summary>
	/// 将枚举值转换为中文显示
	/// </summary>
	public class ChineseBoolConverter : StringConverter
	{
		/// <summary> 
		/// 重载GetStandardValues方法。在出现的属性编辑器中会出现一个需要的下拉列表 
		/// </summary> 
		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context) 
		{ 
			//创建StandardValuesCollection对象 
			string[] ss = new string[2];
			ss[0]="是";
			ss[1]="否";
			return new StandardValuesCollection(ss); 
		} 

		/// <summary> 
		/// 设置为false表示列表后的下拉框可以编辑列表项目 
		/// </summary>
		public override Boolean GetStandardValuesExclusive(ITypeDescriptorContext context) 
		{ 
			// Returning false makes the list non-exclusive, so a value other than 是 or 否 can be
			// typed into the box.
			return false; 
		} 

		/// <summary> 
		/// 重载GetStandardValuesSupported方法 
		/// </summary>
		public override Boolean GetStandardValuesSupported(ITypeDescriptorContext context) 
		{ 
			// Returning true is what makes the property grid show the drop-down at all.
			return true; 
		} 
	}
}

/*
 * Picks and loads the receipt layout XML. The parameterless LoadStyleFromConfig builds paths in
 * the xml\Receipt folder under the DataPath system parameter. It uses the template file if that
 * file exists, otherwise the base receipt file, and passes the chosen path to the string overload.
 * Each overload returns false only when an exception is thrown.
 */
using System;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt.Styles
{
	/// <summary>
	/// 读取配置文件,初始化界面
	/// </summary>
	class StyleReader
	{
		public StyleSetting itemLevelStyleSetting;
		public StyleSetting itemTypeStyleSetting;
		public StyleSetting itemStyleSetting;

		/// <summary>
		/// 从配置文件读取显示模板
		/// </summary>
		/// <param name="buttonStyle"></param>
		/// <returns></returns>
		public bool LoadStyleFromConfig(ButtonStyle buttonStyle)
		{
			try
			{
                if (buttonStyle.GetType() == typeof(ButtonItemLevelStyle))
                {
                }
                else if (buttonStyle.GetType() == typeof(ButtonItemTypeStyle))
                {
                }
                else
                {
                }
			}
			catch (Exception)
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// 从配置文件读取布局模板
		/// </summary>
		/// <returns></returns>
		public bool LoadStyleFromConfig()
		{
			try
			{
				string fileName = "单据_零售单模板";
				
				string templateFilename = "单据_零售单";
				// Only the template path goes through Tools.GetTemplateFileFullName before its
				// existence check. The fallback path is used exactly as built.
				string _fileName = Tools.GetTemplateFileFullName(string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), fileName));
				if(File.Exists(_fileName))
				{
					// The result of the string overload is discarded, so this method returns true
					// whenever nothing throws.
					LoadStyleFromConfig(_fileName);
				}
				else
				{
					
					string fileName1 = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), templateFilename);
					LoadStyleFromConfig(fileName1);
				}
				
			}
			catch (Exception)
			{
				return false;
			}

			return true;
		}
		/// <summary>
		/// 加载显示模板。
		/// </summary>
		/// <param name="fileName"></param>
		/// <returns></returns>
		public bool LoadStyleFromConfig(string fileName)
		{
            return true;
		}
	}
}

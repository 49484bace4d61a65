using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.U8.Portal.Controls;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 底部状态栏管理类
	/// </summary>
	public class StatusBarManager 
	{
		#region Fields
		//类构造函数传入的状态栏及图标列表对象
		private static StyleStatusStrip _statusbar;	
		/// <summary>
		/// Images 0 to 2 are the icons for StatusType 0 to 2.
		/// </summary>
		private static ImageList _imglst;
		#endregion

		#region Initial
		/// <summary>
		/// 构造方法
		/// </summary>
		/// <param name="obj">状态栏对象</param>
		/// <param name="imglst">图标列表对象</param>
		public StatusBarManager(StyleStatusStrip obj, ImageList imglst)
		{
			// Each new instance replaces the strip and images used by every static method.
			_statusbar = obj;
			_imglst = imglst;

            // 设置版权
            _statusbar.Items[8].Text = string.Format("{0} {1}", ProductInformation.Copyright, ProductInformation.Company);
		}
		#endregion

		/// <summary>
		/// 刷新系统时间
		/// </summary>
		public void RefreshClock()
		{
			// The invariant format info keeps the clock text in the same form under any culture.
			_statusbar.Items[5].Text = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo);

            Tools.SetLoginDate();
		}

		/// <summary>
		/// 显示当前操作员名称
		/// </summary>
		/// <param name="Name">操作员名称</param>
		public static void ShowOperator(string Name)
		{
			if(_statusbar==null)
				return;

			string strName = null;
			// A null or empty name is replaced by a resource placeholder text.
			if(Name!=null && Name.Length >0)
				strName = Name;
			else
				strName = UFIDA_Retail_Components.RES_STR_INFO_0323;

			_statusbar.Items[3].Text = UFIDA_Retail_Components.RES_STR_INFO_0324+strName;
		}

		/// <summary>
		/// 显示当前所在班组名称
		/// </summary>
		/// <param name="Name">班组名称</param>
		public static void ShowSquad(string Name)
		{
			if(_statusbar == null)
				return;

			string strName = null;
			if(Name!=null && Name.Length>0)
				strName = Name;
			else
				strName = UFIDA_Retail_Components.RES_STR_INFO_0323;

			_statusbar.Items[7].Text = UFIDA_Retail_Components.RES_STR_INFO_0325 + strName;
		}

		/// <summary>
		/// 显示当前运行状态
		/// </summary>
		/// <param name="Text">状态内容</param>
		/// <remarks>
		/// 
		/// 说明:
		/// 
		/// <para> 1.图标状态仅用于区分操作状态信息和错误信息.</para>
		/// 
		/// <para> 2.关于保存成功之类的信息,还是放在保存按钮旁边为好.</para>
		/// 
		/// </remarks>
		public static void ShowStatusText(string Text, int StatusType)
		{
			if(_statusbar == null)
				return;

			string strPrefix = "";
			
			// Types 0, 1 and 2 choose the icon with the same image index and a matching prefix;
			// any other value keeps the current icon and adds no prefix.
			switch(StatusType)
			{
				case 0:
                    _statusbar.Items[0].Image = (Bitmap)_imglst.Images[0];
					strPrefix = UFIDA_Retail_Components.RES_STR_INFO_0326;
					break;
				case 1:
                    _statusbar.Items[0].Image = (Bitmap)_imglst.Images[1];
					strPrefix = UFIDA_Retail_Components.RES_STR_INFO_0327;
					break;
				case 2:
                    _statusbar.Items[0].Image = (Bitmap)_imglst.Images[2];
					strPrefix = UFIDA_Retail_Components.RES_STR_INFO_0328;
					break;
			}
			_statusbar.Items[0].Text = strPrefix+Text;

		
		}

		/// <summary>
		/// 显示当前运行状态
		/// </summary>
		/// <param name="Text">状态内容</param>
		/// <remarks>
		/// 
		/// 说明:
		/// 
		/// <para> 1.图标状态仅用于区分操作状态信息和错误信息.</para>
		/// 
		/// <para> 2.关于保存成功之类的信息,还是放在保存按钮旁边为好.</para>
		/// 
		/// </remarks>
		public static void ShowStatusText(string Text, int StatusType, Control oCtrl)
		{
			// Writes to the given control instead of the status strip, sets no icon and does not
			// need a constructed instance.
			if(oCtrl == null)
				return;

			string strPrefix = "";
			
			switch(StatusType)
			{
				case 0:
					strPrefix = UFIDA_Retail_Components.RES_STR_INFO_0326;
					break;
				case 1:
					strPrefix = UFIDA_Retail_Components.RES_STR_INFO_0327;
					break;
				case 2:
					strPrefix = UFIDA_Retail_Components.RES_STR_INFO_0328;
					break;
			}

			oCtrl.Text = strPrefix+Text;
		}

		/// <summary>
		/// 显示小键盘按钮
		/// </summary>
		public static void ShowKeyboard()
		{
			if(_statusbar==null)
				return;

			// The keyboard button is shown only when the IsTouchPanel system parameter is true.
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				_statusbar.Items[1].Visible=true;
			}
			else
			{
				_statusbar.Items[1].Visible=false;
			}
		}
    }
}

/*
 * Runs the retail entry screen of the receipt form. XML configuration nodes decide which grid
 * columns and info items show and how their cells are aligned and formatted. Toolbar and shortcut
 * commands are dispatched by name onto objEvents through reflection, after which totals are
 * refreshed and the cursor is placed according to the command. The load, shown, activated and
 * closing handlers lay out the screen, bind objItemData to the grid and manage the card reader,
 * scale and touch keyboard. Item entry through refItem first passes CheckBeforeAddItem and several
 * state guards before FillControl fills the grid. Shared state lives in objItemData, objEvents,
 * xmlDoc, ModelRetailVouch and the card reader fields.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Data;
using System.Xml;
using System.Windows.Forms;
using System.Data.Odbc;
using System.Text;
using System.Collections.Generic;
using System.Reflection;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Discount;
using UFIDA.Retail.RetailReceipt.Styles;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;

namespace UFIDA.Retail.RetailReceipt
{
	/// <summary>
	/// 零售开单--主界面
	/// </summary>
	public partial class FormRetail : System.Windows.Forms.Form
		, ICheckableForm
        , IDataWindow
    {
		/// <summary>
		/// 判断某绑定列是否应该显示
		/// </summary>
		/// <param name="node"></param>
		/// <returns></returns>
		private bool GetColumnIsVisible(XmlNode node)
		{
			// The checks run in order and the first failing one hides the column. A column shows
			// only if it has a Caption, a Width that is present and nonzero, and both IsDisplay
			// and IsInGrid set true.
			XmlElement element = node as XmlElement;
			//无标题
			if (Tools.GetStringAttribute(element,"Caption")==string.Empty)
			{
				return false;
			}
			//宽度为0
			if (Tools.GetStringAttribute(element,"Width")==string.Empty
				||Tools.GetIntAttribute(element,"Width")==0)
			{
				return false;
			}
			//显示为假
			if (!Tools.GetBoolAttribute(element, "IsDisplay"))
			{
				return false;
			}
			//未设置为窗体显示
			if (!Tools.GetBoolAttribute(element, "IsInGrid"))
			{
				return false;
			}
			// An empty Conditions attribute adds no rule; only a non-empty expression is evaluated
			// by SysPara.ExecuteParamLogic, and a false result hides the column.
			string condition = Tools.GetStringAttribute(element, "Conditions");
			if (condition.Length > 0 && !SysPara.ExecuteParamLogic(condition))
				return false;
			return true;
		}
		/// <summary>
		/// 判断 零售开单屏根据ItemInfo节点中配置显示项
		/// </summary>
		/// <param name="node"></param>
		/// <returns></returns>
		private bool GetItemInfoIsVisible(XmlNode node)
		{
			// Uses the same rules as GetColumnIsVisible except that IsInGrid is not required, so
			// an ItemInfo entry can show without being flagged for the grid.
			XmlElement element = node as XmlElement;
			//无标题
			if (Tools.GetStringAttribute(element, "Caption") == string.Empty)
			{
				return false;
			}
			//宽度为0
			if (Tools.GetStringAttribute(element, "Width") == string.Empty
				|| Tools.GetIntAttribute(element, "Width") == 0)
			{
				return false;
			}
			//显示为假
			if (!Tools.GetBoolAttribute(element, "IsDisplay"))
			{
				return false;
			}
			string condition = Tools.GetStringAttribute(element, "Conditions");
			if (condition.Length > 0 && !SysPara.ExecuteParamLogic(condition))
				return false;
			return true;
		}
		/// <summary>
		/// 获得默认的列格式
		/// </summary>
		/// <param name="node"></param>
		/// <returns></returns>
		private DataGridViewCellStyle GetDefaultCellStyle(XmlNode node)
		{
			XmlElement element = node as XmlElement;
			DataGridViewCellStyle cs = new DataGridViewCellStyle();
			string align = Tools.GetStringAttribute(element, "Align");
			string format = Tools.GetStringAttribute(element, "Format");

			// Matching is case-insensitive through ToUpper. "RIGHT" or "1" aligns right, "CENTER"
			// or "2" centers, and anything else, including an empty attribute, aligns left.
			switch (align.ToUpper())
			{
				case "RIGHT":
				case "1":
					cs.Alignment = DataGridViewContentAlignment.MiddleRight;
					break;
				case "CENTER":
				case "2":
					cs.Alignment = DataGridViewContentAlignment.MiddleCenter;
					break;
				default:
					cs.Alignment = DataGridViewContentAlignment.MiddleLeft;
					break;
			}
			// Letter codes take the configured quantity, price, money, date or date-time format,
			// and "U" looks up decimal places for a user-defined archive. An empty Format leaves
			// cs.Format unset, and any other string is used as a literal .NET format string.
			switch (format.ToUpper())
			{
				case "Q":
					cs.Format = SysPara.FormatQuantity();
					break;
				case "P":
					cs.Format = SysPara.FormatPrice();
					break;
				case "M":
					cs.Format = SysPara.FormatMoney();
					break;
				case "D":
					cs.Format = SysPara.FormatDate();
					break;
				case "T":
					cs.Format = SysPara.FormatDateTime();
					break;
				case "0":
				case "1":
				case "2":
				case "3":
				case "4":
				case "5":
				case "6":
					// The digit gives the number of decimal places; for example "3" gives new
					// string('0', 3) = "000", so the format becomes "0.000".
					cs.Format = string.Format("0.{0}", new string('0', int.Parse(format)));
					break;
				case "U":
					//这是用户自定义的,需要判断小数点位数
					string mapName = Tools.GetStringAttribute(element, "MappingName");
					// GetItemCDefFormat returns an empty string when the archive has no row, which
					// leaves the value unformatted.
					cs.Format = GetItemCDefFormat(mapName);
					break;
				case "":
					break;
				default:
					cs.Format = format;
					break;
			}

			// Cells never wrap, and a null value is shown as an empty string rather than a
			// placeholder.
			cs.WrapMode = DataGridViewTriState.False;//自动折行，false表示否
			cs.NullValue = String.Empty;
			return cs;
		}

		/// <summary>
		/// 各种字符得到各种颜色
		/// </summary>
		/// <param name="colorValue"></param>
		/// <returns></returns>
		private Color GetColorFromString(string colorValue)
		{
			// An empty value gives Transparent. A value with no comma is passed to Color.FromName
			// as a color name, and "255,0,0" becomes Color.FromArgb(255, 0, 0).
			if (colorValue.Length == 0)
			{
				return Color.Transparent;
			}
			else
			{
				if (colorValue.IndexOf(',') == -1)
				{
					return Color.FromName(colorValue);
				}
				else
				{
					string[] rgb = colorValue.Split(',');
					// Any comma-separated value that does not have exactly three parts falls
					// through to Transparent. int.Parse and FromArgb exceptions are not caught
					// here.
					if (rgb.Length == 3)
					{
						return Color.FromArgb(int.Parse(rgb[0]), int.Parse(rgb[1]), int.Parse(rgb[2]));
					}
				}
			}
			return Color.Transparent;
		}

		/// <summary>
		/// 调用功能
		/// </summary>
		/// <param name="funcName">function函数名</param>
		private void CallFunction(string funcName, string strDiscountTag)
		{
			// An empty name does nothing. Note that the total refresh and cursor placement below
			// are skipped in that case as well.
			if (funcName == "")
			{
				return;
			}
			try
			{
                // The lookup takes public and non-public instance methods on the runtime type of
                // objEvents. A name with several overloads makes GetMethod throw, and the catch
                // below reports it as a warning.
                MethodInfo methodInfo = objEvents.GetType().GetMethod(funcName, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);

                if (methodInfo == null)
				{
                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0042, funcName));
				}
				else
				{
					// An empty tag invokes the method with no arguments. Otherwise the method must
					// take exactly one string parameter; a mismatch throws and is shown as a
					// warning.
					if (strDiscountTag.Equals(""))
					{
						methodInfo.Invoke(objEvents, null);
					}
					else
					{
						object[] aryParams = new object[]{strDiscountTag};
                        methodInfo.Invoke(objEvents, aryParams);
					}
				}
			}
			catch (Exception exp)
			{
				// Invoke wraps errors raised inside the called method, so the inner message is
				// shown when it exists. Otherwise the full exception text is shown.
				string strerr = exp.ToString();
				if(exp.InnerException!=null && !string.IsNullOrEmpty(exp.InnerException.Message))
                    strerr = exp.InnerException.Message;
                RetailMessageBox.ShowWarning(strerr);
			}
			// Totals are refreshed even after a failed or missing method, so the summary always
			// reflects the current rows.
			SetStateDiplayTotal();
            // Saving and clearing place the cursor with (false, false), resuming depends on flags
            // set by RetailBillEvents, and every other command uses (true, false).
            if (funcName == "SaveRetail" || funcName == "ClearReceipt")
			{
				//单据完成后或者清空后，有退出先拔的选项
				ShowCursorLocation(false, false);
			}
			else if (funcName == "ResumeReceipt")
			{
				// When FormerReceiptNoVip is false or IsSuspendReceipt is true, the cursor is
				// placed as it is after saving. Only a set FormerReceiptNoVip with no suspension
				// uses (true, false).
				if (!RetailBillEvents.FormerReceiptNoVip || RetailBillEvents.IsSuspendReceipt)
				{
					ShowCursorLocation(false, false);
				}
				else
				{
					ShowCursorLocation(true, false);
				}
				// Both flags are cleared here, so the next resume starts from false regardless of
				// this one.
				RetailBillEvents.IsSuspendReceipt = false;
				RetailBillEvents.FormerReceiptNoVip = false;
			}
			else
			{
				//如果不是上述功能调用，就直接定位到合计区
				//否则由其自己的实现中决定定位区域
				ShowCursorLocation(true, false);
			}
		}

		#region 窗体事件
		/// <summary>
		/// 窗体加载
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void FormRetail_Load(object sender, EventArgs e)
		{
			Logger.WriteLine("进入开单界面时间" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
			//小屏幕时调整左右两栏的比例
			if (Screen.PrimaryScreen.WorkingArea.Width <= 800)
			{
				// On screens at most 800 pixels wide, the two columns get widths of 30 and 70.
				tableLayoutPanel2.ColumnStyles[0].Width = 30f;
				tableLayoutPanel2.ColumnStyles[1].Width = 70f;
			}
			// Clears any VIP discount level held in the static DiscountData, so a new session
			// starts without a member discount.
			DiscountData.objVipDiscountLevel = null;
			// A DataTable can belong to only one DataSet, so objItemData is added to a fresh set
			// before it is bound to the grid.
			objDS = new DataSet();
			objDS.Tables.Add(objItemData);
			myGridView.DataSource = objItemData;
			// printOnOff and systemPrintOnOff start from the same configured value; the status
			// label shows one of two resource texts to match it.
			printOnOff = GetSystemPrintOnOff();
			systemPrintOnOff = GetSystemPrintOnOff();
			if (printOnOff)
			{
				staPrintlab.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0040;
			}
			else
			{
				staPrintlab.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0041;
			}
		}

		/// <summary>
		/// 窗体显示后
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void FormRetail_Shown(object sender, EventArgs e)
		{
			InitShortCutList();
			new ButtonItemStyle();
			// On a touch panel, layout work is handed to backgroundWorker1. Otherwise the
			// promotion tab replaces the item tab, or RetailInfo is moved into bill_bottom, docked
			// right, and the picker group is hidden.
			if (SysPara.GetBoolean("IsTouchPanel"))
			{
				backgroundWorker1.RunWorkerAsync();
			}
			else
			{
				if (IsShowSalesPromotion)
				{
					tabControlRight.TabPages.Remove(tabItem);
					tabControlRight.TabPages.Add(tabPromotion);
				}
				else
				{
					GroupItemPick.Controls.Remove(RetailInfo);
					bill_bottom.Controls.Add(RetailInfo);
					RetailInfo.Dock = DockStyle.Right;
					GroupItemPick.Visible = false;
				}
				if (IsShowSalesPromotion)
				{
					ShowPromotionPicker();
				}
			}
			SetMultiSelect();
			// On screens at most 1024 pixels wide, leftDown takes half of LeftPanel's height.
			if (Screen.PrimaryScreen.WorkingArea.Width <= 1024)
			{
				leftDown.Height = (int)(LeftPanel.Height * 0.5);
			}
			SetRefItemFocus();
			//触摸屏时定位软键盘
			if (Tools.GetBoolSysPara("IsTouchPanel"))
			{
				// The soft keyboard is placed relative to the screen position of RowEditPanel when
				// it is visible, and otherwise relative to RetailInfo. Both placements shift 594
				// pixels left, and shift up by 184 and 234 pixels respectively.
				if (RowEditPanel.Visible)
				{
					Point editPoint = RowEditPanel.PointToScreen(new Point(0, 0));
					KeyboardControl.SetLocation(editPoint.X + RowEditPanel.Width - 594, editPoint.Y - 184);
				}
				else
				{
					Point infoPoint = RetailInfo.PointToScreen(new Point(0, 0));
					KeyboardControl.SetLocation(infoPoint.X - 594, infoPoint.Y - 234);
				}
				KeyboardControl.SetMinStyle(1);
				KeyboardControl.SetPosition(KeyBoardPosition.Bottom);
				KeyboardControl.AddParentHandle(this.Handle);
			}
			// Pairs with ActiveDigitalScale in the Activated handler, so the scale is released
			// once the form has closed.
			FormClosed += (closedSender, closedArgs) =>
			{
				DeactiveDigitalScale();
			};
			this.BringToFront();
			ShowCursorLocation(false, false);
			//根据表格高度计算可显示的行数，多余的高度补给方向键区域
			GridViewLineCount = Convert.ToInt32(Math.Floor((myGridView.Height - 24d) / 39d));
			int remainHeight = Convert.ToInt32(myGridView.Height - GridViewLineCount * 39d);
			GridDirectionPanel.Height = GridDirectionPanel.Height + remainHeight;
		}

		/// <summary>
		/// 窗体激活
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void FormRetail_Activated(object sender, EventArgs e)
		{
			if (Tools.GetBoolSysPara("IsTouchPanel"))
			{
				KeyboardControl.SetMinStyle(1);
			}
			// Runs on every activation, not only the first, so returning from another window
			// re-activates the scale.
			ActiveDigitalScale();
			try
			{
				// A missing node or IsDisplay attribute throws, and the empty catch lets
				// activation go on without the VIP header. HeadPanel is only ever made visible
				// here, never hidden.
				XmlNode vipNode = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPEnterDiscount']");
				bool isDisplay = Tools.GetBoolColumnValue(vipNode.Attributes["IsDisplay"].Value);
				if (isDisplay)
				{
					HeadPanel.Visible = true;
					if (IsAutoPopVipImport())
					{
						InitReadEquipment();
					}
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// 窗体关闭前
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void FormRetail_FormClosing(object sender, FormClosingEventArgs e)
		{
			// The card reader is closed before the user is asked, so it stays closed even if the
			// close is cancelled.
			CardReadClose();
			timer2.Dispose();
			// Only a close started by the user asks for confirmation. Answering No cancels it and
			// skips the rest of the teardown, while other close reasons go straight through.
			if (e.CloseReason == CloseReason.UserClosing
				&& DialogResult.No == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0044))
			{
				e.Cancel = true;
				return;
			}
			// Mode 2 is the same display call that CanClose makes when it allows the close.
			ShowDisplay(2);
			if (Tools.GetBoolSysPara("IsTouchPanel"))
			{
				KeyboardControl.RemoveParentHandle(this.Handle);
				KeyboardControl.SetMinStyle(0);
			}
			SaveShowStockQuantity();
			Logger.WriteLine("退出开单界面时间" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
		}

		/// <summary>
		/// 关闭读卡设备
		/// </summary>
		public void CardReadClose()
		{
			// Devices are closed only when isopenReadEquipment says they are open, and close
			// errors are swallowed. The references are cleared and timer2 disabled in every case,
			// so calling this repeatedly, as refItem_KeyDown does on each key, is harmless.
			if (Icardcom != null)
			{
				try
				{
					if (isopenReadEquipment)
					{
						Icardcom.CloseAllEuipment();
						isopenReadEquipment = false;
					}
				}
				catch
				{
				}
			}
			cardcom = null;
			Icardcom = null;
			timer2.Enabled = false;
		}
		#endregion

		#region 零售开单画面中文显示
        /// <summary>
		/// 单据设置中配置的文件名称
		/// </summary>
		public string Description
		{
			get { return ""; }
		}

		/// <summary>
		/// 开单画面标题。用于记录日志显示
		/// </summary>
		public String Title
		{
			get
			{
				return this.Text;
			}
		}
		/// <summary>
		/// 窗体图标
		/// </summary>
		public System.Drawing.Icon WindowIcon
		{
			get
			{
				return this.Icon;
			}
		}
        #endregion

		#region 零售需要的公共方法
		/// <summary>
		/// 根据自定义档案名得到其相应的小数点格式
		/// </summary>
		/// <param name="mappingName"></param>
		/// <returns></returns>
		public string GetItemCDefFormat(string mappingName)
		{
			// Single quotes are doubled before the name goes into the SQL literal. A null name is
			// formatted as an empty string between the quotes.
			string safeName = mappingName == null ? null : mappingName.Replace("'", "''");
			string sql = string.Format("SELECT ftinDecimalDigits FROM RMUserDefBase WITH(NOLOCK)"
				+" WHERE fchrDicDbName='{0}' ", safeName);
			object digit = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);
			// No matching row gives an empty format, so callers leave the value unformatted.
			if (digit == null)
			{
				return "";
			}
			int pdigit = Tools.GetIntColumnValue(digit);
			string strdigit = "";
			// Builds one zero per decimal place; for example 2 digits give "00", which becomes
			// "0.00". Zero digits leave the result empty with no decimal point.
			for (int i = 0; i < pdigit; i++)
			{
				strdigit = strdigit + "0";
			}
			if (!strdigit.Equals(""))
			{
				strdigit = "0." + strdigit;
			}
            return strdigit;
		}
        #endregion

		#region 从数据库提取特定的数据,显示到窗口中

		public void DiplayTotal()
		{
			// DataTotals must run first, because the four totals read below are the values it
			// recalculates.
			objItemData.DataTotals();
			ucRetailInfo.Quantity = objItemData.QuantityTotal;
			ucRetailInfo.Money = objItemData.FactSellMoneyTotal; //减去积分抵现
			ucRetailInfo.TotalMoney = objItemData.AccountReceivableTotal;
			ucRetailInfo.DiscountMoney = objItemData.DiscountMoneyTotal;
		}
		#endregion

        private void refItem_KeyDown(object sender, KeyEventArgs e)
        {
            // Up and Down are forwarded to the grid, so the selected row can move while focus
            // stays in the item box.
            switch (e.KeyCode)
            {
                case Keys.Up:
                    DealGridKeys(refItem, "{UP}");
                    break;
                case Keys.Down:
                    DealGridKeys(refItem, "{DOWN}");
                    break;
            }
            // Runs for every key, not just the arrows, so typing in the item box stops card
            // reading.
            CardReadClose();
        }

        /// <summary>
        /// 检查是否可以添加商品
        /// </summary>
        /// <returns></returns>
		public bool CheckBeforeAddItem()
		{
            //促销组合执行过程中不允许直接输入商品
            if (Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态")))
            {
                // While a promotion combination is active, typing an item with no Tag on refItem
                // cancels the promotion and rejects the entry.
                if (refItem.Tag == null || refItem.Tag.ToString().Length == 0)
                {
                    objEvents.AutoCancelSalePromotion();
                    return false;
                }
            }

			if (objItemData.PresellState == 1)
			{
				//订转销默认为不参与网上促销
				string sqlstr = " AND (ftinItemModel!=0) ";
				// The IndexOf check keeps the presell filter from being appended more than once
				// across repeated entries.
				if (refItem.ParentCondition.IndexOf(sqlstr) == -1)
				{
					refItem.ParentCondition = refItem.ParentCondition  + sqlstr;
				}
			}
			// Presell states 3 and 4 and states 5 and 6 each block entry with their own message.
			if (objItemData.PresellState == 3 || objItemData.PresellState == 4)
			{
                ItemData.MessageBox("预订", "YD0043");
				return false;
			}
			if (objItemData.PresellState == 5 || objItemData.PresellState == 6)
			{
                ItemData.MessageBox("预订", "YD0044");
				return false;
			}
            if (!ItemData.IsSaleState && ItemData.CurReturnType == ReturnType.Exchange)
			{
                ItemData.MessageBox("退换货", "THH0017");
				return false;
			}
			// The nested ORs reduce to four alternatives that require a salesperson. These are a
			// non-presell receipt, a presell that profits this store by store ID, a presell
			// shipped from this store, or center delivery.
			if (ModelRetailVouch.PreSellType == 0
				|| (ModelRetailVouch.PreSellType > 0 && ModelRetailVouch.ProfitTo == 0 && !string.IsNullOrEmpty(ModelRetailVouch.PreSellStoreID) && ModelRetailVouch.PreSellStoreID == Tools.GetStringSysPara("StoreId")
				|| (ModelRetailVouch.PreSellType > 0 && ModelRetailVouch.ProfitTo == 1 && !string.IsNullOrEmpty(ModelRetailVouch.ShipmentStoreID) && ModelRetailVouch.ShipmentStoreID == Tools.GetStringSysPara("StoreId")
				|| ModelRetailVouch.CenterDelivery == 1)))
			{
				//如果营业员为空,给一个默认值
				if (objItemData.EmployeeID.Equals(string.Empty))
				{
					// A missing salesperson is first filled from the configured default, and
					// otherwise the user is forced to enter one. If it is still empty afterwards,
					// the item is rejected.
					string saleid = Tools.GetStringSysPara("营业员ID");
					if (saleid.Equals(string.Empty))
					{
						objEvents.InputEmployee();//强制输入营业员
					}
					else
					{
						objItemData.EmployeeID = saleid;
						objItemData.EmployeeName = Tools.GetStringSysPara("营业员名称");
						objItemData.EmployeeCode = SysPara.GetString("EmployeeCode");
					}
					if (objItemData.EmployeeID.Equals(string.Empty))
					{
						return false;
					}
				}
			}
			// Entry is refused while the receipt is being paid by VIP points.
			if (isSaleByVipPoint)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0348);
				return false;
			}
			return true;
		}
		/// <summary>
		/// 填充窗体数据所需的（自加上）相关事件
		/// 会员汇总和促销方案的商品所需num的累加更新
		/// </summary>
		private void FillArchiveDataExternalMethod(ModelItem objNewMdlItem)
		{
			// The configuration node is optional; when it is absent, no extension runs after the
			// archive data is filled.
			XmlNode eventNode = xmlDoc.SelectSingleNode("Root/录入区/填充完商品档案数据/执行功能");
			if (eventNode == null)
			{
				return;
			}
			objEvents.ExternalMethod(eventNode as XmlElement, objNewMdlItem);
		}
		/// <summary>
		/// 由用户扩展（扩展类）实现
		/// 填充窗体数据完毕后执行的外部操作
		/// </summary>
		private void FillDataExternalMethod(ModelItem objNewMdlItem)
		{
			// Same pattern as FillArchiveDataExternalMethod but driven by a different node, and it
			// runs after all item data has been filled.
			XmlNode eventNode = xmlDoc.SelectSingleNode("Root/录入区/填充完商品所有数据事件/执行功能");
			if (eventNode == null)
			{
				return;
			}
			objEvents.ExternalMethod(eventNode as XmlElement, objNewMdlItem);
		}

		#region 商品录入相关事件
		/// <summary>
		/// Grid第一列弹出窗口前的操作
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void refItem_SelectFormOpenning(object sender, gerenalEventAgrs e)
		{
			URefControl refctrl = sender as URefControl;
			// Before the picker opens, a scanned barcode already in the grid is copied instead of
			// being queried again. Sale mode only matches rows with positive quantity and return
			// mode only rows with negative quantity.
			if (refctrl != null && refctrl.TextBox.TextBox.Text.Length > 0 && ItemData.Columns.Contains("fchrBarcodeScanned"))
			{
                DataRow[] scanDR = null;
                string scanText = refctrl.TextBox.TextBox.Text.Replace("'", "''");
                // MatchItemBarcode chooses whether fchrBarcode or fchrBarcodeScanned is compared
                // with the typed text.
                if (Tools.GetBoolSysPara("MatchItemBarcode"))
                {
                    if (ItemData.IsSaleState)
                        scanDR = ItemData.Select("fchrBarcode='" + scanText + "' and flotquantity >0");
                    else
                        scanDR = ItemData.Select("fchrBarcode='" + scanText + "' and flotquantity <0");
                }
                else
                {
                    if (ItemData.IsSaleState)
                        scanDR = ItemData.Select("fchrBarcodeScanned='" + scanText + "' and flotquantity >0");
                    else
                        scanDR = ItemData.Select("fchrBarcodeScanned='" + scanText + "' and flotquantity <0");
                }
				if (scanDR != null && scanDR.Length > 0)
				{
					myGridView.SelectLastRow();
					// RowIndex points at the last, blank entry row after SelectLastRow, and that
					// row receives a copy of the matched row's values.
					DataRow dr = ItemData.Rows[RowIndex];
                    dr.ItemArray = scanDR[0].ItemArray;
                    // Only with MatchItemBarcode is the copied quantity reset, to 1 for sale and
                    // -1 for return, or to 0 for a sale type of "2". Without it, the matched row's
                    // quantity is kept.
                    if (Tools.GetBoolSysPara("MatchItemBarcode"))
                    {
                        if (ItemData.IsSaleState)
                        {
                            dr["flotQuantity"] = 1;
							//判断如果当前的扫描商品是手工赠品，则数量设置为0
							if (ItemData.Columns.Contains("fintSaleType")
								&& Tools.GetStringColumnValue(dr["fintSaleType"]) == "2")
							{
								dr["flotQuantity"] = 0;
							}
                        }
                        else
                        {
                            dr["flotQuantity"] = -1;
                        }
                    }
					// Fresh IDs keep the copy from sharing identity with its source row, since
					// other logic such as the DoneSale lookup matches rows by GUID.
					dr["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
					dr["GUID"] = Guid.NewGuid().ToString();
					// A new blank row is added for the next entry, and AcceptChanges marks every
					// row as unchanged.
					ItemData.Rows.Add(ItemData.NewRow());
					ItemData.AcceptChanges();
					ShowDisplay(0);
					SetStateDiplayTotal();
                    myGridView.SelectLastRow();
                    refctrl.TextBox.TextBox.Text = "";
                    refctrl.Select();
                    refctrl.Focus();
                    refctrl.SelectAll();
					// Cancelling stops the picker from opening, because the item has already been
					// added from the existing row.
					e.Cancel = true;
					return;
				}
			}
			// Each guard below cancels the picker with its own message and stops later handlers
			// from running.
			if (this.PickUpSelfDoing == true)
			{
				//此操作拦截后，后续所有事件都不会触发
                if (ItemData.CurReturnType == ReturnType.AllToY)
				{
                    ItemData.MessageBox("修改商品", "XGSP0019");
				}
				else
				{
                    ItemData.MessageBox("修改商品", "XGSP0017");
				}
				e.Cancel = true;
				return;
			}
            if (!ItemData.IsSaleState && ItemData.CurReturnType == ReturnType.AllToY)
			{
                ItemData.MessageBox("修改商品", "XGSP0019");
				e.Cancel = true;
				return;
			}
            if (this.changeNoDoing == true)
			{
                ItemData.MessageBox("修改商品", "XGSP0018");
				e.Cancel = true;
				return;
			} 
			// The text is saved before CheckBeforeAddItem and written back afterwards.
			// refItem_RecordNoData also uses it to restore the query text.
			refText = refItem.TextBox.Text;
            if (!CheckBeforeAddItem())//控制录入商品重复执行
			{
				e.Cancel = true;
				return;
			}
			refItem.TextBox.Text = refText;//有部门限制时，能正常显示
			
			/// 上次促销吊起赠品编辑界面过程中被取消了，那么这次录入商品（是非赠品，
			/// 赠品吊起时不会调用该函数）的时候不能再吊起会员积分
			if (objItemData.AutoPopVipImport && objItemData.Count == 0)
			{
				objItemData.AutoPopVipImport = false;
				if (objItemData.Count > 0)
				{
					//已经录入商品了，就不应该再录入积分或优惠了
					return;
				}
				bool vipDis = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
				if (vipDis)
				{
					return;
				}
				bool ppg = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));
				if (ppg)
				{
					return;
				}
			}

			///如果录入商品与赠品促销相关，则吊起赠品编辑界面
			if (objItemData.IsMutilLargessSelect && !refItem.BackText.Equals(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0371) && objItemData.IsMutilLargessSelect)
			{
				// Gift selection is refused while any row already has ftinPresentType 2.
				if (objItemData.Select("ftinPresentType=2").Length > 0)
				{
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0364);
					e.Cancel = true;
					return;
				}
				frmLargessSelect frmLarSel = new frmLargessSelect();
				if (objItemData.PromotionPloyDetailID.Equals(""))
				{
                    RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0365);
					e.Cancel = true;
					return;
				}
                double AllRealMoney = 0;
                double AllRealQuantity = 0;
				//这个是用于保存赠品信息的那个表
				if (DoneBack == null || DoneBack.Rows.Count <= 0)//如果没有什么做过的退货单，一定是非退的所有商品
				{
					AllRealMoney = objItemData.FactSellMoneyTotal;
					AllRealQuantity = objItemData.QuantityTotal;
				}
				else if (DoneSale == null || DoneSale.Rows.Count <= 0)
				{
                    AllRealMoney = Convert.ToDouble(objItemData.Compute("sum(flotMoney)", "flotQuantity>=0"));
                    AllRealQuantity = Convert.ToDouble(objItemData.Compute("sum(flotQuantity)", "flotQuantity>=0"));
				}
				else
				{
					//重算本次商品所满足的数量
					for (int i = 0; i < objItemData.Rows.Count; i++)
					{
                        if (Tools.GetDblColumnValue(objItemData.Rows[i]["flotQuantity"]) <= 0)
							continue;//负商品肯定不会符合日期促销
						DataRow[] brightdr = DoneSale.Select(string.Format("GUID='{0}'",objItemData.Rows[i]["GUID"].ToString()));
						if (brightdr.Length <= 0)
						{
                            AllRealMoney = AllRealMoney + Convert.ToDouble(objItemData.Rows[i]["flotMoney"]);
                            AllRealQuantity = AllRealQuantity + Convert.ToDouble(objItemData.Rows[i]["flotQuantity"]);
						}
					}
				}
				frmLarSel.objFormRetail = this;
				frmLarSel.PromotionPloyDetailID = objItemData.PromotionPloyDetailID;
				frmLarSel.AllRealMoney = AllRealMoney;
				frmLarSel.AllRealQuantity = AllRealQuantity;
				frmLarSel.IniForm();
                // An OK result with quantity rows fills the chosen gifts. Either way the picker is
                // cancelled, because the gift form replaces it.
                if (frmLarSel.ShowDialog() == DialogResult.OK)
                {
                    bool cancel = false;
                    LargessQuantityDt = frmLarSel.dtQuan;
                    if (LargessQuantityDt == null || LargessQuantityDt.Rows.Count == 0)
                    {
                        e.Cancel = true;
                        return;
                    }
                    FillControl(frmLarSel.LargessItemSet, ref cancel, "", true);
                }
                e.Cancel = true;
                return;
			}
			// Removing the handler before adding it keeps exactly one subscription, however often
			// this handler runs.
			refItem.RecordNoData -= new UFIDA.Retail.Components.CustomEventHandler(refItem_RecordNoData);
			refItem.RecordNoData += new UFIDA.Retail.Components.CustomEventHandler(refItem_RecordNoData);
		}
		
		/// <summary>
		/// 如果查询没数据，那么查询静态促销
		/// 能查询的话，弹出查询窗口供选择
		/// 无论如何，不需要弹出窗口，所以不能用标准的NoData事件，需要自已的一套
		/// </summary>
        public void refItem_RecordNoData(object sender, gerenalEventAgrs e)
		{
            // IsQueryStaticPG tells the promotion-group discount that it is running as a static
            // query, and the result comes back through the static flags on SalesPromotionGroup.
            IsQueryStaticPG = true;
            this.RetailBillEvents.ItemDiscount("SalesPromotionGroup");

            // With no promotion data, the saved text is restored and the ordinary picker is
            // opened. Both flags are reset so the next query starts clean.
            if (SalesPromotionGroup.IsQueryNoData)
            {
                refItem.TextBox.TextBox.Text = refText;
                refItem.btnSelectClick();
                SalesPromotionGroup.IsQueryNoData = false;
                IsQueryStaticPG = false;
                return;
            }
            // When data was found, the promotion-group discount runs a second time to apply the
            // selection, and then the flags are cleared.
            if (SalesPromotionGroup.IsQueryData)
            {
                this.RetailBillEvents.ItemDiscount("SalesPromotionGroup");
                SalesPromotionGroup.IsQueryData = false;
                IsQueryStaticPG = false;
            }
		}

		/// <summary>
		/// 检索到数据并完成填充
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void refItem_FillControl(object sender,gerenalEventAgrs e)
		{
			// The current voucher model is attached to the item data before filling, because
			// FillControl works from objItemData.
			objItemData.mainRetailVouch = ModelRetailVouch;
            DataSet returnSet = refItem.SelectedDataSet;
            // e.Cancel is a property and cannot be passed by ref, so it goes through a local and
            // is copied back afterwards.
            bool cancelValue = e.Cancel;
            string args = e.Xml;
			FillControl(returnSet, ref cancelValue, args, false);
			e.Cancel = cancelValue;
		}
		#endregion

		#region 快捷键
		private void myShortCut_ShortCutClick(XmlNode node)
		{
			// Only nodes with exactly one child command act, and only when IsDisplay and the
			// node's condition both hold.
			if (node.ChildNodes.Count == 1)
			{
				bool isdisplay = Tools.GetBoolColumnValue(node.Attributes["IsDisplay"].Value);
				bool condition = CommonOperator.Condition(node, true);
				if (!isdisplay || !condition)
				{
					return;
				}
				XmlElement element = node.ChildNodes[0] as XmlElement;
				string name = Tools.GetStringAttribute(element, "名称");
				string tag = Tools.GetStringAttribute(element, "标识");
				bool innerCommand = Tools.GetBoolAttribute(element, "内部命令");
				
				//如果是内部命令,调用内部方法,否则先解析后再执行
				if (innerCommand)
				{
					// Three internal commands only move focus and return early, so they skip the
					// refresh and ShowRetailInfo below. Every other internal command goes through
					// CallFunction with 标识 as its tag.
					if (name == "VIPEnterDiscount")
					{
						VipSearchTxt.Select();
                        VipSearchTxt.TextBox.TextBox.Focus();
						VipSearchTxt.SelectAll();
						return;
					}
					else if (name == "EnterItem")
					{
						refItem.Select();
						refItem.TextBox.TextBox.Focus();
						refItem.SelectAll();
						return;
					}
					else if(name == "SetPromotionFocus")
                    {
                        tabControlRight.SelectTab(tabPromotion);
                        if (Discount.UFrmPromotionPicker.objSelectPromotionPloy != null)
                        {

                            Discount.UFrmPromotionPicker.objSelectPromotionPloy.Activate();
                            Discount.UFrmPromotionPicker.objSelectPromotionPloy.SetdgSelectFocus();
                        }
                        return;
                    }
					CallFunction(name, tag);

					// After a command, if rows exist, the data is not dynamic and a promotion
					// query is pending, the promotion-group discount is applied and its query flag
					// is cleared.
					if (objItemData.Rows.Count > 0 && !objItemData.IsDynamic && SalesPromotionGroup.IsQueryData)
					{
                        RetailBillEvents.IsAutomaticClosePG = true;
                        if(RetailBillEvents.IsAutomaticClosePG)
                        {
                            this.RetailBillEvents.ItemDiscount("SalesPromotionGroup");
                            SalesPromotionGroup.IsQueryData = false;
                        }
					}

				}
				else
				{
					// Non-internal commands are resolved by objEvents.ExternalMethod, so the
					// refresh and cursor placement that CallFunction would do are repeated here.
					objEvents.ExternalMethod(element);
					SetStateDiplayTotal();
					ShowCursorLocation(false, false);
				}
				//如果商品个数减少，右侧滚动条来回滑动
				ShowRetailInfo();
			}
		}
		#endregion

        #region 门店名称
        //门店名称的位置居中
        private void storeName_Paint(object sender, PaintEventArgs e)
        {
            // The store name is drawn at a fixed point, (129, 20), in an 18-point bold font, and a
            // new font and brush are created on every paint.
            Graphics g = e.Graphics;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            //获取门店名称
            string strStoreName = Tools.GetStringSysPara("StoreName");

            //字体
            Font font = new Font("微软雅黑", 18, FontStyle.Bold);

            g.DrawString(strStoreName, font, new SolidBrush(Color.Black), new PointF(129f, 20f));
        }
        #endregion
    
        public bool GetSystemPrintOnOff()
        {
            bool printOnOff=false;
            // A ReceiveMethod of 2 reads the gathering-voucher print flag; any other value reads
            // the retail-voucher print flag.
            if (Tools.GetIntSysPara("ReceiveMethod").Equals(2))
            {
                printOnOff = Tools.GetBoolSysPara("GatheringVouchPrintAfterSave");
            }
            else
            {
                printOnOff=Tools.GetBoolSysPara("RetailVouchPrintAfterSave");
            }
            return printOnOff;
        }

        public bool CanClose()
        {
            //打开过窗口问询是否确定退出
            bool canClose = false;
            // Confirmation is asked only when the receipt has items; an empty receipt always
            // closes.
            if (objItemData.Count > 0)
            {
                if (DialogResult.Yes == RetailMessageBox.ShowQuestion(this, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0045))
                {
                    canClose = true;
                }
            }
            else
            {
                //没有开过单，退出不需要询问
                canClose = true;
            }
            // On close, an open VIP display window is closed and the display is switched with the
            // same mode FormRetail_FormClosing uses.
            if (canClose)
            {
                if (ModelDisInfo.FrmVIPDisplay != null && !ModelDisInfo.FrmVIPDisplay.IsDisposed)
                {
                    ModelDisInfo.FrmVIPDisplay.Close();
                }
                ShowDisplay(2);
            }
            return canClose;
        }

    }
}

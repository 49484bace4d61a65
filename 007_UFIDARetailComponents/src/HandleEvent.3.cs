/*
 * Runs form events described by XML: each handler reads the attributes of an XmlElement or XmlNode
 * to find controls, properties, operators and values, reads values from controls found in srcForm
 * (or another form), and writes results back through SetControlProperty or into the detail table
 * of InitFormClass.DGrid. The free-item handlers build or collect an XML string describing item
 * options and quantity, the second one through a modal FrmFreeItems dialog that is cached in
 * frmDetail.ChildForm between calls. The condition handlers evaluate a comparison and, when it
 * holds, pass the node to DealNodeEvent and return its result; otherwise they return 1 or -1. The
 * assignment and expression helpers build a value from a literal, a control property, a '+'
 * concatenation or an XPath arithmetic expression, then store it in a control or a grid cell.
 */
using System;
using System.Data;
using System.Reflection;
using System.Reflection.Emit;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.Text;   
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DBResource;

namespace UFIDA.Retail.Components
{
	public partial class HandleEvent
	{
		/// <summary>
		/// 计算程序
		/// </summary>
		/// <param name="el">结点</param>
		/// <param name="src">产生该消息的对象</param>
		public void ItemFreeScanInput(XmlElement el, Control src)
		{
			//取值
			string ScanCodeControl		= el.GetAttribute("ScanCodeControl");
			// The type string tells HandleEventHelper.GetControlValues how to read the scan
			// control's value.
			string ScanCodeControlType	= el.GetAttribute("ScanCodeControlType");  //原控件类型

			string ScanCode				= "";

			string Free1	    = "";
			string Free1ControlType = "";
			string Free2	    = "";
			string FreeItemXMLControl		= el.GetAttribute("FreeItemXMLControl");
			string FreeItemXMLType			= el.GetAttribute("FreeItemXMLType");
			string FreeItemXMLBackType		= el.GetAttribute("FreeItemXMLBackType");    //原控件类型

			string ItemQuantityControl		= el.GetAttribute("ItemQuantityControl");
			string ItemQuantityControlType	= el.GetAttribute("ItemQuantityControlType");
			string ItemQuantity = "1";
			string FreeItemXml  = "";
			int RowNumber = 0;
			#region 控件实例
			Control ctrl = null;
			#endregion

			#region 变量
			ExUltraGrid mainGrid		= null;
            DataRow curRow              = null;
            DataTable curTable = new DataTable();
            DataSet curDataSet = new DataSet();
			#endregion

			// The grid's DataSource is cast directly to DataSet, so a grid bound to anything else
			// throws here; the detail table found by name is the one the current row is later
			// looked up in.
			mainGrid = this.InitFormClass.DGrid;
            curDataSet = (DataSet)mainGrid.DataSource;
			curTable = curDataSet.Tables [ApplicationConstraints.DetailTableName];

			//1.取数
			ctrl = FindControl(ItemQuantityControl,srcForm);
            // An empty or non-numeric quantity is replaced by "0", so the flotQuantity attribute
            // always carries a numeric string; for example "abc" becomes "0" and "3" stays "3".
            ItemQuantity = HandleEventHelper.GetControlValues(ctrl,ItemQuantityControlType);
			if (ItemQuantity == "")
			{
				ItemQuantity = "0";
			}
			if ( !Tools.IsNumeric(ItemQuantity))
			{
				ItemQuantity = "0";
			}
			// The scan code value decides whether any XML is built; only the exact string "1" does
			// so.
			ctrl = FindControl(ScanCodeControl,srcForm);
            ScanCode = HandleEventHelper.GetControlValues(ctrl,ScanCodeControlType);
			//VaildItemScan
			if(ScanCode == "1")
			{
				// The Item element is opened here and closed by the later Format that appends
				// flotQuantity and Index, so both branches below must finish the same element.
				FreeItemXml = "<Root number=\"1\"> <Item ";
				// Reads attribute pairs Free1Control/Free1ControlType through
				// Free10Control/Free10ControlType; only non-empty values are added, e.g. a Free3
				// value "red" appends fchrFree3="red".
				for(int i=1;i<11;i++)
				{
					Free1 = el.GetAttribute(string.Format("Free{0}Control",i.ToString()));
					Free1ControlType = el.GetAttribute(string.Format("Free{0}ControlType",i.ToString()));
                    ctrl = FindControl(Free1, srcForm);
                    Free2 = HandleEventHelper.GetControlValues(ctrl, Free1ControlType);

					if (Free2 != "")
					{
						FreeItemXml = string.Format("{0} fchrFree{1}=\"{2}\"  ",FreeItemXml,i,Free2);
					}
				}

				// RowNumber is the grid's current row index; DetailRowsindex maps that index to a
				// row of the detail table so it can be tested for emptiness.
				RowNumber = mainGrid.CurrentRowIndex;
				curRow = DetailRowsindex(curTable,mainGrid.CurrentRowIndex);
				// An empty current row is marked Index="-1"; otherwise the real index is used,
				// e.g. quantity 2 on row 3 ends the XML with flotQuantity="2" Index="3"/> </Root>.
				if (IsEmptyRow(curRow))
				{
					FreeItemXml = string.Format("{0} flotQuantity=\"{1}\"  Index=\"-1\"/> </Root>  ",FreeItemXml,ItemQuantity);
				}
				else
				{
					FreeItemXml = string.Format("{0} flotQuantity=\"{1}\"  Index=\"{2}\"/> </Root>  ",FreeItemXml,ItemQuantity,RowNumber);
				}
			}

			//2.初始化			
			if(FreeItemXml != "")
			{
				// Nothing is written when the scan code was not "1", because FreeItemXml is still
				// empty then.
				ctrl = FindControl(FreeItemXMLControl,srcForm);
				SetControlProperty(ctrl,FreeItemXMLType,FreeItemXml);
			}
		}

		/// <summary>
		/// 进销存单证使用的处理方法
		/// </summary>
		/// <param name="el"></param>
		/// <param name="src"></param>
		public void ResetFreeItemMaxtrixForm(System.Xml.XmlElement el, System.Windows.Forms.Control src)
		{
			// Clearing ChildForm makes the next ItemFreeMatrixInput build and initialise a fresh
			// FrmFreeItems instead of reusing the cached dialog.
			frmDetail fd = this.GetDetailForm(src) as frmDetail;
			if(fd != null)
			{
                fd.ChildForm = null;
			}
		}


        /// <summary>
        /// 取得窗体标题
        /// </summary>
        /// <param name="strItemIDValue"></param>
        /// <returns></returns>       
        public string GetFormText(string strItemIDValue)
        {
            string strItemCode = string.Empty;

            string strItemName = string.Empty;
            string strFormText = string.Empty;

            // Single quotes are doubled so the ID fits inside the SQL string literal, and a null
            // ID becomes an empty string; for example O'B becomes O''B.
            string strSql = string.Format("SELECT fchrItemCode, fchrItemName FROM Item WHERE fchrItemID ='{0}'", (strItemIDValue ?? string.Empty).Replace("'", "''"));

            try
            {
                DataTable localItem = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

                // When no row matches, code and name stay empty and the title format is still
                // applied with two empty values.
                if (localItem.Rows.Count > 0)
                {
                    strItemCode = localItem.Rows[0][0].ToString();
                    strItemName = localItem.Rows[0][1].ToString();
                }
                // The resource string is a format with {0} for the item code and {1} for the item
                // name.
                strFormText = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0028, strItemCode, strItemName);                
            }
            catch(Exception ex )
            {
                // Any query or format failure is logged and a fixed resource text is returned, so
                // callers never see an exception from this method.
                Logger.WriteLine(ex.Message);
                strFormText = UFIDA_Retail_Components.RES_STR_INFO_0299;
            }

            return strFormText;
        }




		/// <summary>
		/// 计算程序
		/// </summary>
		/// <param name="el">结点</param>
		/// <param name="src">产生该消息的对象</param>
		public void ItemFreeMatrixInput(XmlElement el, Control src)
		{
			#region 变量
			Control ctrl = null;
			



			//取值
			string ItemIDControl			= el.GetAttribute("ItemIDControl");
			// The item ID is read before the try block below, so a failure in FindControl or
			// GetControlValues here is not caught by its handler.
			string ItemIDControlType		= el.GetAttribute("ItemIDControlType");
			ctrl = FindControl(ItemIDControl,srcForm);
			string ItemIDValue				= HandleEventHelper.GetControlValues(ctrl,ItemIDControlType);
			string ItemQuantityControl		= el.GetAttribute("ItemQuantityControl");
			string ItemQuantityControlType	= el.GetAttribute("ItemQuantityControlType");
			string ItemQuantityBackType		= el.GetAttribute("ItemQuantityControlBackType");
			
			string FreeItemXMLControl		= el.GetAttribute("FreeItemXMLControl");
			string FreeItemXMLType			= el.GetAttribute("FreeItemXMLType");
			string FreeItemXMLBackType		= el.GetAttribute("FreeItemXMLBackType");
			string FreeItemXMLValue			="";

			string ProduceDateControl		= el.GetAttribute("ProduceDateControl");
			string ProduceDateControlType	= el.GetAttribute("ProduceDateControlType");
			string BatchCodeControl			= el.GetAttribute("BatchCodeControl");
			string BatchCodeControlType		= el.GetAttribute("BatchCodeControlType");
			string PositionControl			= el.GetAttribute("PositionControl");
			// CheckShowCaculateBalance is parsed with Tools.GetBoolColumnValue and later passed to
			// the dialog in both the reuse and the create path.
			bool ShowBalanceAccount = Tools.GetBoolColumnValue(el.GetAttribute("CheckShowCaculateBalance"));

			string BackStockString			= "";
			bool boolFromXMLISNULL			=false;
			bool boolItemInDGrid			= false;
			bool bFreeItemsExist			= false;
			XmlNodeList xnlFreeItems		= null;
			XmlNode xnFreeItem				= null;
			int RowIndex					= 0;

			ExUltraGrid tempGrid = null;
			DataTable childTable = new DataTable();
			DataTable tempTable= new DataTable();
			DataSet tempDataSet= new DataSet();

			DataRow curRow			= null;
			string unitName			= "";
			string position			= "";
			#endregion

			try
			{
				bool boolFreeItemExist = false;

				// When the item has no free items, the user is warned and the form that holds src
				// is closed before returning.
				boolFreeItemExist = FreeItemDataAccesser.CheckFreeItem(ItemIDValue);

				if(!boolFreeItemExist)
				{
					RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0029);
                    if (src != null && src.FindForm() != null)
                    {
                        src.FindForm().Close();
                    }					
					return;
				}				

				// Only a frmDetail source form continues, because the cached dialog is kept in its
				// ChildForm property.
				frmDetail	fd = this.srcForm as frmDetail;
				if(fd == null)
				{
					return ;
				}

				//初始化， 如果窗体没有了，则显示
                FrmFreeItems childForm = null;
				// Reuse path: calling ShowDialog on a form that is already visible throws, so a
				// visible cached dialog ends the event instead.
				if(fd.ChildForm != null)
				{
					childForm = fd.ChildForm as FrmFreeItems;
					if (childForm.Visible)
						return;
					
					//是否显示仓位
					if (string.IsNullOrEmpty(PositionControl)==false)
					{
						childForm.ShowPosition = true;
						RefControl calPosControl = FindControl(PositionControl, fd) as RefControl;
						childForm.SetPositionProperty("fchrPosName", "ControlValue", calPosControl.ControlValue);
						childForm.SetPositionProperty("fchrPosName", "RefName", calPosControl.RefName);
					}
					//设置结存数量
					childForm.CheckShowCaculateBalance = ShowBalanceAccount;
				}
				else
				{
					// Create path: properties are assigned first and InitForm is called only after
					// ItemID, ShowPosition, the balance flag and TempleNode are set.
					childForm = new FrmFreeItems();

					//1.1取数
					childForm.ItemID = ItemIDValue;
					if (string.IsNullOrEmpty(PositionControl)==false)
					{
						childForm.ShowPosition = true;
					}
					//设置显示库存
					childForm.CheckShowCaculateBalance = ShowBalanceAccount;
                    // The title lookup has its own try block so a failure only leaves the default
                    // title instead of aborting the dialog.
                    try
                    {
                        childForm.Text = GetFormText(ItemIDValue);
                        childForm.StartPosition = FormStartPosition.CenterScreen;
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteLine(ex.Message);
                    }
					//编辑时可修改之前设定的自由项信息
					childForm.ItemFreeMSG= string.Empty;
					childForm.FromXMLISNULL =boolFromXMLISNULL;

					//1.2初始化
					childForm.TempleNode = el.OwnerDocument;
					childForm.InitForm();


					//设置仓位
					if (string.IsNullOrEmpty(PositionControl)==false)
					{
						// Position values are set after InitForm here, while the reuse path sets
						// them directly on the already initialised form.
						RefControl calPosControl = FindControl(PositionControl, fd) as RefControl;
						childForm.SetPositionProperty("fchrPosName", "ControlValue", calPosControl.ControlValue);
						childForm.SetPositionProperty("fchrPosName", "RefName", calPosControl.RefName);
					}						
					
					//计算窗体显示的位置,以防止不可见
					Screen[] sc = Screen.AllScreens;
					int x = src.Width+src.Location.X +src.FindForm().Location.X;
					int y = src.Height*2+ src.Location.Y + src.FindForm().Location.Y;
					int maxWidth = sc[0].Bounds.Width;
					int maxHeight = sc[0].Bounds.Height-src.Height*2;
					// The horizontal fallback reads enex, so it expects src to be an
					// ExNumbericText.
					ExNumbericText enex = src as ExNumbericText;
					if (maxWidth < (x+childForm.Width))
					{
						x = ((src.Location.X) + src.FindForm().Location.X - childForm.Width + (enex.Width-enex.TextBox.Width));
					}
					if (maxHeight < (y+childForm.Height))
					{
						y = ((src.Location.Y) + src.FindForm().Location.Y - childForm.Height + src.Height);
					}
				}



				//2.模态显示
				DialogResult Result = childForm.ShowDialog();
					
				//3.取值返回
				if(DialogResult.OK == Result)
				{	
					// The dialog is cached only after OK, which is what lets later calls take the
					// reuse path.
					fd.ChildForm = childForm;
					FreeItemXMLValue = childForm.ItemFreeXML;//返回的自由项XML
					
					XmlDocument xd=new XmlDocument();
					// The returned root element carries the quantity in number and the position in
					// fchrPosID/fchrPosName; an empty result sets the quantity to "0".
					if (FreeItemXMLValue != "")
					{
						xd.LoadXml(FreeItemXMLValue);
                        BackStockString = xd.DocumentElement.GetAttribute("number");
                        position = xd.DocumentElement.GetAttribute("fchrPosID");
                        unitName = xd.DocumentElement.GetAttribute("fchrPosName");
					}
					else
					{
						BackStockString = "0";
					}
					if(!IsEmptyRow(curRow))
					{
						if(boolItemInDGrid)
						{
							// Looks for an Item matching the current grid row: a non-negative
							// Index is compared directly, Index -2 compares its RowNumber instead;
							// e.g. on row 4 an Item with Index="-2" RowNumber="4" counts as a
							// match.
							xnlFreeItems = xd.SelectNodes("Root/Item");
							for (int i=0;i<xnlFreeItems.Count;i++)
							{
								xnFreeItem = xnlFreeItems[i];
								RowIndex = Tools.GetIntAttribute((XmlElement)xnFreeItem,"Index");
								if(RowIndex >=0)
								{
									if(RowIndex == tempGrid.CurrentRowIndex)
									{
										bFreeItemsExist = true;
									}
								}
								else if(RowIndex == -2)
								{
									RowIndex = Tools.GetIntAttribute((XmlElement)xnFreeItem,"RowNumber");
									if(RowIndex == tempGrid.CurrentRowIndex)
									{
										bFreeItemsExist = true;
									}
								}
							}
							// With no matching Item, a new Item with Index="-2" and RowNumber set
							// to the current row is appended and the XML is serialised again.
							if(!bFreeItemsExist)
							{
								XmlNode xnItems = xd.SelectSingleNode("//Root");
								XmlNode xnItem = AddSubNode(xnItems as XmlElement, "Item");
								SetAttribute(xnItem as XmlElement,"Index", "-2");
								SetAttribute(xnItem as XmlElement,"RowNumber",Tools.GetStringColumnValue(tempGrid.CurrentRowIndex));
								FreeItemXMLValue = xd.OuterXml;
							}
						}						
					}

					//返回
					ctrl = FindControl(ItemQuantityControl,srcForm);
					// The property written on the quantity control comes from
					// ItemQuantityControlBackType, not ItemQuantityControlType.
					SetControlProperty(ctrl,ItemQuantityBackType,BackStockString);

					ctrl = FindControl(FreeItemXMLControl,srcForm);
					SetControlProperty(ctrl,FreeItemXMLType,FreeItemXMLValue);

					// The "字符串" type makes the second argument a literal, so these lines lock
					// flotQuantity and disable the 生产日期 and 批号 controls.
					AssignValueToDest("flotQuantity.Lock","true","字符串");
					AssignValueToDest("生产日期.EnableControl","false","字符串");
					AssignValueToDest("批号.EnableControl","false","字符串");

					//返回仓位
					if (string.IsNullOrEmpty(PositionControl)==false)
					{
						ctrl = FindControl(PositionControl, srcForm);
						// ApplicationConstraints.NullValueID from the dialog clears both the value
						// and the displayed name of the position control.
						if (position == ApplicationConstraints.NullValueID)
						{
							SetControlProperty(ctrl, "ControlValue", "");
							SetControlProperty(ctrl, "RefName", "");
						}
						else
						{
							SetControlProperty(ctrl, "ControlValue", position);
							SetControlProperty(ctrl, "RefName", unitName);
						}
					}

					if(childForm.IsAdd)
					{
						if (fd == null)
						{
							return;
						}
                        // The dialog's IsAdd flag is copied to the detail form before SendKeys
                        // sends Alt+F to the active window.
                        fd.IsAdd = childForm.IsAdd;

						SendKeys.Send("%F");
					}
				}
				else if(DialogResult.Cancel == Result)
				{
					// Cancel also locks the quantity field; any other dialog result leaves the
					// controls unchanged.
					AssignValueToDest("flotQuantity.Lock","true","字符串");
				}
			}
			catch(Exception ex)
			{
                // Every exception in the handler is logged and shown to the user with its message
                // appended to a resource text.
                Logger.WriteLine(ex.Message);
				RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0030 + ex.Message);
			}
		}

		/// <summary>
		/// parentNode must belong to a document, because the new element is created through its
		/// OwnerDocument and appended as its last child.
		/// </summary>
		private XmlNode AddSubNode(XmlNode parentNode, string nodeName)
		{
			XmlNode childNode = parentNode.OwnerDocument.CreateElement(nodeName);
			parentNode.AppendChild(childNode);
			return childNode;
		}

		/// <summary>
		/// Updates the attribute when present, otherwise creates it and appends it, so calling it
		/// twice with the same name keeps a single attribute.
		/// </summary>
		private void SetAttribute(XmlElement node, string attributeName, string attributeValue)
		{
			if (node.HasAttribute(attributeName))
			{
				node.Attributes[attributeName].Value = attributeValue;
			}
			else
			{
				XmlAttribute att = node.OwnerDocument.CreateAttribute(attributeName);
				att.Value = attributeValue;
				node.Attributes.Append(att);
			}
		}

		/// <summary>
		/// 检验取得值是否为整数
		/// </summary>
		/// <param name="el">事件标签</param>
		/// <param name="src">产生该事件的对象</param>
		/// <returns>布尔型</returns>
		/// <remarks>
		///       事件函数执行该方法调用形式为:Determinant
		/// </remarks>
		private bool DeterminantInt(XmlElement el,Control src)
		{
			// 对象 names the control to check; ErrorInfo is a resource key resolved with the
			// template ID and the culture from the UICultureName system parameter.
			string Control = el.GetAttribute("对象");
			string ErrorInfo = el.GetAttribute("ErrorInfo");
			
			ErrorInfo=Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID,ErrorInfo,new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
		    
			string ctrlType = el.GetAttribute("ControlType");
			string s = null;
			double d = 0;
			//取得小数点位数
			bool boolIntFeed =SysPara.QuantityWithFraction();
			if ( boolIntFeed )
			{
				Control ctrl =null;
                ctrl = FindControl(Control, srcForm);
                s = Tools.GetStringColumnValue(HandleEventHelper.GetControlValues(ctrl, ctrlType));
                
				// An empty or non-numeric value shows the warning and returns false, the same as a
				// fractional one.
				if (s!="" )
				{
					if(Tools.IsNumeric(s))
					{
						d = Tools.GetDblColumnValue(s);

						// Comparing with the int cast detects a fractional part: 2.0 passes, 2.5
						// shows the warning and returns false.
						if (d!= (int)d)
						{
							RetailMessageBox.ShowWarning(ErrorInfo);
							return false;
						}
						else
						{
							return true;
						}
					}
					else
					{
					    RetailMessageBox.ShowWarning(ErrorInfo);
						return false;
					}
				}
				else
				{
					RetailMessageBox.ShowWarning(ErrorInfo);		
					return false;
				}
			}
			else
			{
				return true;
			}
		}

		/// <summary>
		/// 进行系统参数的条件判断
		/// </summary>
		/// <param name="curNode">节点信息</param>
		/// <returns>整型</returns>
		/// <remarks>
		///       事件函数执行该方法调用形式为:SysPara
		/// </remarks>
		private int CalSysParaCondition(XmlNode curNode, Control sourceControl)
		{
			// The parameter value is compared with Value as an exact, case-sensitive string; on a
			// match the node's children run through DealNodeEvent and its result is returned.
			string sysParaName			= ((XmlElement)curNode).GetAttribute("SysPara");
			string Value				= ((XmlElement)curNode).GetAttribute("Value");
			string ErrInfo			= ((XmlElement)curNode).GetAttribute("ErrInfo");

			ErrInfo=Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID,ErrInfo,new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
		    
			string SPValue = "";
			SPValue = Tools.GetStringSysPara(sysParaName);
			if(SPValue == Value)
			{
				//继续值为控件而非窗体
				return DealNodeEvent(curNode,sourceControl);
			}
			else
			{
				// A mismatch warns only when an error text is configured and always returns 1.
				if (ErrInfo != "")	Retail.Common.RetailMessageBox.ShowWarning(ErrInfo);
				return 1;
			}
		}

         /// <summary>
         /// Same idea as the srcForm overload below, but controls are looked up in oMain.
         /// </summary>
         private int CalCondition(XmlNode curNode, frmMain oMain,Control src)
        {     
			//取得判定条件
			string ctrlName = ((XmlElement)curNode).GetAttribute("对象");                       //控件名
			string Symbol = ((XmlElement)curNode).GetAttribute("符号");                         //比较符
			string compValue = ((XmlElement)curNode).GetAttribute("表达式");	                //判定值
			
			string compValueWorkArea = null;
			string propName = "ControlValue";
			
			//进行检查
			if (ctrlName == "")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0031);
				return -1;
			}
			// "Name.Prop" selects a property other than ControlValue, e.g. "txtQty.Text"; a name
			// with more than one dot is kept whole and still reads ControlValue.
			if (ctrlName.IndexOf('.') > 0)
			{
				string[] strs = ctrlName.Split('.');
				if (strs.Length == 2)
				{
					ctrlName = strs[0];
					propName = strs[1];
				}
			}

            Control ctrl = FindControl(ctrlName,oMain);
			
			if (ctrl == null)
			{
				RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0032, ctrlName));
				return -1;
			}
			PropertyInfo pInfo = GetPropertyInfo(ctrl,propName);
			string  ctrlValue = GetPropertyValue(ctrl,pInfo).Trim();
			
			//判断值是否为空
			if (compValue == "空")
			{
				if (Symbol == "=" && ctrlValue != "")
				{
					return 1;
				}

                return DealNodeEvent(curNode, src, ctrl);
			}
			//判断值是否为定值
			if(!Tools.IsNumeric(compValue))
			{
                Control calCompCtrl = FindControl(compValue, oMain);
                if (calCompCtrl == null)
                    compValueWorkArea = compValue;
                else
                    compValueWorkArea = (string)calCompCtrl.GetType().InvokeMember("ControlValue",
                                                                                    BindingFlags.GetProperty, null, calCompCtrl, null);               
                
                // Numeric pairs go through Judge; otherwise only "=", "!=" and "<>" are supported,
                // as plain string comparisons.
                if (Tools.IsNumeric(ctrlValue) && Tools.IsNumeric(compValueWorkArea))
                {
                    if (Judge(Convert.ToDouble(ctrlValue), Convert.ToDouble(compValueWorkArea), Symbol) > 0)
                    {
                        return this.DealNodeEvent(curNode, src, ctrl);
                    }
                }
                else
                {
                    if (Symbol == "=" && (ctrlValue == compValueWorkArea))
                    {
                        return DealNodeEvent(curNode, src, ctrl);
                    }
                    else if ((Symbol == "!=" || Symbol == "<>") && (ctrlValue != compValueWorkArea))
                    {
                        return DealNodeEvent(curNode, src, ctrl);
                    }
                }
			}
            else if (Judge(Convert.ToDouble(ctrlValue), Convert.ToDouble(compValue), Symbol) > 0)
                      return DealNodeEvent(curNode, src, ctrl);

			// 1 means the condition did not hold and no child event ran.
			return 1;
        }

		private bool CheckControlValue(XmlNode curNode, Form sourceForm)
		{
			// Returns false for a null form; only "=" and "<>" can return true, both comparing
			// case-insensitively through ToUpper.
			if(sourceForm == null) return false;

			//获取值
			string CtrlName = ((XmlElement)curNode).GetAttribute("对象");  //控件名
			string Symbol = ((XmlElement)curNode).GetAttribute("符号");	                  //判定字符
			string compValue = ((XmlElement)curNode).GetAttribute("表达式");		      //判定值

			//取得控件值
			Control sourceCtrl = FindControl(CtrlName,sourceForm);
			PropertyInfo pInfo = GetPropertyInfo(sourceCtrl,"ControlValue");
			string  ctrlValue = GetPropertyValue(sourceCtrl,pInfo).Trim();
			
			if(Symbol == "=" && compValue.ToUpper() == ctrlValue.ToUpper())
			{
				return true;
			}
			else if(Symbol == "<>" && compValue.ToUpper() != ctrlValue.ToUpper())
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// 对象, 属性 and 窗体 are comma lists and each needs at least two entries; every 窗体 entry is the
		/// name of a property on InitFormClass that returns the Form holding the matching control.
		/// </summary>
		private int CalCompare(XmlNode curNode, Control src)
		{
			#region 变量声明
            string[] objs, types, forms;
			#endregion

			#region 取得判定条件
			string obj   = ((XmlElement)curNode).GetAttribute("对象");    //控件名
			

			
			string attribute             = ((XmlElement)curNode).GetAttribute("属性");		
			string form                  = ((XmlElement)curNode).GetAttribute("窗体");     //窗体
			string Relation                  = ((XmlElement)curNode).GetAttribute("符号");            //比较符
			string CompareType            = ((XmlElement)curNode).GetAttribute("类型");     // 比较类型
		    string errorInformation      = ((XmlElement)curNode).GetAttribute("ErrorInfo");    //提示信息
		    
			errorInformation=Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID,errorInformation,new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
		    




			objs=obj.Split(',');    //取得两个控件
			types=attribute.Split(',');//取得控件属性
			forms=form.Split(',');  //取得两个控件所在的窗体

            string[] res = new string[2];

			for(int i=0;i<2;i++)
			{
				// The form is fetched by reflection, so an entry that names no such property makes
				// GetProperty return null and the call throws.
				Form srcForm = InitFormClass.GetType().GetProperty(forms[i]).GetValue(InitFormClass,null) as Form;
				Control ctrl = FindControl(objs[i],srcForm);

				//取得控件类型
				PropertyInfo pInfo=GetPropertyInfo(ctrl,types[i]);
				//取得两个控件的值
				res[i]=GetPropertyValue(ctrl,pInfo).Trim();
			}
			#endregion

			#region 比较,判定
			double c=0;

            try
            {
                // "DATETIME" (any case) compares as dates and c is the sign from CompareTo; any
                // other type uses the numeric difference. A parse failure returns -1 without a
                // warning.
                if (CompareType.ToUpper() == "DATETIME")
                {
                    c = Convert.ToDateTime(res[0]).CompareTo(Convert.ToDateTime(res[1]));
                }
                else
                {
                    c = Convert.ToDouble(res[0]) - Convert.ToDouble(res[1]);
                }
            }
            catch(Exception)
            {
                return -1;
            }

            // Example: values "10" and "7" give c = 3, so ">=", ">", "!=" and "<>" run
            // DealNodeEvent; "<", "<=" and "=" fall through to the warning.
            if (Relation == ">=" && c >= 0)
            {
                return DealNodeEvent(curNode, src);
            }
            else if (Relation == "<=" && c <= 0)
            {
                return DealNodeEvent(curNode, src);
            }
            else if (Relation == "<" && c < 0)
            {
                return DealNodeEvent(curNode, src);
            }
            else if (Relation == ">" && c > 0)
            {
                return DealNodeEvent(curNode, src);
            }
            else if (Relation == "=" && c == 0)
            {
                return DealNodeEvent(curNode, src);
            }
            else if (Relation == "!=" || Relation == "<>")
            {
                if (c != 0)
                {
                    return DealNodeEvent(curNode, src);
                }
            }
			#endregion

            // Any failed or unknown relation shows the resolved warning and returns -1, unlike the
            // condition handlers, which return 1.
            RetailMessageBox.ShowWarning(errorInformation);
            return -1;
		}

		/// <summary>
		/// Looks controls up in srcForm; an empty 表达式 is treated like "空".
		/// </summary>
		private int CalCondition(XmlNode curNode, Control src)
		{
           
			//获取值
			string ctrlName= ((XmlElement)curNode).GetAttribute("对象");       //控件名
			string Symbol= ((XmlElement)curNode).GetAttribute("符号");                 //比较符
			string compValue= ((XmlElement)curNode).GetAttribute("表达式");              //判定值
			
			string propName="ControlValue";
			
			if(ctrlName=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0031);
				return -1;
			}
			if(ctrlName.IndexOf('.')>0)
			{
                string[] sArr=ctrlName.Split('.');
				if(sArr.Length==2)
				{
					ctrlName=sArr[0];
					propName=sArr[1];
				}
			}

			//取得控件值
            Control calTempCtrl = FindControl(ctrlName, srcForm);
            
			if (calTempCtrl == null)
			{
				RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0032, ctrlName));
				return -1;
			}
            PropertyInfo pInfo = GetPropertyInfo(calTempCtrl, propName);
            string ctrlValue = GetPropertyValue(calTempCtrl, pInfo).Trim();

			// "=" with a non-empty value and "!=" with an empty value return 1; any other
			// combination runs the child events with the found control.
			if (compValue == "空" || compValue == "")
			{
				if (Symbol == "=" && ctrlValue != "")
				{
					return 1;
				}
				if (Symbol == "!=" && ctrlValue == "")
				{
					return 1;
				}

                return DealNodeEvent(curNode, src, calTempCtrl);
			}
			// A numeric 表达式 is compared through Judge after converting both sides with
			// Tools.GetDblColumnValue.
			if (Tools.IsNumeric(compValue))
			{
                if (Judge(Tools.GetDblColumnValue(ctrlValue), Tools.GetDblColumnValue(compValue), Symbol) > 0)
                    return DealNodeEvent(curNode, src, calTempCtrl);
                return 1;
			}

            string valueWorkArea;
            // A non-numeric 表达式 is tried as a control name in srcForm first and falls back to the
            // literal text.
            Control calCompCtrl = FindControl(compValue, srcForm);
            if (calCompCtrl == null)
                valueWorkArea = compValue;
            else
                valueWorkArea = (string)calCompCtrl.GetType().InvokeMember("ControlValue",
                                                                                BindingFlags.GetProperty, null, calCompCtrl, null);
           

			if(Tools.IsNumeric(ctrlValue) && Tools.IsNumeric(valueWorkArea))
			{
                if (Judge(Tools.GetDblColumnValue(ctrlValue), Tools.GetDblColumnValue(valueWorkArea), Symbol) > 0)
                    return DealNodeEvent(curNode, src, calTempCtrl);
                return 1;
			}
			else
			{
				// Besides equality and inequality, "startswith" and "endswith" test the control
				// value against the other value as a prefix or suffix.
				if (Symbol == "=" && ctrlValue == valueWorkArea)
				{
					return DealNodeEvent(curNode, src, calTempCtrl);
				}
				else if ((Symbol == "!=" || Symbol == "<>") && ctrlValue != valueWorkArea)
				{
					return DealNodeEvent(curNode, src, calTempCtrl);
				}
				else if (Symbol == "startswith" && ctrlValue.StartsWith(valueWorkArea))
				{
					return DealNodeEvent(curNode, src, calTempCtrl);
				}
				else if (Symbol == "endswith" && ctrlValue.EndsWith(valueWorkArea))
				{
					return DealNodeEvent(curNode, src, calTempCtrl);
				}
			}

			// 1 is returned whenever no operator matched, including unknown operators.
			return 1;
		}

		/// <summary>
		/// 对命令对象赋值
		/// </summary>
		/// <param name="obj">对象</param>
		/// <param name="express">表达式</param>
		private void CalStringValue(string obj,string express)    //对象  表达式
		{
			// Parts between '+' are joined in order: numeric parts as written, others as a control
			// name with an optional ".Prop"; for example with txtA "X" and txtB.Text "Y",
			// "txtA+2+txtB.Text" gives "X2Y" when Tools.IsNumeric accepts "2".
			string[] ss=express.Split('+');
            string workArea = string.Empty;

			for(int i = 0;i< ss.Length;i++)
			{
				if(!Tools.IsNumeric(ss[i]))
				{
					string[] sn=ss[i].Split('.');
					string prop="ControlValue";
					if(sn.Length==2)
					{
						prop=sn[1];
					}
					//编辑界面
					Control ctrl=FindControl(sn[0],srcForm);
					// A part naming no control in srcForm adds nothing to the result.
					if(ctrl!= null)
					{
                        string ctrlValue = ctrl.GetType().InvokeMember(prop, BindingFlags.GetProperty, null, ctrl, null).ToString();
                        workArea += ctrlValue;
					}
				}
                else
                {
                    workArea += ss[i];
                }
			}		

			//编辑界面
            Control objCtrl = FindControl(obj, srcForm);
			if(objCtrl != null)
			{
				// The joined string is always written to the target's ControlValue, and only when
				// the target exists.
				SetControlProperty(objCtrl, "ControlValue", workArea);
			}
		}





		/// <summary>
		/// The source control is always read from srcForm; the destination is looked up in
		/// InitFormClass.MainForm only when FormChildren is false and boolContralFormChildren is
		/// true, and in srcForm in every other case.
		/// </summary>
		public void AssignValueToDest(string dest,string source,string sType,bool  FormChildren,bool boolContralFormChildren)
		{
			string sourceValueInWork = "";			//工作区中的值
			string sourceControlName = "";			//工作区中控件的属性
			string[] sourceControlsName = null;		//工作区中的控件
			Control ctrl = null;					//工作区中的控件


			// "字符串" makes source a literal; any other type reads it as "Control" or
			// "Control.Prop", defaulting to ControlValue.
			if(sType !="字符串")
			{
				//取得控件及其属性和工作区值
				sourceControlsName = source.Split('.');
				sourceControlName = "ControlValue";
				if(sourceControlsName.Length == 2)
				{
                    sourceControlName = sourceControlsName[1];
				}
				ctrl = FindControl(sourceControlsName[0],srcForm);
				if(ctrl != null)
				{
                    sourceValueInWork = ctrl.GetType().InvokeMember(sourceControlName, BindingFlags.GetProperty, null, ctrl, null).ToString();
				}
			}
			else
			{
				sourceValueInWork = source;
			}
			
			string[] destControlsName = dest.Split('.');		//目标控件
			string destControlProperty = "ControlValue";		//目标控件属性
			if(destControlsName.Length == 2 )
			{
                destControlProperty = destControlsName[1];
			}
			if(FormChildren)
			{
				ctrl = FindControl(destControlsName[0],srcForm);  //事件所在窗体的控件
			}
			else
			{
				
				if(boolContralFormChildren == false)			  //未定义控件属于哪个控件
				{
					ctrl = FindControl(destControlsName[0],srcForm);
				}
				else
				{
					Object objType = InitFormClass.MainForm.GetType();
					ctrl = FindControl(destControlsName[0],InitFormClass.MainForm);
				}
			}

			// A missing destination control is skipped silently.
			if(ctrl != null)
			{
				SetControlProperty(ctrl,destControlProperty,sourceValueInWork);//赋值给目标控件
			}
			
		}

		/// <summary>
		/// Both source and destination are looked up in srcForm; ItemFreeMatrixInput calls this
		/// with literal values to lock or disable controls.
		/// </summary>
		private void AssignValueToDest(string dest,string source,string sType)
		{

			string sourceValueInWork	= "";			//工作区中的值
			string sourceControlName	= "";			//工作区中控件的属性
			string[] sourceControlsName = null;			//工作区中的控件
			Control ctrl = null;						//工作区中的控件

			
			if(sType !="字符串")
			{
				//取得工作区中的控件及其属性、值
				sourceControlsName = source.Split('.');
				sourceControlName = "ControlValue";
				if(sourceControlsName.Length == 2)
				{
					sourceControlName = sourceControlsName[1];
				}
				ctrl = FindControl(sourceControlsName[0],srcForm);
				if(ctrl != null)
				{
					sourceValueInWork = ctrl.GetType().InvokeMember(sourceControlName,BindingFlags.GetProperty,null,ctrl,null).ToString();
				}
			}
			else
			{
				sourceValueInWork = source;
			}

			//取得目标控件及其属性
			string[] destControlsName = dest.Split('.');
			string destControlProperty = "ControlValue";
			if(destControlsName.Length == 2)
			{
				destControlProperty = destControlsName[1];
			}

			//发生事件窗体的控件
				ctrl = FindControl(destControlsName[0],srcForm);
			//赋值给目标控件
			if(ctrl != null)
			{
				SetControlProperty(ctrl,destControlProperty,sourceValueInWork);
			}
			
		}

        /// <summary>
        /// 赋值
        /// </summary>
        /// <param name="dest">控件名</param>
        /// <param name="source">值</param>
        /// <param name="sType">类型</param>
        /// <param name="srcfrm">窗体</param>
        private void AssignValueToDest(string dest, string source, string sType, Form srcfrm)
        {
            string sourceValueInWork = "";			//工作区中的值
            string sourceControlName = "";			//工作区中控件的属性
            string[] sourceControlsName = null;		//工作区中的控件
            Control ctrl = null;					//工作区中的控件


            if (sType != "字符串")
            {
                //取得控件及其属性和工作区值
                sourceControlsName = source.Split('.');
                sourceControlName = "ControlValue";
                if (sourceControlsName.Length == 2)
                {
                    sourceControlName = sourceControlsName[1];
                }
                ctrl = FindControl(sourceControlsName[0], srcfrm);
                if (ctrl != null)
                {
                    sourceValueInWork = ctrl.GetType().InvokeMember(sourceControlName, BindingFlags.GetProperty, null, ctrl, null).ToString();
                }
            }
            else
            {
                sourceValueInWork = source;
            }

            string[] destControlsName = dest.Split('.');		//目标控件
            string destControlProperty = "ControlValue";		//目标控件属性
            if (destControlsName.Length == 2)
            {
                destControlProperty = destControlsName[1];
            }
                ctrl = FindControl(destControlsName[0], srcfrm);
         

            if (ctrl != null)
            {
                SetControlProperty(ctrl, destControlProperty, sourceValueInWork);//赋值给目标控件
            }
        }

		private void ResetFillControl(XmlNode curNode,Control src)  
		{
            Control ctrlDest= null;
			XmlDocument xd = new XmlDocument();
			string CtrlName	= ((XmlElement)curNode).GetAttribute("对象");
			string Value	= ((XmlElement)curNode).GetAttribute("值");
			string Expr		= ((XmlElement)curNode).GetAttribute("条件");
			string EventType = ((XmlElement)curNode).GetAttribute("类型");
			string Order	= ((XmlElement)curNode).GetAttribute("排序");
             
			ctrlDest=FindControl(CtrlName);

			// The formatted text becomes the InitParams Value, e.g. "Select x From T Where a=1
			// Order by a"; the attribute values are not escaped, so a double quote or & in them
			// makes LoadXml throw.
			string xmlStr = string.Format("<InitParams Type=\"{0}\" Value=\"{1} Where {2} Order by {3}\"></InitParams>", 
				EventType,Value,Expr,Order);
			xd.LoadXml(xmlStr);
			XmlElement xEle = xd.DocumentElement;

			// LoadXml has already run at this point, so malformed XML throws even when the control
			// does not exist.
			if(ctrlDest == null)
			{
				return ;	
			}
			// InitControl is called by reflection with the InitParams element, so the target
			// control must expose a public InitControl method taking one XmlElement.
			ctrlDest.GetType().InvokeMember("InitControl",BindingFlags.InvokeMethod,null,ctrlDest,new object[]{xEle});
		}

		private void AssignValue(XmlNode curNode,Control src)
		{
			string Dest		= ((XmlElement)curNode).GetAttribute("对象");
			string Value	= ((XmlElement)curNode).GetAttribute("值");
			string valueType= ((XmlElement)curNode).GetAttribute("类型");
		
			// Resolves the node's target, value and type, then assigns within srcForm.
			AssignValueToDest(Dest,Value,valueType);
		}

		private void AssignValue(XmlNode curNode,Form srcfrm)
		{
			string Dest		= ((XmlElement)curNode).GetAttribute("对象");
			string Value	= ((XmlElement)curNode).GetAttribute("值");
			string valueType= ((XmlElement)curNode).GetAttribute("类型");

			// Same as above, but resolves both source and target in srcfrm.
			AssignValueToDest(Dest,Value,valueType,srcfrm);
		}

		private void CalExpressionValue(XmlNode CurNode)
		{
			string Dest		= ((XmlElement)CurNode).GetAttribute("对象");
			string Value	= ((XmlElement)CurNode).GetAttribute("值");
			string valueType= ((XmlElement)CurNode).GetAttribute("类型");

			Value = Value.Trim();

			string workValue = "";
			// String expressions are concatenated by CalStringValue instead of being evaluated.
			if(valueType == "字符串")
			{
				CalStringValue(Dest,Value);
				return;
			}

			// Names in the expression are replaced by values, from grid columns when the target is
			// "网格列" and from controls otherwise.
			if(Dest == "网格列")
			{
				workValue = ColNameToValue(Value);    //对列名进行替换
			}
			else
			{
				workValue = CtrlNameToValue(Value);    //对控件名进行替换
			}
			
			string result = "";
			try
			{
				string expression = workValue==null?"":workValue;
				// XPath uses div for division, so "10/4" becomes "10 div 4", which evaluates to
				// 2.5.
				expression = expression.Replace("/"," div ");
				// An empty Root document is parsed only to obtain a navigator for Evaluate; any
				// evaluation failure leaves the result empty.
				XmlTextReader reader = new XmlTextReader("<Root></Root>",XmlNodeType.Element,null);
				XPathDocument doc = new XPathDocument(reader);
				XPathNavigator nav = doc.CreateNavigator();
				result = nav.Evaluate(expression).ToString();
			}
			catch
			{
				result = "";
			}

			DataSet curDataSet;
			string fieldName;

			if(Dest == "网格列")
			{
				#region 重新赋值
				// The node must carry a 列名 attribute; the result is written into that column of
				// the detail table at the grid's current row index.
				curDataSet			= (DataSet)this.InitFormClass.DGrid.DataSource;
				fieldName			= CurNode.Attributes["列名"].Value;	
				curDataSet.Tables[ApplicationConstraints.DetailTableName].Rows[this.InitFormClass.DGrid.CurrentRowIndex][fieldName] = result;
				#endregion
			}
			else
			{
				Control ctrl = FindControl(Dest,srcForm);
				if(ctrl != null)
				{
                    SetControlProperty(ctrl, "ControlValue", result);
				}
			}

		}

		private void CalExpressionValue(XmlNode curNode, Control src)
		{
            // src is not used; the node alone drives the evaluation.
            CalExpressionValue(curNode);
		}
	}
}

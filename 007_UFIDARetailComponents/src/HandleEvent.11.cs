/*
 * Handles list-screen commands for receipts. It voids or deletes the selected row, releases
 * gift-token serial numbers and change numbers linked to a deleted outbound voucher, and opens
 * related or lower-level receipts in a new frmMain. Voiding and deleting follow one path:
 * DealDelNode reads the command settings, and the list grid's DataSource and CurrentRowIndex are
 * read by reflection. CanDoNextOperation then gates the row, which is copied into a one-row "Main"
 * DataSet tagged with a TemplateID and written through a Data call before the grid is rebound. The
 * viewing handlers read template and data-link names from the config XML, load one voucher through
 * SQLSource or an external method, and bind it with DataBindAll. Related receipts open directly
 * when there is one, or else through a context menu whose items carry key, data source and
 * template in their Tag.
 */
namespace UFIDA.Retail.Components
{
	using System;
	using System.Xml;
	using System.Data;
	using System.Data.SqlClient;
	using System.Drawing;
	using System.Globalization;
	using System.Reflection;
	using System.Windows.Forms;
	using System.Collections.Specialized;
	using UFIDA.Retail.DataAccess;
	using UFIDA.Retail.Common;
	using UFIDA.Retail.Utility;
	using UFIDA.Retail.Business.Common;
	public partial class HandleEvent
	{
        /// <summary>
        /// Voids the grid's current row. Each failed check shows a warning and returns, and only
        /// after the confirmation prompt is the row sent to Data.BlankOut. On success the grid is
        /// rebound and RefreshWindow re-evaluates the buttons.
        /// </summary>
        public void BlankOut(XmlElement no, Control src)
		{
			string strError="";	
			string strReceitXML="";
			string launchWindows="";
			string titleName="";
			string primaryKey="";
			string wfStatusField="";
			Type tpListGrid=null;
			// DealDelNode fills the template name, key, title and status mode from the command
			// node; any nonzero result aborts without a message here.
			int r=DealDelNode(no,src,ref launchWindows,ref primaryKey,ref titleName,ref wfStatusField);
			if(r!=0)
				return;

			// An empty template name leaves no template to tag the request with, so nothing is
			// sent.
			if(launchWindows=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0096);
				return;
			}
			tpListGrid=InitFormClass.ListGrid.GetType();
			PropertyInfo pInfo=GetPropertyInfo(InitFormClass.ListGrid,"DataSource");
			// DataSource is read through reflection because ListGrid's type is only known at run
			// time; the cast expects it to hold a DataSet.
			DataSet objDataSet=(DataSet)pInfo.GetValue(InitFormClass.ListGrid,null);

			if(objDataSet==null || objDataSet.Tables.Count<=0 || !objDataSet.Tables.Contains(ApplicationConstraints.DetailTableName))
			{
				RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0097,titleName));
				return;
			}

			DataTable dt=objDataSet.Tables[ApplicationConstraints.DetailTableName];
			if(objDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Count==0)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0098);
				return;
			}


			// CurrentRowIndex comes back as an array, and only its first element is used. With
			// several rows selected only the first is acted on; an empty array means no selection.
			Object[] objCurrentRowIndex=(Object[])tpListGrid.InvokeMember("CurrentRowIndex",BindingFlags.GetProperty,null,InitFormClass.ListGrid,null);
			if(objCurrentRowIndex.Length==0)			
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0050);
				return ;
			}
		
			int iCurrentRowIndex = int.Parse(objCurrentRowIndex[0].ToString());

			pInfo=GetPropertyInfo(InitFormClass.MainForm,"PrimaryKey");
			string strPrimaryKey=GetPropertyValue(InitFormClass.MainForm,pInfo);
			if(strPrimaryKey=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
				return ;
			}
			string strPrimaryValue = dt.Rows[iCurrentRowIndex][strPrimaryKey].ToString();

			string strErrorMsg="";
			// CanDoNextOperation checks the row against the command node, and wfStatusField picks
			// the wording. Only "-1", "0" and "1" return here; any other value shows nothing and
			// goes on to the prompt.
			if(!CanDoNextOperation(dt.Rows[iCurrentRowIndex],no,ref strErrorMsg))
			{
				switch(wfStatusField)
				{
					case "-1":
						RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0100,titleName,strErrorMsg));
						return;
					case "0":
						RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0071+strErrorMsg);
						return;
					case "1":
						RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0071+strErrorMsg);
						return;
				}
							
			}
			string strPrompt=string.Format(UFIDA_Retail_Components.RES_STR_INFO_0101,titleName);

			// The confirmation is asked only for the three known modes; any other mode voids
			// without asking.
			switch(wfStatusField)
			{
				case "-1":
					if(RetailMessageBox.ShowQuestion(strPrompt)==DialogResult.No)
						return;				
					break;
				case "0":
					if(RetailMessageBox.ShowQuestion(strPrompt)==DialogResult.No)
						return;				
					break;
				case "1":
					if(RetailMessageBox.ShowQuestion(strPrompt)==DialogResult.No)
						return;				
					break;
				default:
					break;
			}

			//构造一个只有当前记录的表
			DataRow drCurrent=dt.Rows[iCurrentRowIndex];
			// Clone gives the same columns with no rows, and ItemArray copies every value, so the
			// grid's own table is not touched. Example: selecting row 3 of 10 yields a DataSet
			// holding exactly that one row.
			DataSet objCurrentData=new DataSet("Main");
			DataTable dtMain = dt.Clone();
			objCurrentData.Tables.Add(dtMain);
			DataRow drNew=dtMain.NewRow();
			drNew.ItemArray=drCurrent.ItemArray;
			dtMain.Rows.Add(drNew);
			dtMain.TableName="Main";
			// The TemplateID extended property carries the template name from DealDelNode along
			// with the data.
			objCurrentData.ExtendedProperties.Add("TemplateID",launchWindows);

			UFIDA.Retail.DataAccess.Data objData=new UFIDA.Retail.DataAccess.Data();
			objData.BlankOut("<Data/>", objCurrentData, ref strReceitXML, ref strError);
			// Any non-empty error text counts as failure, whatever receipt XML came back.
			if(strError!="")
			{
				switch(wfStatusField)
				{
					case "-1":
						RetailMessageBox.ShowWarning(titleName + UFIDA_Retail_Components.RES_STR_INFO_0102 + strError);
						break;
					case "0":
						RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0103 + strError);
						break;
					case "1":
						RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0103 + strError);
						break;
				}

				return;
			}
			switch(wfStatusField)
			{
				case "-1":
					RetailMessageBox.ShowInformation(titleName+UFIDA_Retail_Components.RES_STR_INFO_0104);
					break;
				case "0":
					RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0104);
					break;
				case "1":
					RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0104);
					break;
			}

			//将数据重新绑定至列表
			tpListGrid.InvokeMember("DataSource",BindingFlags.SetProperty,null,InitFormClass.ListGrid,new object[]{objDataSet});
			// Setting DataSource back to the same DataSet and calling DataBind makes the grid
			// redraw from it.
			tpListGrid.InvokeMember("DataBind",BindingFlags.InvokeMethod,null,InitFormClass.ListGrid,null);

			//判断是否按钮要有效
			RefreshWindow(no,src);
			dt.Dispose();			
			objData=null;
			objCurrentData.Dispose();
			objCurrentData.Dispose();
		}

		
		/// <summary>
		/// Deletes the grid's current row, either through Data.Delete or by setting a flag column
		/// and calling Data.Save, depending on the node's 删除方式 attribute. On success the row is
		/// also removed from the grid's table, so the list drops it without reloading.
		/// </summary>
		public void DelReceipt(XmlElement no,Control src)
		{
			string strError="";
			string strReceitXML="";		
			string launchWindows="";	
			string primaryKeyDelete="";
			Type tpListGrid=null;
			// This DealDelNode overload returns the template name and the name of the flag column
			// used when the row is flagged instead of deleted.
			int r=DealDelNode(no, src, ref launchWindows, ref primaryKeyDelete); 	
			if(r!=0)
				return;

			if(launchWindows=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0105);
				return;
			}
			tpListGrid=InitFormClass.ListGrid.GetType();
			PropertyInfo pInfo=GetPropertyInfo(InitFormClass.ListGrid,"DataSource");
			DataSet objDataSet=(DataSet)pInfo.GetValue(InitFormClass.ListGrid,null);

			if(objDataSet==null || objDataSet.Tables.Count<=0 || !objDataSet.Tables.Contains(ApplicationConstraints.DetailTableName))
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0106);
				return;
			}

			DataTable dt=objDataSet.Tables[ApplicationConstraints.DetailTableName];
			if(objDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Count==0)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0098);
				return;
			}


			// Same selection rule as in BlankOut: only the first entry of the returned array is
			// used.
			Object[] objCurrentRowIndex=(Object[])tpListGrid.InvokeMember("CurrentRowIndex",BindingFlags.GetProperty,null,InitFormClass.ListGrid,null);
			if(objCurrentRowIndex.Length==0)			
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
				return ;
			}
		
			int iCurrentRowIndex = int.Parse(objCurrentRowIndex[0].ToString());

			
			pInfo=GetPropertyInfo(InitFormClass.MainForm,"PrimaryKey");
			string strPrimaryKey=GetPropertyValue(InitFormClass.MainForm,pInfo);
			if(strPrimaryKey=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
				return ;
			}
			string strPrimaryValue = dt.Rows[iCurrentRowIndex][strPrimaryKey].ToString();

			string strErrorMsg="";
			if(!CanDoNextOperation(dt.Rows[iCurrentRowIndex],no,ref strErrorMsg))
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0107 + strErrorMsg);
				return;
			}
			
			// Button2 is the default, so pressing Enter at the prompt keeps the row.
			if(RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0108,MessageBoxDefaultButton.Button2)==DialogResult.No)
				return;

			// For the Delete_OtherOut template, linked serial numbers and change numbers are
			// released before the row is deleted. Only a false result from CancelChangeNO stops
			// the delete, because CancelSerialNO returns nothing.
			if(launchWindows == "Delete_OtherOut")
			{
				//注销串号
				this.CancelSerialNO(objDataSet,iCurrentRowIndex,strPrimaryKey);
				
				//在线条件下，更新后台"变价单"，把当前窗口调价单退回
				bool result = CancelChangeNO(objDataSet, iCurrentRowIndex, strPrimaryKey);
				if (result == false)
				{
					return;
				}
			}

			//构造一个只有当前记录的表 为了防止丢失一些信息 将整行作为条件
			DataRow drCurrent=dt.Rows[iCurrentRowIndex];
			DataSet objCurrentData=new DataSet("Main");
			DataTable dtMain = dt.Clone();
			objCurrentData.Tables.Add(dtMain);
			DataRow drNew=dtMain.NewRow();
			drNew.ItemArray=drCurrent.ItemArray;
			dtMain.Rows.Add(drNew);
			dtMain.TableName="Main";
			objCurrentData.ExtendedProperties.Add("TemplateID",launchWindows);

			UFIDA.Retail.DataAccess.Data objData=new UFIDA.Retail.DataAccess.Data();
			String deleteOption = Tools.GetStringAttribute(no, "删除方式");
			// Only the exact value 直接删除 deletes the row. Any other value, including a missing
			// attribute, takes the flag-and-save path, which needs the flag column name from
			// DealDelNode.
			if (deleteOption == "直接删除")
			{
				objData.Delete("<Data/>", objCurrentData, ref strReceitXML, ref strError);
			}
			else
			{
				if(primaryKeyDelete == "")
				{
					RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0109);
					return ;
				}
				// If the flag column is absent from the table, the row is saved unchanged.
				if(dtMain.Columns.Contains(primaryKeyDelete))
				{
					drNew[primaryKeyDelete]=1;
				}
				objData.Save("<Root/>", objCurrentData, ref strReceitXML, ref strError);
			}

			if(strError!="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0110 + strError);				
				return;
			}

			
			RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0111);
			// The original row, not the copy, is removed, so the grid's DataSet loses it before
			// rebinding.
			dt.Rows.Remove(drCurrent);
			//将数据重新绑定至列表
			tpListGrid.InvokeMember("DataSource",BindingFlags.SetProperty,null,InitFormClass.ListGrid,new object[]{objDataSet});
			tpListGrid.InvokeMember("DataBind",BindingFlags.InvokeMethod,null,InitFormClass.ListGrid,null);

			dt.Dispose();			
			objData=null;
			objCurrentData.Dispose();
			objCurrentData.Dispose();
		}

		/// <summary>
		/// 注销串号
		/// </summary>
		/// <param name="ds">要删除的单据数据源</param>
		/// <param name="currenRow">当前选中的行索引</param>
		/// <param name="primaryKey">主键列名我</param>
		public void CancelSerialNO(DataSet ds, int currenRow, string primaryKey)
		{
			//检查
			if(ds==null || ds.Tables.Count<=0) 
			{
				return;
			}
			// Reads the first table, not the DetailTableName table, and stops quietly when there
			// is no table or no row.
			DataTable dtInout = ds.Tables[0];
			if(dtInout.Rows.Count<=0) 
			{
				return;
			}

			//当删除询价单时注销其他出库单中的串号
			Guid inOutId = new Guid(dtInout.Rows[currenRow][primaryKey].ToString());
			String msgWarning = string.Empty;
			// The outbound type is tested on row 0 while other values come from currenRow; only
			// type C10 with a 收发类别ID column goes on.
			if ( dtInout.Columns.Contains("出库类型") && dtInout.Rows[0]["出库类型"].ToString() == "C10" && dtInout.Columns.Contains("收发类别ID") )
			{
				//以下代码只在删除 赠券销售出库单 的情况下执行
				//提取单据中的商品数据
				Guid rsTypeId = new Guid(Tools.GetStringColumnValue(dtInout.Rows[currenRow]["收发类别ID"]));
				// The fbitGiftTokenAsSale flag of the voucher's receive/send type decides whether
				// any serial numbers are released.
				string sqlTsr = string.Format("select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID='{0}'" ,rsTypeId);
				DataTable dtTsr = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,sqlTsr);
				if (dtTsr != null && dtTsr.Rows.Count > 0)
				{
					bool isGiftTokenAsSale = Tools.GetBoolColumnValue(dtTsr.Rows[0]["fbitGiftTokenAsSale"]);
					if (isGiftTokenAsSale)
					{
						//取其他出库单及其明细数据
						string strsql = string.Format("select fchrSN,Item.fchrItemID,Item.flotQuotePrice from InoutVouchDetail inner join InOutSerialNO on InoutVouchDetail.fchrInoutVouchDetailID=InOutSerialNO.fchrReceiptDetailID inner join Item  on InoutVouchDetail.fchrItemID=Item.fchrItemID where fbitSerialNo = 1 AND fbitIsGiftToken = 1 and fchrInoutVouchID='{0}'" ,inOutId);
						// Loads the serial number, item and quote price of each serialized
						// gift-token line of this voucher.
						DataTable dtIOVDSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,strsql);

						//这里做个转换是因为此过程会被在线执行，所以实参ds.table[0]的结构不一定符合SetSNStatus需要的结构
						DataTable dtTemp = new DataTable();
						dtTemp.Columns.Add( "fchrItemID"    , typeof(string) );
						dtTemp.Columns.Add( "fchrSN"        , typeof(string) );
						dtTemp.Columns.Add( "flotRate"      , typeof(string) );
						dtTemp.Columns.Add( "flotDiscount"  , typeof(string) );
						dtTemp.Columns.Add( "flotRealAmount", typeof(string) );
						dtTemp.Columns.Add( "fbitSN"        , typeof(string) );
						if(dtIOVDSN != null)
						{
							for(int i = 0; i < dtIOVDSN.Rows.Count; i++)
							{
								DataRow dr = dtTemp.NewRow();
								dr["fchrSN"]        = dtIOVDSN.Rows[i]["fchrSN"];
								dr["fchrItemID"]    = dtIOVDSN.Rows[i]["fchrItemID"];
								// Each line is passed with rate 100, a discount equal to its whole
								// quote price and a real amount of 0, every value stored as a
								// string. Example: a token quoted at 50 gives flotDiscount 50 and
								// flotRealAmount 0.
								dr["flotRate"]      = 100;
								dr["flotDiscount"]  = dtIOVDSN.Rows[i]["flotQuotePrice"];
								dr["flotRealAmount"]= 0;
								dr["fbitSN"]        = "True";
								dtTemp.Rows.Add(dr);
								dtTemp.AcceptChanges();
							}
						}
						//判断网络情况，开始调用不同过程
						if ( BusinessHelper.IsConnecttion() )
						{
							// Online, the serial numbers are set to CancelUse for the current
							// account and store at the current time.
							SNOnlineOperator.SetSNStatus(SNOperationType.CancelUse, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"), DateTime.Now, dtTemp, ref msgWarning,null);
						}
						else   //离线状态
						{
							//转上线时的要求是，脱机作业上传最上一层单据标记为联机作业完成，所以需要对#main#%进行处理
							if (ds.Tables.Contains("InOutVouchDetail"))
							{
								// Offline, the voucher owning the first detail row gets
								// ftinOffLine set to 0; with no detail rows nothing is written.
								DataTable dtInoutVouchDetail = ds.Tables["InOutVouchDetail"];
								if ( dtInoutVouchDetail.Rows.Count == 0 )
								{
									return;
								}
								Guid inoutVouchDetailID = new Guid(Tools.GetStringColumnValue(dtInoutVouchDetail.Rows[0]["fchrinoutvouchdetailid"]));
								string sql = string.Format("update InoutVouch set ftinOffLine=0  where fchrInOutVouchID=(select top 1 fchrInOutVouchID from InOutVouchDetail where fchrInOutVouchDetailID='{0}') ", inoutVouchDetailID);
								SqlAccess.ExecuteCommands(SysPara.ConnectionString,new string[]{sql});
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// 注销变价单号
		/// </summary>
		public bool CancelChangeNO(DataSet ds, int currenRow, string primaryKey)
		{
			// Returns true, letting the delete go on, whenever there is no table or row, or the
			// voucher is not a C10 voucher with a 收发类别ID column.
			if(ds==null || ds.Tables.Count<=0) 
			{
				return true;
			}
			DataTable dtInout = ds.Tables[0];
			if(dtInout.Rows.Count<=0) 
			{
				return true;
			}
			Guid inOutId = new Guid(dtInout.Rows[currenRow][primaryKey].ToString());
			string msgWarning = string.Empty;
			if ( dtInout.Columns.Contains("出库类型") && dtInout.Rows[0]["出库类型"].ToString() == "C10" && dtInout.Columns.Contains("收发类别ID") )
			{
				// 单据日期 must convert to a DateTime, or Convert.ToDateTime throws.
				DateTime inoutDate = Convert.ToDateTime(Tools.GetStringColumnValue(dtInout.Rows[currenRow]["单据日期"]));
				string inoutNO = Tools.GetStringColumnValue(dtInout.Rows[currenRow]["单据号"]);
				string sheetID = Tools.GetStringColumnValue(dtInout.Rows[0]["其他出库ID"]);

				string strsql = string.Format("select fchrChangeNo,fchrGroupID from InoutVouchDetail where fchrInoutVouchID='{0}'" ,inOutId);
				DataTable dtIOVD = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,strsql);

				DataTable dtTemp = new DataTable();
				dtTemp.Columns.Add("fchrGroupID", typeof(string));
				dtTemp.Columns.Add("fchrChangeNo", typeof(string));
	
				if(dtIOVD != null)
				{
					for(int i = 0; i < dtIOVD.Rows.Count; i++)
					{
						// Only detail lines with a non-empty fchrChangeNo are sent, each with its
						// group ID.
						if (Tools.GetStringColumnValue(dtIOVD.Rows[i]["fchrChangeNo"]) != string.Empty) 
						{
							DataRow dr = dtTemp.NewRow();
							dr["fchrGroupID"]      = Tools.GetStringColumnValue(dtIOVD.Rows[i]["fchrGroupID"]);
							dr["fchrChangeNo"]  = Tools.GetStringColumnValue(dtIOVD.Rows[i]["fchrChangeNo"]);
							dtTemp.Rows.Add(dr);
						}
					}
				}
				//判断网络情况，开始调用不同过程
				if ( BusinessHelper.IsConnecttion() )
				{
					// Online, the change numbers are set to CancelUse. A false result shows the
					// returned warning, or a fixed message when that is empty, and is passed back
					// so DelReceipt stops.
					bool result = ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.CancelUse, inoutDate, SysPara.GetString("StoreId"), sheetID, inoutNO, dtTemp, ref msgWarning); 
					if (result == false)
					{
						if (!string.IsNullOrEmpty(msgWarning))
						{
							RetailMessageBox.ShowWarning(msgWarning);
						}
						else
						{
							RetailMessageBox.ShowWarning("在线更新提货券号状态时发生未知错误！");
						}
					}
					return result;
				}
				else   //离线状态
				{
					// Offline, no release is attempted, so a warning is shown and false blocks the
					// delete.
					RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0397);
					return false;
				}
			}
			return true;
		}

		
		/// <summary>
		/// Copy一个数据表table
		/// </summary>
		/// <param name="src"></param>
		/// <param name="dest"></param>
		private void CopyDataTable(DataTable src, DataTable dest)
		{
			dest = src.Copy();
		}

		/// <summary>
		/// Opens the voucher behind DGrid's current row in a modal 740 by 360 frmMain. It first
		/// reads the PrimaryKey, ReceiptTemplateName and DataSourceLink child nodes from the config
		/// element, and an empty value for any of them stops with a warning.
		/// </summary>
		public void ShowMultilevelData(XmlElement el, Control src)
		{
			string strError="" ;
			DataSet objDataSet=new DataSet();			
			Type tpListGrid=null;
			tpListGrid=this.InitFormClass.DGrid.GetType();

			// This reads DGrid rather than ListGrid, and takes CurrentRowIndex directly as an int.
			DataSet ReceiptDataSet =(DataSet)tpListGrid.InvokeMember("DataSource",BindingFlags.GetProperty,null,this.InitFormClass.DGrid,null);
			if(ReceiptDataSet == null || ReceiptDataSet.Tables.Count <=0 || ReceiptDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Count <=0)			
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0112);
				return ;
			}
		
			string strCommit =Tools.GetChildNodeValue(el,"PrimaryKey"); 
			if(strCommit=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
				return ;
			}

			string strTemplateName=Tools.GetChildNodeValue(el,"ReceiptTemplateName");
			if(strTemplateName=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0113);
				return ;
			}
			
			string strDataLinkName=Tools.GetChildNodeValue(el,"DataSourceLink");
			if(strDataLinkName=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0114);
				return ;
			}

			int iCurrentRowIndex =this.InitFormClass.DGrid.CurrentRowIndex;

			
			string strKeyValue=ReceiptDataSet.Tables[ApplicationConstraints.DetailTableName].Rows[iCurrentRowIndex][strCommit].ToString();
			// An empty key is replaced by a fixed GUID-formatted literal, so the request always
			// carries a KeyValue.
			if(strKeyValue == "") 
			{
				strKeyValue = "AAAAAAAA-BBBB-CCCC-DDDD-EEEEEEEEEEEE";
			}
		

			//该方法是为下级单据的启动、单据间的多级验证而用的
			string errInfo="";
			if(!CanDoNextOperation(ReceiptDataSet.Tables[ApplicationConstraints.DetailTableName].Rows[iCurrentRowIndex],el,ref errInfo))
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0093+errInfo);				
				return;
			}

			frmMain objfrmMain = new frmMain(this.InitFormClass.MainForm,strTemplateName);
			objfrmMain.StartPosition = FormStartPosition.CenterParent;
			objfrmMain.Width=740;
			objfrmMain.Height=360;
			objfrmMain.WindowState = FormWindowState.Normal;

			SQLSource objSQLSource=new SQLSource(SysPara.GetSysPara("SysConn").ToString());
			// The request is a one-element XML string naming the data link and the key;
			// GetOneVoucherData fills objDataSet and reports failure through strError.
			objSQLSource.GetOneVoucherData("<Root TemplateName='" +strDataLinkName +"' KeyValue='"+ strKeyValue +"'/>", objDataSet, out strError);
			if(strError!="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0115);
				return;
			}
		
			// DataBindAll binds the loaded data to the new form under the template name before it
			// is shown.
			this.DataBindAll(objDataSet, objfrmMain, strTemplateName);
		
			objfrmMain.ShowDialog();
		}
        /// <summary>
        /// Opens the voucher behind ListGrid's current row in a new frmMain, sized 1000 by 480 when
        /// ops is EDIT in any letter case. Data comes from the DataSourceLink in the config or,
        /// when that is empty, from an ExecuteQuery method.
        /// </summary>
        private void ShowData(string ops, XmlElement el)
		{
			string strError="";
			Type tpListGrid=null;
			tpListGrid=this.InitFormClass.ListGrid.GetType();
		
			DataSet ReceiptDataSet =(DataSet)tpListGrid.InvokeMember("DataSource",BindingFlags.GetProperty,null,this.InitFormClass.ListGrid,null);

			if(ReceiptDataSet == null || ReceiptDataSet.Tables.Count <=0 || ReceiptDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Count <=0)			
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0112);
				return ;
			}
			Object[] objCurrentRowIndex=(Object[])tpListGrid.InvokeMember("CurrentRowIndex",BindingFlags.GetProperty,null,InitFormClass.ListGrid,null);
			if(objCurrentRowIndex.Length==0)			
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
				return ;
			}
		
			int iCurrentRowIndex = int.Parse(objCurrentRowIndex[0].ToString());

			// PrimaryKey and MainTableName are read from the main form by reflection.
			string strCommit =this.InitFormClass.MainForm.GetType().InvokeMember("PrimaryKey",BindingFlags.GetProperty,null,this.InitFormClass.MainForm,null).ToString(); 
			if(strCommit=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
				return ;
			}

			string strMainTableName =this.InitFormClass.MainForm.GetType().InvokeMember("MainTableName",BindingFlags.GetProperty,null,this.InitFormClass.MainForm,null).ToString();

			string strTemplateName=Tools.GetChildNodeValue(el,"ReceiptTemplateName");
			if(strTemplateName=="")
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0113);
				return ;
			}

			string strKeyValue= ReceiptDataSet.Tables[ApplicationConstraints.DetailTableName].Rows[iCurrentRowIndex][strCommit].ToString();
			
			string errInfo="";
			if(!CanDoNextOperation(ReceiptDataSet.Tables[ApplicationConstraints.DetailTableName].Rows[iCurrentRowIndex],el,ref errInfo))
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0093+errInfo);				
				return;
			}
			string volMessage,volTitle;
			DialogResult dr;
			// The confirmation is asked only when both Message and Title attributes exist; each is
			// looked up as a resource key for the current template and UI culture.
			if(el.Attributes["Message"] != null && el.Attributes["Title"] != null)
			{
				volMessage = el.Attributes["Message"].Value;
				volMessage =Tools.GetXMLEventInfoResourceByKey(InitFormClass.TemplateID,volMessage,new CultureInfo(SysPara.GetString("UICultureName")));
				volTitle = el.Attributes["Title"].Value;
				volTitle =Tools.GetXMLEventInfoResourceByKey(InitFormClass.TemplateID, volTitle,new CultureInfo(SysPara.GetString("UICultureName")));
				dr = RetailMessageBox.ShowQuestion(volMessage);
				if (dr == DialogResult.No)
				{
					return ;
				}
			}

			frmMain objfrmMain =new frmMain(this.InitFormClass.MainForm,strTemplateName);

			if(ops.ToUpper().Equals("EDIT"))
			{
				objfrmMain.StartPosition = FormStartPosition.CenterParent;
				objfrmMain.Width=1000;
				objfrmMain.Height=480;
				objfrmMain.WindowState = FormWindowState.Normal;
			}			 
	
			//获取数据
			SQLSource objSQLSource=new SQLSource(SysPara.GetSysPara("SysConn").ToString());
			DataSet dataSet=new DataSet();
			String strDataLinkName = Tools.GetChildNodeValue(el,"DataSourceLink");
			if(strDataLinkName=="")
			{
				// Without a DataSourceLink, an ExecuteQuery child is called with the main form and
				// args carrying this node and handler. A null result ends silently, and a result
				// that is not a DataSet becomes null through the as cast.
				XmlNode queryNode = el.SelectSingleNode("ExecuteQuery");
				if (queryNode != null)
				{
					ExternalMethodCallArgs args = new ExternalMethodCallArgs();
					args.ConfigNode = el;
					args.HandleEvent = this;
					object result = HandleEventHelper.CallMethod(queryNode, new object[]{this.InitFormClass.MainForm, args});
					if (result == null)
					{
						return;
					}
					dataSet = result as DataSet;
				}
				else
				{
					RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0114);
					return;
				}
			}
			else
			{
				objSQLSource.GetOneVoucherData("<Root TemplateName='" + strDataLinkName +"' KeyValue='"+ strKeyValue +"'/>", dataSet, out strError);
			}
		
			// strError is set only on the DataSourceLink path, so the ExecuteQuery path reaches
			// this check with it still empty.
			if(strError!="")
			{
				RetailMessageBox.ShowWarning(strError);
				return;
			}
			try
			{
				// Binding failures are logged with the full exception and shown as a generic
				// warning.
				this.DataBindAll(dataSet, objfrmMain, strTemplateName);
			}
			catch(Exception ex)
			{
				UFIDA.Retail.Utility.Logger.WriteLine(ex.ToString());
				RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0116);
				return;
			}
			// When the form's init has no ErrorDesc, one is built from GetExecptionDesc.
			if(String.IsNullOrEmpty(objfrmMain.init.ErrorDesc)){
				objfrmMain.init.ErrorDesc=GetExecptionDesc(objfrmMain);
			}
			//保证HasChanged，不会在初始化，单据对象的时候，为真
			objfrmMain.HasChanged = false;
			//关联的单据是否在Tab页中显示，默认为弹出显示
			bool showInTabControl = false;
			// ShowInTabControl is read through GetBoolColumnValue; when the attribute is absent,
			// the form opens modally over the main form.
			if (el.Attributes["ShowInTabControl"] != null)
			{
				showInTabControl = Tools.GetBoolColumnValue(el.Attributes["ShowInTabControl"].Value);
			}
			if (showInTabControl)
			{
				ShowFormInTabControl(objfrmMain);
			}
			else
			{
				objfrmMain.ShowDialog(this.InitFormClass.MainForm);
			}
			// The loaded DataSet is kept in the dataSet field once the form has been shown.
			this.dataSet = dataSet;
			dataSet.WriteXml("C:\\GetReceipt.xml");
		}		

		/// <summary>
		/// Opens receipts related to the source control. GetRelativeReceipts maps each related key
		/// to a label, and null means there is nothing to show. With exactly one entry the receipt
		/// opens in the tab control at once; otherwise a menu lists them.
		/// </summary>
		public void ShowRelativeReceipt(XmlElement configNode, Control sourceControl)
		{			
			NameValueCollection relativeReceipts = GetRelativeReceipts(configNode, sourceControl);
			if (relativeReceipts == null)
			{
				return;
			}
			// DataSourceName and ReceiptTemplateName attributes are required on the config node.
			string dataSourceName = configNode.Attributes["DataSourceName"].Value;
			string receiptTemplateName = configNode.Attributes["ReceiptTemplateName"].Value;
			// An empty but non-null collection goes to the menu path, which then has no items.
			if (relativeReceipts.Count == 1)
			{
				string key = relativeReceipts.GetKey(0);
				// A match from the AlternateTemplate query replaces the configured template for
				// this receipt.
				string templateName = GetAlternateTemplateName(configNode, key);
				if (!string.IsNullOrEmpty(templateName))
				{
					receiptTemplateName = templateName;
				}
				//单张关联单据直接启动
				OpenReceiptInTabControl(key,
					dataSourceName,
					receiptTemplateName,
					null);
				return;
			}
			ShowRelativeReceiptContextMenu(configNode, sourceControl, relativeReceipts, dataSourceName, receiptTemplateName);
		}

		/// <summary>
		/// Builds a context menu with one item per related receipt and shows it just below the
		/// button. The control named by PrimaryKeyControlName supplies the key for the payment
		/// query, and sourceControl is used as a Button.
		/// </summary>
		private void ShowRelativeReceiptContextMenu(XmlElement configNode, Control sourceControl, NameValueCollection relativeReceipts, string dataSourceName, string receiptTemplateName)
		{
			string primaryKeyControlName = configNode.Attributes["PrimaryKeyControlName"].Value;
			IValueControl primKeyControl = HandleEventHelper.FindControl(primaryKeyControlName, sourceControl.FindForm()) as IValueControl;
			string primaryKey = primKeyControl.ControlValue;
			Button button = sourceControl as Button;
            System.Windows.Forms.ContextMenu menu = new System.Windows.Forms.ContextMenu();
			//向菜单上添加相关单据
			for (int i = 0; i < relativeReceipts.Count; i++)
			{
				string detailPrimaryKey = relativeReceipts.GetKey(i);
				string labelText = relativeReceipts[detailPrimaryKey];
				string templateName = receiptTemplateName;
				string alternateTemplate =  GetAlternateTemplateName(configNode, detailPrimaryKey);
				if (!string.IsNullOrEmpty(alternateTemplate))
				{
					templateName = alternateTemplate;
				}
				// Each item gets its own payment amount and template, so entries in one menu can
				// open with different templates.
				string paymentCaption = GetPaymentWriteMoney(configNode, primaryKey, detailPrimaryKey);
				string paymentString = labelText;
				if (!string.IsNullOrEmpty(paymentCaption))
				{
					// The payment amount, when there is one, is appended after five spaces.
					// Example: label R001 and amount 120.00 give "R001     120.00".
					paymentString = paymentString + "     " + paymentCaption;
				}
				System.Windows.Forms.MenuItem item = new System.Windows.Forms.MenuItem(paymentString);
				// The Tag packs key, data source and template separated by |, for the mi_Click
				// handler.
				item.Tag = string.Format("{0}|{1}|{2}", detailPrimaryKey, dataSourceName, templateName);
				item.Click += new EventHandler(mi_Click);
				menu.MenuItems.Add(item);
			}
			// Assigning the menu to the button also lets it appear again on a right-click.
			button.ContextMenu = menu;
			menu.Show(button, new Point(0, button.Height));
		}

		private string GetPaymentWriteMoney(XmlElement configNode, string primaryKey, string key)
		{
			XmlNode paymentNode = configNode.SelectSingleNode("PaymentWrite");
			if (paymentNode == null)
			{
				return string.Empty;
			}
			string commandText = paymentNode.Attributes["PaymentWriteQueryText"].Value.Replace("@PrimaryKey", (primaryKey ?? string.Empty).Replace("'", "''")).Replace("@Key", (key ?? string.Empty).Replace("'", "''"));
			object value = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, commandText);
			return Convert.ToDecimal(value).ToString(SysPara.FormatMoney());
		}
		/// <summary>
		/// Returns the AlternateTemplate node's ReceiptTemplateName when the node's query result
		/// for the key matches Value, and null otherwise. Only the "=" operator is handled,
		/// comparing case-insensitively in invariant culture; any other operator returns null.
		/// Example: Value "Y" and a scalar "y" select the alternate template.
		/// </summary>
		private string GetAlternateTemplateName(XmlNode configNode, string key)
		{
			XmlNode node = configNode.SelectSingleNode("AlternateTemplate");
			if (node == null)
			{
				return null;
			}
			// Single quotes in the key are doubled before it replaces @PrimaryKey in QueryText.
			string commandText = node.Attributes["QueryText"].Value.Replace("@PrimaryKey", (key ?? string.Empty).Replace("'", "''"));
			object value = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, commandText);
			// A null scalar means no alternate template.
			if (value == null)
			{
				return null;
			}
			string comparisonValue = node.Attributes["Value"].Value;
			string comparisonOperator = node.Attributes["Operator"].Value;
			switch (comparisonOperator)
			{
				case "=":
					if (value.ToString().Equals(comparisonValue, StringComparison.InvariantCultureIgnoreCase))
					{
						return node.Attributes["ReceiptTemplateName"].Value;
					}
					break;
			}
			return null;
		}
    }
}

/*
 * Event handlers called by the form framework with ExternalMethodCallArgs, working on the detail
 * grid's "DTDetail" table and on SQL Server tables. ItemStocksSnapShot rebuilds
 * CheckSetoutItemList from viewItemStocks under the user's query conditions and then rebinds a
 * paged list grid by reflection. FullValueOp turns a comma-separated value in the "条码" reference
 * control into filled detail rows and then clicks a hidden Save button. DeleteDetailItem and
 * UpdateFreeData react to later row edits. These handlers share state through the "lbFirstSelect"
 * label added to the form, the Tag of the "NAME381" command control, and the fchrGUID values
 * stamped on rows. GetCurrentTableRowIndex maps a grid position to a table index, and
 * SingleItemRequireDatCompare decides whether UpdateFreeData may run.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
	public partial class InputBarCodeData
	{
		/// <summary>
		/// Shows the query dialog only when the list grid has no DataSet, or has one whose detail
		/// table is present and empty. A non-empty detail table stops the method with a warning,
		/// and a cancelled query (result other than "OK") returns without touching the database.
		/// </summary>
		public void ItemStocksSnapShot(object sender, ExternalMethodCallArgs args)
		{
			XmlElement configNode = args.ConfigNode as XmlElement;
			HandleEvent handleEvent = args.HandleEvent;
			Control senderControl = sender as Control;
			string dataXml = "";
			string referMessage = "";
			string whereXml = "";
			string conditionValue = "";
			string insertSql = "";
			string queryResult = "";
			int conditionCount = 0;
			int affectedRows = 0;
			DataTable detailTable = new System.Data.DataTable();
			System.Data.SqlClient.SqlConnection sqlConnection = null;
			XmlNodeList conditionNodes = null;
			XmlDocument xmlDocument = new System.Xml.XmlDocument();
			DataSet resultSet = new System.Data.DataSet();
			Type gridType = handleEvent.InitFormClass.ListGrid.GetType();
			sqlConnection = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
			ExUltraGrid dBGrid = ((ExPageGrid)handleEvent.InitFormClass.ListGrid).DBGrid;
			DataSet gridDataSet = dBGrid.DataSource as DataSet;
			if (gridDataSet == null)
			{
				handleEvent.SelectqueryBackReceipt(configNode, senderControl, ref whereXml, ref queryResult);
				if (queryResult != "OK")
				{
					return;
				}
			}
			else
			{
				// When the DataSet exists but lacks the detail table, no query is shown, whereXml
				// stays empty, and the whole view is copied below.
				if (gridDataSet.Tables.Contains(ApplicationConstraints.DetailTableName))
				{
					if (gridDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0)
					{
						RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0088);
						return;
					}
					handleEvent.SelectqueryBackReceipt(configNode, senderControl, ref whereXml, ref queryResult);
					if (queryResult != "OK")
					{
						return;
					}
				}
			}
			// Each Condition's Value attribute is a SQL fragment appended as-is and joined with "
			// AND ". For example, two conditions "a=1" and "b=2" produce "... WHERE   a=1 AND
			// b=2". An empty whereXml or one with no Condition nodes copies every row of
			// viewItemStocks.
			if (whereXml != "")
			{
				xmlDocument.LoadXml(whereXml);
				conditionNodes = xmlDocument.SelectNodes("Where/Condition");
				if (conditionNodes.Count > 0)
				{
					insertSql = "Insert Into CheckSetoutItemList (fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate)  SELECT distinct fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate FROM viewItemStocks WHERE   ";
					conditionCount = conditionNodes.Count;
					for (int i = 0; i < conditionCount; i++)
					{
						XmlNode conditionNode = conditionNodes[i];
						conditionValue = Tools.GetStringAttribute((XmlElement)conditionNode, "Value");
						if (i < conditionCount - 1)
						{
							insertSql = insertSql + conditionValue + " AND ";
						}
						else
						{
							insertSql += conditionValue;
						}
					}
				}
				else
				{
					insertSql = "Insert Into CheckSetoutItemList (fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate)  SELECT distinct fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate FROM viewItemStocks";
				}
			}
			else
			{
				insertSql = "Insert Into CheckSetoutItemList (fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate)  SELECT distinct fchrItemID,fchrFree1,fchrFree2,fchrFree3, fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, fchrBatchCode, fdtmProduceDate,fdtmInvalidDate FROM viewItemStocks";
			}
			// The truncate must come first so the insert replaces the list instead of appending.
			// The delete then removes items appearing in any CheckSetout whose fbitCheck is 0 or
			// null. Because affectedRows ends up holding only the delete's count, the warning
			// appears only when such items were removed.
			affectedRows = SqlAccess.ExecuteNonQuery(sqlConnection, System.Data.CommandType.Text, "TRUNCATE TABLE CheckSetoutItemList");
			affectedRows = SqlAccess.ExecuteNonQuery(sqlConnection, System.Data.CommandType.Text, insertSql);
			affectedRows = SqlAccess.ExecuteNonQuery(sqlConnection, System.Data.CommandType.Text, "DELETE FROM CheckSetoutItemList WHERE  fchrItemID IN (SELECT DISTINCT fchrItemID FROM CheckSetout,CheckSetoutDetail WHERE CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID AND ISNULL(CheckSetout.fbitCheck,0)=0)");
			if (affectedRows > 0)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0089);
			}
			// Reads CurrentPage from the grid through reflection because the grid is typed only as
			// its runtime type here. A page of "0" is sent as page 1, with 20 rows per page from
			// the CheckInventory template filtered on ftinItemModel = 1.
			string currentPage = gridType.InvokeMember("CurrentPage", System.Reflection.BindingFlags.GetProperty, null, handleEvent.InitFormClass.ListGrid, null).ToString();
			dataXml = "<Data ParentCondition=' 1=1 ' PageSize=\"20\"  PageIndex=\"" + ((currentPage == "0" || currentPage == "0") ? "1" : currentPage) + "\" TemplateName='CheckInventory' ><Where><Node Name='ftinItemModel' Value=\"1\"/></Where></Data>";
			xmlDocument.LoadXml(dataXml);
			// GetReferData fills resultSet. Its detail table is totalled by CalGridTotal before
			// the whole set is assigned to the grid and DataBind is invoked.
			SQLSource sqlSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
			sqlSource.GetReferData(xmlDocument.DocumentElement.OuterXml, resultSet, out referMessage);
			detailTable = resultSet.Tables[ApplicationConstraints.DetailTableName];
			handleEvent.CalGridTotal(detailTable);
			gridType.InvokeMember("DataSource", System.Reflection.BindingFlags.SetProperty, null, handleEvent.InitFormClass.ListGrid, new object[]
			{
				resultSet
			});
			gridType.InvokeMember("DataBind", System.Reflection.BindingFlags.InvokeMethod, null, handleEvent.InitFormClass.ListGrid, null);
		}

		/// <summary>
		/// Returns false with warning 0090 when the exception ID has no row in
		/// viewOutVouchException or its fbitExport reads as an empty string. Any non-empty value
		/// returns true. Failures while opening or executing show warning 0091 with the exception
		/// text and return false. Errors thrown while reading the row are swallowed by the inner
		/// catch, so execution falls through to true. The finally block closes the reader on every
		/// path, including the early returns.
		/// </summary>
		private bool CheckIsExportForEx(Guid exceptionID)
		{
			bool result;
			try
			{
				string connectionString = SysPara.GetSysPara("SysConn").ToString();
				System.Data.SqlClient.SqlConnection connection = new System.Data.SqlClient.SqlConnection(connectionString);
				string commandText = string.Format("select fbitExport from dbo.viewOutVouchException Where  fchrexceptionid='{0}'", exceptionID);
				IDataReader dataReader = SqlAccess.ExecuteReader(connection, System.Data.CommandType.Text, commandText);
				try
				{
					if (dataReader.Read())
					{
						string exportFlag = Tools.GetStringColumnValue(dataReader["fbitExport"]);
						if (exportFlag == "")
						{
							UFIDA.Retail.Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0090);
							result = false;
							return result;
						}
					}
					else
					{
						UFIDA.Retail.Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0090);
						result = false;
						return result;
					}
				}
				catch
				{
				}
				finally
				{
					dataReader.Close();
					dataReader.Dispose();
				}
			}
			catch (System.Exception ex)
			{
				UFIDA.Retail.Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0091 + ex.ToString());
				result = false;
				return result;
			}
			result = true;
			return result;
		}

		/// <summary>
		/// Returns true only when the date part of "fdtmRequireDate" on this detail form is earlier
		/// than the date part of "fdtmDate" on its parent form. Text after the first space, such as
		/// a time, is dropped before parsing. A require date one day before the bill date gives
		/// CompareTo = -1 and so true, while equal dates give false.
		/// </summary>
		public bool SingleItemRequireDatCompare(object sender, ExternalMethodCallArgs args)
		{
			bool result = false;
			Control control = sender as Control;
			frmDetail frmDetail = control.FindForm() as frmDetail;
			Form parentForm = frmDetail.MyParent;
			IValueControl valueControl = HandleEventHelper.FindControl("fdtmDate", parentForm) as IValueControl;
			System.DateTime billDate = Tools.GetDateTime(valueControl.ControlValue.Split(" ".ToCharArray())[0]);
			valueControl = (HandleEventHelper.FindControl("fdtmRequireDate", frmDetail) as IValueControl);
			if (Tools.GetDateTime(valueControl.ControlValue.Split(" ".ToCharArray())[0]).CompareTo(billDate).Equals(-1))
			{
				result = true;
			}
			return result;
		}

        /// <summary>
        /// Marks the parent form as changed and stores in the "条码" control's Tag how many
        /// comma-separated values it holds. With more than one value it loads every listed item
        /// into the detail table, saves, and locks the barcode box. Otherwise it only sets
        /// "lbFirstSelect" to "True" and allows tabbing.
        /// </summary>
        public void FullValueOp(object sender, ExternalMethodCallArgs args)
		{
			Control senderControl = sender as Control;
			Form frmWin = senderControl.FindForm();
			IValueControl valueControl = null;
			string controlValue = "";
			ArrayList parameterValues = new ArrayList();
			ArrayList mappingFields = new ArrayList();
			RefControl refControl = HandleEventHelper.FindControl("条码", frmWin) as RefControl;
			Control commandControl = HandleEventHelper.FindControl("NAME381", frmWin);
			CommandButton button = null;
			if (commandControl != null)
			{
				// The command control's Tag is false during filling and is switched to true just
				// before the programmatic Save click below.
				button = (commandControl as CommandButton);
				((Control)button).Tag = false;
			}
			frmDetail frmDetail = frmWin as frmDetail;
			if (frmDetail != null && frmDetail.MyParent != null)
			{
				frmDetail.MyParent.GetType().InvokeMember("HasChanged", System.Reflection.BindingFlags.SetProperty, null, frmDetail.MyParent, new object[]
				{
					true
				});
			}
			((Control)refControl).Tag = refControl.ControlValue.Split(",".ToCharArray()).Length;
			// For example, "A,B,C" gives a Tag of 3 and takes the multi-item path. A single value,
			// or an empty string, which splits into one element, goes to the single-item path at
			// the end.
			if (refControl.ControlValue.Split(",".ToCharArray()).Length > 1)
			{
				Label label = new System.Windows.Forms.Label();
				label.Name = "lbFirstSelect";
				// The label is created once per form and reused afterwards. DeleteDetailItem
				// parses its Text as a boolean, so "False" here means several items were loaded at
				// once.
				if (frmWin.Controls["lbFirstSelect"] == null)
				{
					label.Text = "False";
					frmWin.Controls.Add(label);
				}
				else
				{
					label = (frmWin.Controls["lbFirstSelect"] as Label);
				}
				label.Text = "False";
				try
				{
					// Both attributes are comma lists. ParameterControl names controls whose
					// non-empty values are stored as "name^value". MappingField entries are
					// "sourceColumn^targetColumn". A missing attribute throws into the empty
					// catch, leaving the lists as filled so far.
					string[] parameterControls = args.ConfigNode.Attributes["ParameterControl"].Value.Split(",".ToCharArray());
					string[] mappingFieldNames = args.ConfigNode.Attributes["MappingField"].Value.Split(",".ToCharArray());
					for (int i = 0; i < mappingFieldNames.Length; i++)
					{
						mappingFields.Add(mappingFieldNames[i]);
					}
					for (int j = 0; j < parameterControls.Length; j++)
					{
						valueControl = (HandleEventHelper.FindControl(parameterControls[j], frmWin) as IValueControl);
						if (valueControl != null)
						{
							controlValue = valueControl.ControlValue;
							if (!controlValue.Equals(""))
							{
								parameterValues.Add(parameterControls[j] + "^" + controlValue);
							}
						}
					}
					// When the form has a lunar require date field, its value is derived from
					// fdtmRequireDate through GetTempRequireDateValue and applied like the other
					// parameters.
					valueControl = (HandleEventHelper.FindControl("fdtmLunarRequireDate", frmWin) as IValueControl);
					if (valueControl != null)
					{
						valueControl = (HandleEventHelper.FindControl("fdtmRequireDate", frmWin) as IValueControl);
						if (valueControl != null)
						{
							parameterValues.Add("fdtmLunarRequireDate^" + this.GetTempRequireDateValue(valueControl.ControlValue));
						}
					}
				}
				catch
				{
				}
				valueControl = (HandleEventHelper.FindControl("条码", frmWin) as IValueControl);
				controlValue = valueControl.ControlValue;
				// Builds an IN list of item IDs after doubling single quotes. For example, "A,B"
				// becomes " item.fchrItemID in ('A','B')".
				controlValue = string.Format(" item.fchrItemID in ('{0}')", controlValue.Replace("'", "''").Replace(",", "','"));
				System.Text.StringBuilder sqlBuilder = new System.Text.StringBuilder();
				// The barcode column prefers the BarCodeDefine barcode, then the item's own
				// barcode, then the item code. The right outer join keeps items that have no
				// BarCodeDefine row. An item with several BarCodeDefine rows yields several result
				// rows.
				sqlBuilder.Append(" SELECT  fchraddcode as 助记码,fbitbatch as 是否批次管理,fbitvalidday as 是否有效期管理,item.fchrYear,item.fchrQuarter,item.fchritemid ,item.fbitValidDay,case when (barcodedefine.fchrbarcode is null) and (item.fchrbarcode is null) then ");
				sqlBuilder.Append(" fchritemcode when(barcodedefine.fchrbarcode is null) and (item.fchrbarcode is not null)then item.fchrbarcode else barcodedefine.fchrbarcode end AS 条码,");
				sqlBuilder.Append(" fchrfree1 ,fchrfree2 ,fchrfree3 ,fchrfree4,fchrfree5 ,fchrfree6 ,fchrfree7 ,fchrfree8 ,fchrfree9,");
				sqlBuilder.Append(" fchrfree10 ,fbitfree1 ,fbitfree2 ,fbitfree3 ,fbitfree4,fbitfree5 ,fbitfree6,fbitfree7,fbitfree8 ,fbitfree9,fbitfree10 ,");
				sqlBuilder.Append(" fchritemcode,fchritemname,fchritemname as 条码名称,fchrunitname ,fchrlevel ,fchrproducingarea ,fbitotc ,fintSerialNoLen ,");
				sqlBuilder.Append(" fbitbatch ,fbitvalidday ,flotquoteprice,fbitserialno ,fbitdiscount ,fintvaliddays ,fbitIsGiftToken ,fbitIsStoredCard ,fintBackRule,");
				// Position columns are added only when PositionControl is present and non-empty.
				// In that case VouchType must also exist, and "OutVouch" selects the outbound
				// position functions.
				if (args.ConfigNode.Attributes["PositionControl"] != null)
				{
					string positionControl = args.ConfigNode.Attributes["PositionControl"].Value;
					string vouchType = args.ConfigNode.Attributes["VouchType"].Value;
					if (!string.IsNullOrEmpty(positionControl))
					{
						if (vouchType == "OutVouch")
						{
							sqlBuilder.Append(" dbo.f_GetOutPosID(Item.fchrItemID) AS fchrPosID,");
							sqlBuilder.Append(" dbo.f_GetOutPosName(Item.fchrItemID) AS fchrPosName,");
						}
						else
						{
							sqlBuilder.Append(" dbo.f_GetPosID(Item.fchrItemID) AS fchrPosID,");
							sqlBuilder.Append(" dbo.f_GetPosName(Item.fchrItemID) AS fchrPosName,");
						}
					}
				}
				sqlBuilder.Append(" dbo.f_SetSpecialLevels(IsNULL(fbitspecial,0)) AS 是否特殊商品,fchraddcode,isnull(fbitVIP,0) AS ");
				// fbitFree sums the ten fbitFree flags and casts the sum to bit, so it is 1 when
				// any free flag is set and 0 otherwise. fbitConsult is always -1.
				sqlBuilder.Append(" 是否适用VIP,ftinItemModel ,Cast((select (Cast(item.fbitFree1 as tinyint)+ ");
				sqlBuilder.Append(" Cast(item.fbitFree2 as tinyint) + Cast(item.fbitFree3 as tinyint)+ ");
				sqlBuilder.Append(" Cast(item.fbitFree4 as tinyint)+ Cast(item.fbitFree5 as tinyint)+ ");
				sqlBuilder.Append(" Cast(item.fbitFree6 as tinyint)+ Cast(item.fbitFree7 as tinyint)+ ");
				sqlBuilder.Append(" Cast(item.fbitFree8 as tinyint)+ Cast(item.fbitFree9 as tinyint)+ ");
				sqlBuilder.Append(" Cast(item.fbitFree10 as tinyint))) AS bit) AS fbitFree,-1 AS fbitConsult,fchrSpec  FROM BarCodeDefine RIGHT OUTER JOIN Item ON ");
				sqlBuilder.AppendFormat(" BarCodeDefine.fchrItemID = item.fchrItemID WHERE {0} AND (fbitNoUsed=0) ORDER BY fchritemcode ", controlValue);
				DataSet itemSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text, sqlBuilder.ToString());
				DataTable itemTable = itemSet.Tables[0];
				DataSet gridDataSet = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
				DataTable detailTable = gridDataSet.Tables["DTDetail"];
				// DataTable column lookups ignore case, so the later writes to "fchrGUID" reach
				// this column.
				if (!detailTable.Columns.Contains("fchrGuid"))
				{
					DataColumn guidColumn = new System.Data.DataColumn();
					guidColumn.ColumnName = "fchrGuid";
					guidColumn.Caption = "fchrGuid";
					detailTable.Columns.Add(guidColumn);
				}
				string columnName = "";
				string targetName = "";
				bool isFree = false;
				int currentRowCount = 0;
				// Counts live rows, meaning rows neither Deleted nor Detached, before filling.
				// This count becomes CurrentRowIndex afterwards. With 3 live rows, the first item
				// fills index 2 and the current index becomes 3.
				for (int rowIndex = 0; rowIndex < detailTable.Rows.Count; rowIndex++)
				{
					if (detailTable.Rows[rowIndex].RowState != System.Data.DataRowState.Deleted && detailTable.Rows[rowIndex].RowState != System.Data.DataRowState.Detached)
					{
						currentRowCount++;
					}
				}
				DataRow itemDefRow = null;
				// Each item is written into the table's last row, and a fresh blank row is
				// appended after it. The table therefore always ends with an empty row that the
				// next item, or the next entry, fills.
				for (int itemIndex = 0; itemIndex < itemTable.Rows.Count; itemIndex++)
				{
					for (int colIndex = 0; colIndex < detailTable.Columns.Count; colIndex++)
					{
						columnName = detailTable.Columns[colIndex].ColumnName;
						if (itemTable.Columns.Contains(columnName))
						{
							detailTable.Rows[detailTable.Rows.Count - 1][columnName] = itemTable.Rows[itemIndex][columnName];
						}
						if (columnName.ToLower().Equals("fbitfree"))
						{
							// isFree is reassigned only when the detail table has an fbitFree
							// column. Free items get a new GUID in fchrGUID, and that GUID is the
							// key DeleteDetailItem later matches.
							isFree = Tools.GetBoolColumnValue(itemTable.Rows[itemIndex][columnName]);
							if (isFree)
							{
								detailTable.Rows[detailTable.Rows.Count - 1]["fchrGUID"] = System.Guid.NewGuid().ToString();
							}
						}
						if (columnName.Equals("零售价"))
						{
							// The retail price column is filled from the quote price converted to
							// float, overriding any same-named copy.
							detailTable.Rows[detailTable.Rows.Count - 1][columnName] = System.Convert.ToSingle(itemTable.Rows[itemIndex]["flotquoteprice"]);
						}
					}
					for (int mapIndex = 0; mapIndex < mappingFields.Count; mapIndex++)
					{
						if (mappingFields[mapIndex].ToString().Split("^".ToCharArray()).Length > 1)
						{
							columnName = mappingFields[mapIndex].ToString().Split("^".ToCharArray())[0];
							targetName = mappingFields[mapIndex].ToString().Split("^".ToCharArray())[1];
							if (detailTable.Columns.Contains(targetName) && itemTable.Columns.Contains(columnName))
							{
								detailTable.Rows[detailTable.Rows.Count - 1][targetName] = itemTable.Rows[itemIndex][columnName];
							}
						}
					}
					// Parameter values are applied after the item and mapping columns, so they
					// win. On a free item, flotquantity is forced to "0.0" instead of the entered
					// value.
					for (int paramIndex = 0; paramIndex < parameterValues.Count; paramIndex++)
					{
						columnName = parameterValues[paramIndex].ToString().Split("^".ToCharArray())[0];
						targetName = parameterValues[paramIndex].ToString().Split("^".ToCharArray())[1];
						if (detailTable.Columns.Contains(columnName))
						{
							if (isFree && columnName.ToLower().Equals("flotquantity"))
							{
								detailTable.Rows[detailTable.Rows.Count - 1][columnName] = "0.0";
							}
							else
							{
								detailTable.Rows[detailTable.Rows.Count - 1][columnName] = targetName;
							}
						}
					}
					// Values from GetItemCDefData are copied last among the item data, so they
					// override earlier values in matching columns.
					itemDefRow = this.GetItemCDefData(Tools.GetStringColumnValue(itemTable.Rows[itemIndex]["fchritemid"]));
					if (itemDefRow != null)
					{
						for (int defIndex = 0; defIndex < itemDefRow.Table.Columns.Count; defIndex++)
						{
							columnName = itemDefRow.Table.Columns[defIndex].ColumnName;
							if (detailTable.Columns.Contains(columnName))
							{
								detailTable.Rows[detailTable.Rows.Count - 1][columnName] = itemDefRow[columnName];
							}
						}
					}
					if (detailTable.Columns.Contains("flotquantityout"))
					{
						detailTable.Rows[detailTable.Rows.Count - 1]["flotquantityout"] = 0.0;
					}
					// flotquantityout is always reset to 0. flotOutQuantity is set to 0 only when
					// it is still empty.
					if (detailTable.Columns.Contains("flotOutQuantity") && detailTable.Rows[detailTable.Rows.Count - 1]["flotOutQuantity"].ToString().Equals(""))
					{
						detailTable.Rows[detailTable.Rows.Count - 1]["flotOutQuantity"] = 0.0;
					}
					DataRow newRow = detailTable.NewRow();
					detailTable.Rows.Add(newRow);
				}
				args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex = currentRowCount;
				if (commandControl != null)
				{
					// PerformClick raises Click only on a visible, enabled button. A hidden Save
					// button is therefore shown at zero width for the click. Afterwards the
					// original width comes back, but the button is left hidden regardless of its
					// earlier visibility.
					System.Windows.Forms.Button targetButton = button.GetButton(DetailCommand.Save) as System.Windows.Forms.Button;
					int width = targetButton.Width;
					bool visible = targetButton.Visible;
					if (!visible)
					{
						targetButton.Visible = true;
						targetButton.Width = 0;
					}
					targetButton.Visible = true;
					((Control)button).Tag = true;
					targetButton.PerformClick();
					targetButton.Width = width;
					targetButton.Visible = false;
				}
				// Locks the barcode entry after a multi-item load. UpdateFreeData and
				// DeleteDetailItem re-enable it.
				refControl.AllowTabKey = false;
				refControl.TextBox.Enabled = false;
				args.HandleEvent.FocusFirstEditControl(args.ConfigNode as XmlElement, senderControl);
				return;
			}
			Label firstSelectLabel = new System.Windows.Forms.Label();
			firstSelectLabel.Name = "lbFirstSelect";
			if (frmWin.Controls["lbFirstSelect"] == null)
			{
				firstSelectLabel.Text = "True";
				frmWin.Controls.Add(firstSelectLabel);
			}
			else
			{
				firstSelectLabel = (frmWin.Controls["lbFirstSelect"] as Label);
			}
			firstSelectLabel.Text = "True";
			refControl.AllowTabKey = true;
		}

		public void MoveEnd(object sender, ExternalMethodCallArgs args)
		{
		}

        /// <summary>
        /// Acts only on the form whose title equals resource string 0170. When the fchrGUID control
        /// has a Tag, the Tag is cleared and the first live row whose fchrGUID equals the control's
        /// value is removed outright, followed by a Save click if the command control exists. Then,
        /// if "lbFirstSelect" reads true and the current row is free, it selects the last row and
        /// clicks the hidden Add button.
        /// </summary>
        public void DeleteDetailItem(object sender, ExternalMethodCallArgs args)
		{
			Control control = sender as Control;
			Form frmWin = control.FindForm();
			if (!frmWin.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
			{
				return;
			}
			Control guidControl = HandleEventHelper.FindControl("fchrGUID", frmWin);
			Control commandControl = HandleEventHelper.FindControl("NAME381", frmWin);
			CommandButton button = null;
			if (commandControl != null)
			{
				button = (commandControl as CommandButton);
			}
			DataSet dataSet = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
			DataTable detailTable = dataSet.Tables["DTDetail"];
			if (guidControl.Tag != null)
			{
				string controlValue = (guidControl as IValueControl).ControlValue;
				guidControl.Tag = "";
				if (!controlValue.Equals(""))
				{
					for (int i = 0; i < detailTable.Rows.Count; i++)
					{
						// RemoveAt drops the row from the collection instead of marking it
						// Deleted, and the loop stops at the first match.
						if (detailTable.Rows[i].RowState != System.Data.DataRowState.Deleted && detailTable.Rows[i].RowState != System.Data.DataRowState.Detached && detailTable.Rows[i]["fchrGUID"].ToString().Equals(controlValue))
						{
							detailTable.Rows.RemoveAt(i);
							if (button == null)
							{
								break;
							}
							System.Windows.Forms.Button targetButton = button.GetButton(DetailCommand.Save) as System.Windows.Forms.Button;
							((Control)button).Tag = true;
							targetButton.PerformClick();
							break;
						}
					}
				}
			}
			bool selectLast = false;
			IValueControl valueControl = null;
			valueControl = (HandleEventHelper.FindControl("ChangeID", frmWin) as IValueControl);
			string changeId = valueControl.ControlValue;
			valueControl = (HandleEventHelper.FindControl("fbitFree", frmWin) as IValueControl);
			bool isFree = Tools.GetBoolColumnValue(valueControl.ControlValue);
			Label label = new System.Windows.Forms.Label();
			label.Name = "lbFirstSelect";
			bool firstSelect = false;
			if (frmWin.Controls["lbFirstSelect"] == null)
			{
				firstSelect = false;
			}
			else
			{
				label = (frmWin.Controls["lbFirstSelect"] as Label);
				firstSelect = Tools.GetBoolColumnValue(label.Text);
			}
			if (firstSelect && isFree)
			{
				selectLast = true;
			}
			if (selectLast)
			{
				// Selects and makes current the last row according to BusinessHelper's row count.
				int tableRowsCount = BusinessHelper.GetTableRowsCount(detailTable);
				args.HandleEvent.InitFormClass.DGrid.UnSelectAll();
				args.HandleEvent.InitFormClass.DGrid.Select(tableRowsCount - 1);
				args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex = tableRowsCount - 1;
				if (frmWin.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170) && commandControl != null)
				{
					button = (commandControl as CommandButton);
					System.Windows.Forms.Button addButton = button.GetButton(DetailCommand.Add) as System.Windows.Forms.Button;
					int width = addButton.Width;
					bool visible = addButton.Visible;
					// Same zero-width trick as in FullValueOp, so that PerformClick works on a
					// hidden Add button. The barcode control is then re-enabled for the new row.
					if (!visible)
					{
						addButton.Visible = true;
						addButton.Width = 0;
					}
					addButton.Select();
					addButton.Focus();
					addButton.PerformClick();
					addButton.Width = width;
					addButton.Visible = false;
					RefControl refControl = HandleEventHelper.FindControl("条码", frmWin) as RefControl;
					refControl.TextBox.Enabled = true;
					refControl.EnableControl = "True";
				}
			}
		}

        /// <summary>
        /// Does nothing when the require date is earlier than the bill date. Collects "name^value"
        /// pairs from ParameterControl. For a free item with ChangeID "1", it expands the current
        /// row into one row per child of the FreeItemXML Root. On the 0170 form, it otherwise keeps
        /// a blank trailing row available.
        /// </summary>
        public void UpdateFreeData(object sender, ExternalMethodCallArgs args)
		{
			if (this.SingleItemRequireDatCompare(sender, args))
			{
				return;
			}
			Control senderControl = sender as Control;
			Form frmWin = senderControl.FindForm();
			IValueControl valueControl = null;
			valueControl = (HandleEventHelper.FindControl("ChangeID", frmWin) as IValueControl);
			string changeId = valueControl.ControlValue;
			valueControl = (HandleEventHelper.FindControl("fbitFree", frmWin) as IValueControl);
			bool isFree = Tools.GetBoolColumnValue(valueControl.ControlValue);
			string columnName = "";
			string columnValue = "";
			ArrayList parameterValues = new ArrayList();
			try
			{
				string parameterValue = "";
				string[] parameterControls = args.ConfigNode.Attributes["ParameterControl"].Value.Split(",".ToCharArray());
				for (int i = 0; i < parameterControls.Length; i++)
				{
					valueControl = (HandleEventHelper.FindControl(parameterControls[i], frmWin) as IValueControl);
					parameterValue = valueControl.ControlValue;
					if (!parameterValue.Equals(""))
					{
						parameterValues.Add(parameterControls[i] + "^" + parameterValue);
					}
				}
			}
			catch
			{
			}
			valueControl = (HandleEventHelper.FindControl("条码", frmWin) as IValueControl);
			if (isFree && changeId.Equals("1"))
			{
				XmlDocument xmlDocument = new System.Xml.XmlDocument();
				valueControl = (HandleEventHelper.FindControl("FreeItemXML", frmWin) as IValueControl);
				xmlDocument.LoadXml(valueControl.ControlValue);
				XmlNode rootNode = xmlDocument.SelectSingleNode("Root");
				string attributeName = "";
				string attributeValue = "";
				DataSet gridDataSet = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
				DataTable detailTable = gridDataSet.Tables["DTDetail"];
				int currentRowIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
				int currentTableRowIndex = this.GetCurrentTableRowIndex(detailTable, currentRowIndex);
				int freeCount = rootNode.ChildNodes.Count;
				// Children are processed from last to first. The last child overwrites the current
				// row, and each earlier child becomes a copy inserted at the same index, pushing
				// the others down. With children c0, c1, c2 at table index t, the rows end up c0
				// at t, c1 at t+1, c2 at t+2. Copies are taken after c2's values were applied, so
				// attributes empty in an earlier child keep c2's values.
				for (int j = freeCount - 1; j >= 0; j--)
				{
					XmlNode freeNode = rootNode.ChildNodes[j];
					DataRow dataRow;
					if (j.Equals(freeCount - 1))
					{
						dataRow = detailTable.Rows[currentTableRowIndex];
					}
					else
					{
						dataRow = detailTable.NewRow();
						for (int k = 0; k < detailTable.Columns.Count; k++)
						{
							dataRow[k] = detailTable.Rows[currentTableRowIndex][k];
						}
					}
					for (int l = 0; l < freeNode.Attributes.Count; l++)
					{
						attributeName = freeNode.Attributes[l].Name;
						attributeValue = freeNode.Attributes[l].Value;
						if (detailTable.Columns.Contains(attributeName) && !attributeValue.Equals(""))
						{
							dataRow[attributeName] = attributeValue;
						}
					}
					for (int m = 0; m < parameterValues.Count; m++)
					{
						columnName = parameterValues[m].ToString().Split("^".ToCharArray())[0];
						columnValue = parameterValues[m].ToString().Split("^".ToCharArray())[1];
						if (detailTable.Columns.Contains(columnName))
						{
							dataRow[columnName] = columnValue;
						}
					}
					// Every expanded row, the original included, loses its fchrGUID. DBNull is
					// used for a Guid-typed column, and an empty string otherwise.
					if (detailTable.Columns["fchrGUID"].DataType.Name == "Guid")
					{
						dataRow["fchrGUID"] = System.DBNull.Value;
					}
					else
					{
						dataRow["fchrGUID"] = "";
					}
					if (!j.Equals(freeCount - 1))
					{
						detailTable.Rows.InsertAt(dataRow, currentTableRowIndex);
					}
				}
				// With 3 children and grid row r, the current index becomes r+2, the row holding
				// the last child.
				args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex = freeCount + currentRowIndex - 1;
				return;
			}
			if (frmWin.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
			{
				valueControl = (HandleEventHelper.FindControl("存货id", frmWin) as IValueControl);
				// Only when the current row has no value in "存货id" does it ensure a blank trailing
				// row. It adds one if the last row already has an item ID, then re-enables barcode
				// entry when the current row is the last one.
				if (!string.IsNullOrEmpty(valueControl.ControlValue))
				{
					return;
				}
				DataSet gridDataSet = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
				DataTable detailTable = gridDataSet.Tables["DTDetail"];
				int currentRowIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
				if (!detailTable.Rows[detailTable.Rows.Count - 1]["fchritemid"].ToString().Equals(""))
				{
					detailTable.Rows.Add(detailTable.NewRow());
				}
				currentRowIndex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
				if (currentRowIndex == BusinessHelper.GetTableRowsCount(detailTable) - 1)
				{
					RefControl refControl = HandleEventHelper.FindControl("条码", frmWin) as RefControl;
					refControl.TextBox.Enabled = true;
					refControl.EnableControl = "True";
				}
			}
		}

		/// <summary>
		/// Maps a grid position that counts only live rows to a raw DataTable index. For rows
		/// [live, deleted, live], selectIndex 1 returns 2. If the position is never reached,
		/// selectIndex is returned unchanged. If every row is deleted or detached, the result is
		/// Rows.Count - 2. An empty table returns selectIndex.
		/// </summary>
		public int GetCurrentTableRowIndex(DataTable objTDetail, int selectIndex)
		{
			int result = selectIndex;
			int visibleIndex = -1;
			for (int i = 0; i < objTDetail.Rows.Count; i++)
			{
				if (objTDetail.Rows[i].RowState != System.Data.DataRowState.Deleted && objTDetail.Rows[i].RowState != System.Data.DataRowState.Detached)
				{
					visibleIndex++;
				}
				if (visibleIndex.Equals(selectIndex))
				{
					result = i;
					break;
				}
				if (i == objTDetail.Rows.Count - 1 && visibleIndex == -1)
				{
					result = i - 1;
				}
			}
			return result;
		}
	}
}

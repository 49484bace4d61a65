/*
 * Moves data between a form's value controls, its grids and DataTables. Controls come from the
 * form's OwnValueControls property and are linked to grid columns through colon-separated Tag
 * strings. SetRowValue validates control values and writes them into a DataRow, and
 * FillDetailControl copies the chosen row back onto the controls. The total methods sum numeric
 * columns into controls tagged "Cal:column", or follow XML "统计列" rules. ExportDetails takes rows
 * chosen in a frmList window and imports them into the detail grid of that window's frmMain source
 * form. Most methods read the shared srcForm and InitFormClass members rather than taking the form
 * as an argument.
 */
using System;
using System.Resources;
using System.Reflection;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using Infragistics.Win.UltraWinGrid;
using UFIDA.U8.Portal.Controls;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.DBResource;

namespace UFIDA.Retail.Components
{
	public partial class HandleEvent
	{
		#region 方法-表格操作
        /// <summary>
        /// 将DataRow赋予columns参数相应各列的值
        /// 验证必填项，类型转换
        /// </summary>
        /// <param name="dr">DataRow</param>
        /// <param name="columns">列</param>
        /// <returns></returns>
        private string SetRowValue(DataRow dr, ColumnsCollection columns)
        {
            // Returns "1" when the loop finishes, "-1" after a warning or error has been shown,
            // and "" when srcForm exposes no value controls; the result is a status code, not a
            // value.
            string mustinput = "";
			string enabled="";
            // GetValueControls already rewinds the collection; MoveFirst here rewinds it again
            // before the MoveNext loop.
            ValueControls vcs = GetValueControls(srcForm); 
            if (vcs == null) return "";
            vcs.MoveFirst();

            while (vcs.MoveNext())
            {
                // A control with an empty Name cannot match a column Tag, so it is skipped.
                string svl=vcs.CurrentControl.Name;
                if (svl == "") continue;
                string srcColName = "";
                foreach (UltraGridColumn col in columns)
                {
                    // Columns are linked by a Tag string read through reflection, expected as
                    // "control:property:dataColumn". For example, "txtQty:ControlValue:Qty" reads
                    // txtQty.ControlValue and stores it in dr["Qty"]. Columns whose Tag is null
                    // are ignored.
                    PropertyInfo property = col.GetType().GetProperty("Tag");
                    if (property.GetValue(col, null) == null) continue;
                    string vl = property.GetValue(col, null).ToString();
                    string[] svls = vl.Split(':');
                    if (svls[0] == svl)
                    {
                        srcColName = svls[1];
                        Control svc = vcs.CurrentControl;
                        try
                        {
                            // A control without a readable Mustinput property fails here and is
                            // handled by the catch below.
                            mustinput = svc.GetType().InvokeMember("Mustinput", BindingFlags.GetProperty, null, svc, null).ToString();
							// enabled defaults to "0", so a control that lacks EnableControl is
							// treated as disabled and escapes the empty-required check.
							enabled="0";
							if(svc.GetType().GetMember("EnableControl").Length>0)
							{
								enabled = svc.GetType().InvokeMember("EnableControl", BindingFlags.GetProperty, null, svc, null).ToString();
							}
							// The property named by the second Tag part is read and cast to
							// string; a non-string property raises InvalidCastException, which the
							// catch handles.
							string value_ = (string)svc.GetType().InvokeMember(srcColName, BindingFlags.GetProperty, null, svc, null);
							// A field is required when Mustinput is anything other than "" or "0".
							if (mustinput != "" && mustinput != "0")
							{
								// This is a substring test on "true,1": "true" gives IndexOf 0 and
								// "1" gives 5, so both count as enabled, while "0" and "false"
								// give -1.
								if(value_=="" && "true,1".IndexOf(enabled.ToLower().Trim())>=0)
								{
									// The caption loses a trailing colon before it goes into the
									// message, so "Quantity:" becomes "Quantity".
									string tmpstr = GetControlCaption(svc);
                                    if (tmpstr.EndsWith(":"))
                                    {
                                        tmpstr = tmpstr.Substring(0, tmpstr.Length - 1);
                                    }
									RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0055, tmpstr));
									// This return keeps any columns already written to dr; only
									// the catch branch calls RejectChanges.
									return "-1";
								}
							}

                            #region
                            // The third Tag part names the target column. If the table lacks it,
                            // the value is still checked but nothing is stored.
                            if (dr.Table.Columns.Contains(svls[2]))
                            {
                                // Empty input depends on the column type: Boolean gets false,
                                // DateTime, Guid and Int32 get DBNull, and Decimal and Double get
                                // 0.
                                switch (dr.Table.Columns[svls[2]].DataType.ToString())
                                {
                                    case "System.String":
                                        dr[svls[2]] = value_;
                                        break;
                                    case "System.Boolean":
                                        if (value_ == "")
                                        {
                                            dr[svls[2]] = false;
                                            break;
                                        }

                                        // Convert.ToBoolean accepts only text such as "True" or
                                        // "false"; "1" throws FormatException and ends in the
                                        // catch.
                                        dr[svls[2]] = Convert.ToBoolean(value_);
                                        break;
                                    case "System.DateTime":
                                        if (value_ == null || value_.Length <= 0)
                                        {
                                            dr[svls[2]] = DBNull.Value;
                                            break;
                                        }
                                        dr[svls[2]] = Convert.ToDateTime(value_);
                                        break;
                                    case "System.Guid":
                                        if (value_ == "")
                                        {
                                            dr[svls[2]] = DBNull.Value;
                                            break;
                                        }

                                        dr[svls[2]] = value_;
                                        break;
                                    case "System.Decimal":
                                        // An empty Decimal box becomes "0", so 0 is stored and not
                                        // null, unlike the Int32 case.
                                        if (value_ == "") value_ = "0";
                                        dr[svls[2]] = Convert.ToDecimal(value_);
                                        break;
                                    case "System.Double":
                                        if (value_ == "") value_ = "0";
                                        dr[svls[2]] = Convert.ToDouble(value_);
                                        break;
                                    case "System.Int32":
                                        if (value_ == "")
                                        {
                                            dr[svls[2]] = DBNull.Value;
                                            break;
                                        }
                                        // Text such as "1.5" throws FormatException here, because
                                        // Convert.ToInt32 parses only whole numbers.
                                        dr[svls[2]] = Convert.ToInt32(value_);
                                        break;
                                    default:
                                        dr[svls[2]] = value_;
                                        break;

                                }
                            }
                            #endregion

                        }
                        catch (Exception e)
                        {
                            // RejectChanges undoes pending edits on every row of the table since
                            // its last AcceptChanges, not only on dr.
                            dr.Table.RejectChanges();
                            RetailMessageBox.ShowError(e.Message);
                            return "-1";
                        }//end try
                    }//end if
                }//end foreach
            }//end while

            #region
            return "1";
            #endregion
        }

		/// <summary>
		/// Returns the control's Caption through reflection. A missing property, a non-string value
		/// or any other failure yields "".
		/// </summary>
		private string GetControlCaption(Control cControl)
		{
			string caption_="";
			try
			{
				caption_=(string)cControl.GetType().InvokeMember("Caption",BindingFlags.GetProperty,null,cControl,null);
			}
			catch
			{}
			return caption_;
		}
		/// <summary>
		/// 清除DataRow的各列值
		/// </summary>
		/// <param name="dr">DataRow</param>
        private void ClearRowValue(DataRow dr)
		{
			// Every column receives an empty string. Only columns that can take "" accept it; a
			// typed column such as Int32 rejects it with an exception that reaches the caller.
			for(int i=0;i<dr.Table.Columns.Count;i++)
			{
				dr[i]="";
			}
		}
		/// <summary>
		/// 确定DataTable指定列的存在性
		/// </summary>
		/// <param name="dt">加载列前的DataTable</param>
		/// <param name="col">列名</param>
		/// <returns>()</returns>
        private bool HasColumn(DataTable dt, string col)
		{
			// The == comparison is ordinal and case-sensitive, unlike
			// DataColumnCollection.Contains, which ignores case.
			for(int i =0;i<dt.Columns.Count;i++)
			{
				if(dt.Columns[i].ColumnName == col)
				{
					return true;
				}
			}
			return false;
		}
        #region 计算合计值
        /// <summary>
        /// 按统计列规则计算主控件的合计值
        /// </summary>
		private bool CalTotalMainControl(DataTable dt, XmlNode el)
		{
			//统计主控件
			if(el == null)
			{
				// A null rule node means there is nothing to total, and it counts as success.
				return true;
			}
			//纵向统计数据

			XmlNodeList list = null;//define node list
			// The rules are the "统计列" siblings under el's parent, so el only locates the rule
			// group. The first rule that throws reports an error and returns false, and controls
			// updated by earlier rules keep their new values.
			list = el.ParentNode.SelectNodes("统计列");
			for (int i = 0; i < list.Count; i ++)
			{
				try
				{
					CalControlTotal(dt,list.Item(i));
				}
				catch(Exception e)
				{
					RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0056 + e.Message);
                    return false;
				}
			}
            return true;
        }

        private void CalTotal(DataTable dt, XmlNode el)
        {
            // Grid totals run only after the XML rules succeed and only when
            // InitFormClass.HasStatControl is set. A grid failure is reported but not passed back.
            if (!CalTotalMainControl(dt, el))
            {
                return;
            }
            if (InitFormClass.HasStatControl)
            {
                try
                {
                    CalGridTotal(dt);
                }
                catch (Exception e)
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0057 + e.Message);
                }
            }
        }
        
        #endregion
        
        #endregion
		#region
		/// <summary>
		/// 某一控件是否已经实现valuecontrols
		/// </summary>
		/// <param name="src">内容控件层</param>
		/// <returns>是则迭代其valuecontrols</returns>
		public static ValueControls GetValueControls(Control src)
		{
			// Looks up a public instance property named OwnValueControls. A control without it, or
			// one whose property returns null, gives null, and every caller in this class treats
			// that as nothing to do.
			PropertyInfo p=src.GetType().GetProperty("OwnValueControls");
			if(p==null)return null;

			ValueControls vcs=(ValueControls)p.GetValue(src,null);
			if(vcs==null) return null;

			// The collection is rewound before it is returned, so a caller's MoveNext loop starts
			// from the beginning.
			vcs.MoveFirst();
			return vcs;
		}

		/// <summary>
		/// Checks paired columns fbitfreeN and fchrfreeN for N from 1 to 10 in each non-deleted
		/// row. A true flag needs non-empty text, or a missing text column, to produce a message; a
		/// false flag clears its text. Returns the first message found, or "" when all rows pass.
		/// Example: a second live row with fbitfree3 true and an empty fchrfree3 yields a message
		/// for row 2.
		/// </summary>
		private string CheckFreeDatas(DataTable tblDetail)
		{
			int iRow = 0;
			string strName;
			string eMessage;
			foreach(DataRow dr in tblDetail.Rows)
			{
                if (dr.RowState != DataRowState.Deleted)
                {
                    // iRow counts only non-deleted rows, so deleted rows do not shift the row
                    // numbers shown to the user.
                    iRow++;
                    for (int i = 1; i <= 10; i++)
                    {
                        if (tblDetail.Columns.IndexOf("fbitfree" + i.ToString()) != -1)
                        {
                            strName = "fbitfree" + i.ToString();
                            // A DBNull flag skips the pair completely and leaves its text as it
                            // is.
                            if (dr[strName] != DBNull.Value)
                            {
                                if (Convert.ToBoolean(dr[strName]))
                                {
                                    if (tblDetail.Columns.IndexOf("fchrfree" + i.ToString()) != -1)
                                    {
                                        strName = "fchrfree" + i.ToString();
                                        string str = dr[strName].ToString();
                                        if (str != null && str.Length > 0)
                                        {
                                            // The text is present, so this continue moves to the
                                            // next N.
                                            continue;
                                        }
                                        else
                                        {
                                            // The message names the item code and item name when
                                            // those columns exist, and falls back to a row-only
                                            // text otherwise.
                                            if (tblDetail.Columns.IndexOf("fchrItemCode") != -1)
                                            {
                                                if (tblDetail.Columns.IndexOf("fchrItemName") != -1)
                                                {
                                                    eMessage = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0058, iRow.ToString(), dr["fchrItemCode"], dr["fchrItemName"]);
                                                } // end fchrItemName
                                                else
                                                {// end fchrItemName
                                                    eMessage = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0059, iRow.ToString(), dr["fchrItemCode"]);
                                                } //end else
                                            } // end fchrItemCode
                                            else
                                            { //end fchrItemCode
                                                eMessage = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0060, iRow.ToString());
                                            }//end else
                                            return eMessage;
                                        }
                                    } // end fchrfree
                                    else
                                    {// end fchrfree
                                        // The flag is set but the table has no matching fchrfreeN
                                        // column, so the row fails with its own message variant.
                                        if (tblDetail.Columns.IndexOf("fchrItemCode") != -1)
                                        {
                                            if (tblDetail.Columns.IndexOf("fchrItemName") != -1)
                                            {
                                                eMessage = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0058, iRow.ToString(), dr["fchrItemCode"], dr["fchrItemName"]);
                                            }// end fchrItemName
                                            else
                                            {//end fchrItemName
                                                eMessage = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0061, iRow.ToString(), dr["fchrItemCode"]);
                                            }// end else
                                        }// end fchrItemCode
                                        else
                                        {//end fchrItemCode
                                            eMessage = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0060, iRow.ToString());
                                        }// end else
                                        return eMessage;
                                    }// end fchrfree
                                }
                                else
                                {
                                    if (tblDetail.Columns.IndexOf("fchrfree" + i.ToString()) != -1)
                                    {
                                        strName = "fchrfree" + i.ToString();
                                        string str = dr[strName].ToString();
                                        if (str != null && str.Length > 0)
                                        {
                                            // Text under an unchecked flag is cleared. This edits
                                            // the row, so an unchanged row becomes Modified.
                                            dr["fchrfree" + i.ToString()] = null;
                                        }
                                    }// end fchrfree
                                }
                            }//end dbnull
                        }// end fbitfree
                    } //end for
                }// end Deleted
			} // end foreach
			return ""; //end tblDetail
		}

		#region
        /// <summary>
        /// 获得网格指定列的合计数
        /// </summary>
        /// <param name="dt"></param>
        /// <param name="dtTotalValue"></param>
		public void GetGridTotalValue(DataTable dt,ref DataTable dtTotalValue)
		{
			// Builds the totals for InitFormClass.MainForm and hands them back through the ref
			// parameter, replacing the caller's table.
			dtTotalValue = GetGridTotalValue(dt,this.InitFormClass.MainForm);
		}
		/// <summary>
		/// 按统计控件生成合计信息表
		/// </summary>
		/// <param name="dt"></param>
		/// <param name="src"></param>
		/// <returns></returns>
        private DataTable GetGridTotalValue(DataTable dt, Form src)
		{
			DataTable dtTotalValue;
			double tvalue;
            // The table is created before the null check, so a form without value controls yields
            // an empty "TotalMessage" table with no columns.
            dtTotalValue = new DataTable("TotalMessage");
			ValueControls vcs=GetValueControls(src); 
			if(vcs == null) return dtTotalValue;
            dtTotalValue.Columns.Add(new DataColumn("Name", System.Type.GetType("System.String"), null, System.Data.MappingType.Element));
            dtTotalValue.Columns.Add(new DataColumn("Caption", System.Type.GetType("System.String"), null, System.Data.MappingType.Element));

            // Value and the four position columns are set on the new row before it is added to the
            // table.
            dtTotalValue.Columns.Add(new DataColumn("Value", System.Type.GetType("System.Double")) { ReadOnly = true });
            dtTotalValue.Columns.Add(new DataColumn("Left", System.Type.GetType("System.Double")) { ReadOnly = true });
            dtTotalValue.Columns.Add(new DataColumn("Width", System.Type.GetType("System.Double")) { ReadOnly = true });
            dtTotalValue.Columns.Add(new DataColumn("Height", System.Type.GetType("System.Double")) { ReadOnly = true });
            dtTotalValue.Columns.Add(new DataColumn("Top", System.Type.GetType("System.Double")) { ReadOnly = true });

			while (vcs.MoveNext())
			{
                Control sc = vcs.CurrentControl;
                // A control Tag must be a string such as "Cal:Qty"; a non-string Tag fails the
                // cast. Only the "Cal" prefix produces a row.
                if (sc.Tag != null && sc.Name != "")
                {
					string vl_str = (string)sc.Tag;
					string[] vls= vl_str.Split(':');
					string ControlTag = (string)vls.GetValue(1);
					switch((string)vls.GetValue(0))
					{
						case "Cal"://统计一个字段形成控件的值
							tvalue = 0;
							string namestr = vls.GetValue(1).ToString();
                            // Sums the non-deleted rows whose cell text is non-empty and numeric
                            // by Tools.IsNumeric. Example: "2", "", "3.5" and a deleted "10" give
                            // 5.5.
                            foreach (DataRow dr in dt.Rows)
							{
                                if (dr.RowState != DataRowState.Deleted)
                                {
                                    // If the named column is missing, the indexer throws and the
                                    // exception leaves this method.
                                    string str = dr[(string)vls.GetValue(1)].ToString();
                                    if (str != "" && Tools.IsNumeric(str))
                                    {
                                        tvalue += Tools.GetDblColumnValue(dr[(string)vls.GetValue(1)]);
                                    }
                                }
                            }
                            DataRow newdr = dtTotalValue.NewRow();
                            newdr["Name"] = sc.Name;
                            // Caption and the four position values are read through reflection, so
                            // a tagged control must expose all of them.
                            newdr["Caption"] = sc.GetType().InvokeMember("Caption", BindingFlags.GetProperty, null, sc, null).ToString();

                            newdr["Left"] = Tools.GetDblColumnValue(sc.GetType().InvokeMember("Left", BindingFlags.GetProperty, null, sc, null));
                            newdr["Width"] = Tools.GetDblColumnValue(sc.GetType().InvokeMember("Width", BindingFlags.GetProperty, null, sc, null));
                            newdr["Height"] = Tools.GetDblColumnValue(sc.GetType().InvokeMember("Height", BindingFlags.GetProperty, null, sc, null));
                            newdr["Top"] = Tools.GetDblColumnValue(sc.GetType().InvokeMember("Top", BindingFlags.GetProperty, null, sc, null));
                            newdr["Value"] = tvalue;
                            dtTotalValue.Rows.Add(newdr);
							break;
					}
                }
			}
			return dtTotalValue;
		}
		#endregion region

		#region 合计处理

		/// <summary>
		/// 明细网格数据合计
		/// </summary>
		/// <param name="dt">明细数据</param>
		/// <returns></returns>
		public void CalGridTotal(DataTable dt)
		{
			// Writes totals onto InitFormClass.MainForm; CalTotal calls this after the XML rules.
			CalGridTotal(dt,this.InitFormClass.MainForm);
		}
		private void CalGridTotal(DataTable dt, Form src)
		{
			ValueControls vcs=GetValueControls(src); 
			if(vcs == null) return;
			while (vcs.MoveNext())
			{
				Control sc = vcs.CurrentControl;
				if (sc.Tag != null && sc.Name != "")
				{
					string vl_str = (string)sc.Tag;
					string[] vls= vl_str.Split(':');
					string ControlTag = (string)vls.GetValue(1);
					
					switch((string)vls.GetValue(0))
					{
						case "Cal"://统计一个字段形成控件的值
							double tvalue = 0;
							string namestr = vls.GetValue(1).ToString();
							foreach(DataRow dr in dt.Rows)
							{
                                if (dr.RowState != DataRowState.Deleted)
                                {
                                    string str = dr[(string)vls.GetValue(1)].ToString();
                                    if (str != "" && Tools.IsNumeric(str))
                                    {
                                        tvalue += Convert.ToDouble(dr[(string)vls.GetValue(1)]);
                                    }
                                }
							}
							
							// ToString follows the current culture, so 5.5 may be written as "5.5"
							// or "5,5".
							SetControlProperty(sc, "ControlValue", tvalue.ToString());
							break;
					}
				}
			}
		}
		//根据规则统计与计算合计
		private void CalControlTotal(DataTable dt,XmlNode no)
		{
			// Both attributes are required; a missing one throws, and CalTotalMainControl reports
			// it.
			string control=no.Attributes["控件"].Value;
			string gridcol=no.Attributes["统计网格列"].Value;
            // Only the top-level controls of MainForm are searched, so a control nested inside a
            // container is never matched.
            foreach (Control sc in InitFormClass.MainForm.Controls)
            {
            if (sc.Name == control)
            {
                double tvalue = 0;
                    foreach (DataRow dr in dt.Rows)
                {
                        // Every row is summed with no deleted or empty check, so a deleted row or
                        // a blank cell throws and the caller reports it.
                        tvalue += Convert.ToDouble(dr[gridcol].ToString());
                }
                    SetControlProperty(sc, "ControlValue", tvalue.ToString());
                }
            }
            
        }
				
		#endregion
        #endregion



		#region 公共方法
        /// <summary>
        /// Scans from the last row backwards and returns the first row that is neither Deleted nor
        /// Added, so new rows are skipped. Returns null when there is none.
        /// </summary>
        public DataRow ListRows(DataTable dt)
        {
            DataRow dr = null;
            for (int i = dt.Rows.Count - 1; i >= 0; i--)
            {
                dr = dt.Rows[i];
                if (dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Added)
                {
                    return dr;
                }
            }
            return null;
        }
        /// <summary>
        /// Returns the row at a zero-based position counted over non-deleted rows. Example: for
        /// rows A, deleted B and C, index 1 gives C, because B does not advance newindex. A
        /// negative index returns the first live row.
        /// </summary>
        public DataRow DetailRowsindex(DataTable dt,int index)
        {
            int newindex = 0;
            foreach (DataRow dr in dt.Rows)
            {
                if (newindex >= index && dr.RowState != DataRowState.Deleted)
                {
                    return dr;
                }
                else
                {
                    if (dr.RowState != DataRowState.Deleted)
                    {
                    newindex++;
                }
                }
            }
            return null;
        }

        /// <summary>
        /// Picks the row at a zero-based position among non-deleted rows, the same way
        /// DetailRowsindex does. An index past the end leaves the controls untouched.
        /// </summary>
        public void FillDetailControl(DataTable dt, ColumnsCollection columns,int index)
        {
            DataRow dr = null;
            int j = 0;
            foreach (DataRow thisDr in dt.Rows)
            {
                if (thisDr.RowState != DataRowState.Deleted)
                {
                    if (j == index)
                    {
                        dr = thisDr;
                        break;
                    }
                    j++;
                }
            }
            #region
            //增加相应的验证控制
            if (dr == null)
                return;
            #endregion
            // Uses only the first two Tag parts, as control and property. The cell is read by the
            // column Key, not by the third Tag part that SetRowValue writes to.
            foreach (UltraGridColumn thiscol in columns)
            {
                try
                {
                    PropertyInfo property = thiscol.GetType().GetProperty("Tag");
                    if (property.GetValue(thiscol, null) == null) continue;
                    string vl = property.GetValue(thiscol, null).ToString();
                    string[] vls = vl.Split(':');
                    string name_ = vls[0];
                    string property_ = vls[1];
                    // Any failure for one column, such as a missing control or property, is
                    // swallowed, and the loop moves on to the next column.
                    Control cObject = FindControl(name_, this.srcForm);
                    if (dt.Columns.Contains(thiscol.Key))
                    {
                        string str = dr[thiscol.Key].ToString();
                        SetControlProperty(cObject, property_, str);
                    }
                }
                catch (Exception)
                {
                }
            }
            // HasChanged is set to false outside the try, so a form without a settable HasChanged
            // throws to the caller. The form reads as unchanged after the fill.
            srcForm.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, srcForm, new Object[] { false });
        }
        #endregion
        #region 查询数据
        //根据根查询条件
        private void QueryData(DataSet ds)
        {
            #region
            // Each column of the first table names a control. The value from its first row goes
            // into that control's ControlValue, so an empty table throws at Rows[0].
            for (int i = 0; i < ds.Tables[0].Columns.Count; i++)
            {
                Control control = FindControl(ds.Tables[0].Columns[i].ColumnName);
                if (control != null)
                {
                    DataRow dr = ds.Tables[0].Rows[0];
                    SetControlProperty(control, "ControlValue", dr[control.Name]);
                }
            }
            // A second table, when present, becomes the DataSource of the detail grid.
            if (ds.Tables.Count > 1 && this.InitFormClass.DGrid != null)
            {
                ExUltraGrid SourceGrid = this.InitFormClass.DGrid;//define source grid
                SourceGrid.DataSource = ds.Tables[1];//bind source grid
            }
            #endregion
        }
        #endregion
        #region 输出区/选择区数据到主界面
        public void ExportDetails(XmlElement no, Control src)
        {
            //no中记录一组填充主界面或明细界面的规则。。
            //src记录从哪个对象调用
            //  窗体的对象同 new CommForm.Init(...)...中的窗体
            if (srcForm == null) return;
            // Equals on the exact type means a subclass of frmList is rejected.
            if (!srcForm.GetType().Equals(typeof(frmList))) return;
            frmList selectionWindow = srcForm as frmList;//define list form
            if (selectionWindow == null || selectionWindow.FormEngine == null || selectionWindow.FormEngine.sourceForm == null)
            {
                return;
            }
            // The list form's ListRefInitXML may carry rules that fill the main form before rows
            // are imported.
            XmlElement xeRoot = selectionWindow.ListRefInitXML; //select node
            frmMain oMain = selectionWindow.SourceForm as frmMain;//define source form
            if (oMain == null) return;
            if (oMain.FormEngine == null || oMain.FormEngine.DGrid == null) return;
            
            ExUltraGrid osourcegrid = new ExUltraGrid();//define source grid
            ExUltraGrid oDestGrid = new ExUltraGrid();//define target grid
            // The list grid must be an ExPageGrid, because the cast throws for any other grid
            // type.
            osourcegrid = ((ExPageGrid)selectionWindow.FormEngine.ListGrid).DBGrid;//bind source grid
            oDestGrid = oMain.FormEngine.DGrid;
			if( osourcegrid == null)return;
            if(osourcegrid.DataSource == null) return;
            DataSet ds = null;//define a new dataset
            DataTable dt = null;//define data tab
            // In multi-select mode only SelectedDatas is imported. Otherwise the whole data source
            // is used: the first table of a DataSet or a DataTable. Any other source leaves dt
            // null and leads to the warning below.
            if (((ExPageGrid)selectionWindow.FormEngine.ListGrid).IsMultiSelect)
            {
                dt = ((ExPageGrid)selectionWindow.FormEngine.ListGrid).SelectedDatas;
            }
            else
            {
                //获取当前选中的列表数据！
                if (osourcegrid.DataSource.GetType().Equals(typeof(DataSet)))
                {
                    ds = osourcegrid.DataSource as DataSet;//convert dataset to datatable
                    if (ds.Tables.Count > 0) dt = ds.Tables[0];//if dataset tables quantity > 0then assignment to data table
                }
                else if (osourcegrid.DataSource.GetType().Equals(typeof(DataTable)))
                {
                    dt = osourcegrid.DataSource as DataTable; //assignment to data table 
                }
            }
            if (dt == null || dt.Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0062);
                return;
            }
            // Stops the import when a selected row repeats a promotion batch that an unselected
            // row also carries.
            if(!ValidateRetailForPromotion(dt))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0063);
                return;
            }

			#region 增加对于明细网格上面为空白行的判断
			// Blank rows in the destination grid are filtered before new rows arrive.
			FilterEmptyRows(oDestGrid);
			#endregion
            #region 如果有关联单据号，传递或存储该单据号
            if (xeRoot != null)
            {
                // Any failed fill or condition aborts the import, but controls filled before the
                // failure keep their values.
                if (!FillMainFromList(xeRoot, dt, oMain, oDestGrid, src)) return;
            }
            #endregion
            #region
            // The list grid's current row index is used only by the voucher import.
            int rownum = osourcegrid.CurrentRowIndex;
            bool IsVouch=false;
            bool IsForRefStocks = false;
            String cDataSource=null;
            String cFilter = Tools.GetStringAttribute(no,"Filter");
            // The DataType element name is matched case-sensitively and its Value in upper case.
            // DATASOURCELINK is matched in upper case, and if several appear, the last one wins.
            foreach (XmlNode DataTypeObj in no.ChildNodes)
            {
                if (DataTypeObj.Name.Equals("DataType"))
                {
                    String cDataType = Tools.GetStringAttribute((System.Xml.XmlElement)DataTypeObj, "Value").ToUpper() ; 
                    if (cDataType.Equals("VOUCH"))
                    {
                        IsVouch=true;
                    }
                    //如果为虚仓关系引用入库单
                    if (cDataType.Equals("VOUCHFORREFSTOCKS"))
                    {
                        IsForRefStocks = true;
                    }
                }

                if (DataTypeObj.Name.ToUpper().Equals("DATASOURCELINK"))
                {
                    cDataSource = Tools.GetStringAttribute((System.Xml.XmlElement)DataTypeObj, "Value").Trim() ;
                }
            }

            // VOUCHFORREFSTOCKS takes precedence over VOUCH when both are present. With neither,
            // the plain two-argument import runs.
            if (IsForRefStocks)
            {
                ImportDataRowForRefStocks(oDestGrid, dt);
            }
            else if (IsVouch)
            {
                ImportDataRow(oDestGrid, dt, cDataSource, rownum, cFilter, oMain); //add to grid
            }
            else
            {
                ImportDataRow(oDestGrid, dt); //add to grid
                }
            #endregion
            
            // The list window is closed only when the rule's IsCloseCurrentForm attribute is true.
            bool bIsCloseCurrentForm= Tools.GetBoolAttribute(no,"IsCloseCurrentForm");
			if( bIsCloseCurrentForm )
			{
                CloseCurrentForm(no, src); //close dialog
			}//end if
        }
        #region
        //验证面销商品是否可以增加;返回False为不可增加,返回True为可以增加
        private bool ValidateRetailForPromotion(DataTable dtTable)
        {
           //已选行
            String harken = ApplicationConstraints.SelectColumnName;
            // The check applies only when the table has both the fchrPromotionID column and the
            // select column named by ApplicationConstraints.SelectColumnName.
            if (dtTable.Columns.IndexOf("fchrPromotionID") != -1 && dtTable.Columns.IndexOf(harken) != -1)
            {
                // Finds rows that carry a promotion ID and are not selected, counting a null
                // select value as 0.
                String cSelect = "fchrPromotionID IS NOT NULL AND ISNULL(" + harken + ",0)=0";
                DataRow[] baseRow = dtTable.Select(cSelect);
                if (baseRow.Length==0) return true;
                //如果有新增的面销商品 ....
                foreach (DataRow dr in baseRow)
                {
                    string retail = Tools.GetStringColumnValue(dr["fchrPromotionID"]);//取面销批次				
                    // Quotes are doubled to keep the filter literal valid. Example: an unselected
                    // P1 row plus a selected P1 row returns false; a selected P1 row alone gives
                    // an empty baseRow and returns true.
                    cSelect = "fchrPromotionID = '" + retail.Replace("'", "''") + "' AND " + harken + "=1";
                    if (dtTable.Select(cSelect).Length>0) //虚拟新增的面销商品已经存在有效的.
                       return false;
                }  
            }//面销过程
            return true;
        }
        #endregion

        private bool FillMainFromList(XmlElement Root, DataTable From, frmMain oMain, ExUltraGrid oSourceGrid, Control srcControl)
        {
            #region
            // Runs child elements in document order and stops at the first failure. Each child is
            // cast to XmlElement, so a comment or text node throws. Element names other than the
            // two handled ones are ignored.
            foreach (XmlElement nd in Root.ChildNodes)
            {
                switch (nd.Name)
                {
                    case "填充主表":
                        if (!FillControlValueFromListItem(nd, From, oMain, oSourceGrid)) return false;
                        break;
                    case "判断父值":
                        // A negative result from CalCondition stops the fill.
                        if (CalCondition(nd, oMain, srcControl) < 0) return false;
                        break;
                    default:
                        break;
                }
            }
            return true;
        }
            #endregion
        
        //根据配置，将源数据表数据赋值给当前对象对应的格子
        private bool FillControlValueFromListItem(XmlElement nd, DataTable From,frmMain oMain, ExUltraGrid oSourceGrid)
        {
            PropertyInfo oProp=null;
            string idColName = nd.GetAttribute("RefCol");	//待引用单据的关联字段名
            string CtrlName = nd.GetAttribute("DestControl");				//拟填充的控件名
            string CtrlPropName = Tools.GetStringAttribute(nd, "DestControlProperty");	//拟填充控件的属性名

			// The property defaults to ControlValue when DestControlProperty is empty.
			if(CtrlPropName=="") CtrlPropName = "ControlValue";

			// When "判断存在" is 1, the fill is refused if any row of the destination grid already
			// holds a non-empty RefCol value, and the configured Msg is shown.
			int bIdColCheck = Tools.GetIntAttribute( nd, "判断存在");	//是否需要提醒

            Control oCtrl = FindControl(CtrlName, oMain);	//拟填充的控件
            if(oCtrl==null)
            {
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0064, CtrlName));
                return false;
            }
            // The control and the property are both checked before anything is written, so a
            // configuration error leaves the control unchanged.
            oProp=GetPropertyInfo(oCtrl,CtrlPropName);
            if(oProp==null)
            {
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0065, CtrlName, CtrlPropName));
                return false;
            }
            string Msg = Tools.GetStringAttribute(nd, "Msg");
            if(bIdColCheck==1 && ExistsRefColValue(idColName,oSourceGrid))
            {
                RetailMessageBox.ShowError(Msg);
                return false;
            }

            try
            {
                // Only the first row of From is used, even when several rows were selected. A
                // missing column lands in the catch.
                SetControlProperty(oCtrl,CtrlPropName,From.Rows[0][idColName]);
                return true;
            }
            catch
            {
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0066,CtrlName));
                return false;
            }
        }
        /// <summary>
        /// Finds the grid's table: the first table of a DataSet, or a DataTable directly. Returns
        /// true as soon as one row has a non-empty value in idColName.
        /// </summary>
        private bool ExistsRefColValue(string idColName, ExUltraGrid oSourceGrid)
        {
            DataSet ds=null;
            DataTable dt=null;
            if(oSourceGrid.DataSource.GetType().Equals(typeof(DataSet)))
            {
                ds=oSourceGrid.DataSource as DataSet;
                if(ds.Tables.Count>0) dt=ds.Tables[0];
            }
            else if(oSourceGrid.DataSource.GetType().Equals(typeof(DataTable)))
            {
                dt=oSourceGrid.DataSource as DataTable;
            }
            foreach(DataRow dr in dt.Rows)
            {
                if(GetStringColumnValue(dr[idColName])!="") return true;
            }
            return false;
        }
        /// <summary>
        /// Returns the table named ApplicationConstraints.DetailTableName from a DataSet source, a
        /// DataTable source as it is, or null for a missing grid, a missing source, an absent table
        /// or any other source type.
        /// </summary>
        public DataTable GetDetailTableFromGrid(ExUltraGrid grid)
        {
            DataSet ds = null;
            DataTable dt = null;
            if (grid == null || grid.DataSource == null) return null;
            if (grid.DataSource.GetType().Equals(typeof(DataSet)))
            {
                ds = grid.DataSource as DataSet;
                if (ds.Tables.Contains(ApplicationConstraints.DetailTableName))
                {
                    dt = ds.Tables[ApplicationConstraints.DetailTableName];
                }
            }
            else if (grid.DataSource.GetType().Equals(typeof(DataTable)))
            {
                dt = grid.DataSource as DataTable;
            }
            return dt;
        }
        /// <summary>
        /// Binding follows the grid's current source type; for any other type nothing is changed.
        /// </summary>
        private void SetDetailTableToGrid(ExUltraGrid grid, DataTable dtDetail)
        {
            if(grid.DataSource is DataSet)
            {
                // dtDetail is added to a new DataSet, and DataSet.Tables.Add throws when the table
                // already belongs to another DataSet. The bind names
                // ApplicationConstraints.DetailTableName, so the table is expected to carry that
                // name.
                DataSet ds=new DataSet();
                ds.Tables.Add(dtDetail);
                ExUltraGrid g = grid;
                if (g != null)
                    g.DataBind(ds, ApplicationConstraints.DetailTableName);
            }
            else if (grid.DataSource is DataTable)
            {
                grid.DataSource = dtDetail;
            }
        }
        #endregion


    }
}

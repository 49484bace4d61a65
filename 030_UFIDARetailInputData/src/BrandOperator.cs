/*
 * Handles form events for a rival-brand performance bill (竞争品牌业绩单) and its detail rows. It saves
 * new bills, updates existing ones, checks export state and keeps a single-row detail editor in
 * step with the detail grid. A new bill goes through InsertToBrand and SaveBrandResultInfo, which
 * write one RivalBrandResult header and one RivalBrandResultDetail row per live grid row. An edit
 * goes through UpdateOperator, which updates the header and then deletes and reinserts all detail
 * rows through SaveBrandResultDetailInfo. Both save paths share the sqlconnection and _tran
 * fields, so ConectoinOpen must run before any statement that uses _tran and ConectoinClose runs
 * last. A true Tag on the ok88 button lets a programmatic New click pass the row-move checks.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
	/// <summary>
	/// BrandOperator 的摘要说明。
	/// 竞争品牌业绩单以及其亲属表相应操作
	/// </summary>
	public class BrandOperator
	{
		/// <summary>
		/// Created lazily by ConectoinOpen and kept across saves; ConectoinClose only closes it, so
		/// a later ConectoinOpen reopens the same object.
		/// </summary>
		private System.Data.SqlClient.SqlConnection sqlconnection;
        /// <summary>
        /// Set by each ConectoinOpen call and committed or rolled back by the save methods, so it
        /// must come from ConectoinOpen before any of them touch it.
        /// </summary>
        private IDbTransaction _tran; 

        //打开连接
        public void ConectoinOpen()
        {
            // Opens the shared connection if needed and begins a new transaction on it. Any
            // failure here is only logged, so _tran keeps whatever it held before and the caller
            // carries on.
            try
            {
                // The connection is built once from SysPara.ConnectionString and reused on every
                // later call.
                if(sqlconnection == null)
                {
                    sqlconnection = new System.Data.SqlClient.SqlConnection(SysPara.ConnectionString);

                }

                // Only a Closed connection is opened; a transaction is begun on every call either
                // way.
                if (sqlconnection.State == ConnectionState.Closed)
                    SqlAccess.Open(sqlconnection);

                _tran = SqlAccess.BeginTransaction(sqlconnection);
            }
            catch(Exception error)
            {
                Logger.WriteLine(error.Message);
                
            }
            
        }
        
        //关闭连接
        public void ConectoinClose()
        {
            // Closes the shared connection only when it is Open; the object and _tran stay in
            // their fields, so the next ConectoinOpen reopens it.
            if(sqlconnection != null)
            {
                if(sqlconnection.State == ConnectionState.Open)
                    SqlAccess.Close(sqlconnection);
            }
        }

        //转义SQL字符串中的单引号
        private static string EscapeSqlValue(object value)
        {
            // Doubles every single quote so the value stays inside one quoted SQL literal, e.g.
            // O'Neil becomes O''Neil. Convert.ToString turns a null object into an empty string.
            return Convert.ToString(value).Replace("'", "''");
        }
   
        /// <summary>
        /// Regular save of a new bill: flag 0 selects the regular numbering rule and is stored as
        /// fbitTempSave = 0.
        /// </summary>
        public void SaveMain(object sender, ExternalMethodCallArgs args)
        {
            InsertToBrand(sender, args, 0); //0:保存
        }


        /// <summary>
        /// Temporary save: flag 1 makes SaveBrandResultInfo number the bill with the 暂存 rule and
        /// store fbitTempSave = 1.
        /// </summary>
        public void SaveTempMain(object sender, ExternalMethodCallArgs args)
        {
            InsertToBrand(sender, args, 1); //1:暂存
        }

        /// <summary>
        /// Widens the allowed range of the flotMoney column in the detail grid's first band so
        /// negative amounts can be entered. Any failure, such as a missing grid or column, is
        /// swallowed so form start-up continues.
        /// </summary>
        public void ItemDetailInitialized(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Form objForm = sender as Form;
                ExUltraGrid objExUltraGridMaster = HandleEventHelper.FindControl("DataGrid383", objForm) as ExUltraGrid;
                objExUltraGridMaster.DisplayLayout.Bands[0].Columns["flotMoney"].MinValue = -999999999999999;
                objExUltraGridMaster.DisplayLayout.Bands[0].Columns["flotMoney"].MaxValue = 999999999999;
            }
            catch { }
        }

        /// <summary>
        /// 是否是单选
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool IsSingleSelectValue(object sender, ExternalMethodCallArgs args)
        {
            // Defaults to single selection; only a comma in the brand value flips the result. For
            // example, 'A,B' splits into 2 parts and returns false, while 'A' returns true.
            bool isSingle = true;
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
            // The lookup sits outside the try, but the control is first used inside it, so a
            // missing 品牌名称 control ends in the catch and returns true.
            RefControl objRefControl = HandleEventHelper.FindControl("品牌名称", frm) as RefControl;
            try
            {
                // Re-enables the brand text box every time this check runs, before its value is
                // read.
                objRefControl.TextBox.Enabled = true;

                string strName = objRefControl.ControlValue;

                if (strName.Split(",".ToCharArray()).Length > 1)//品牌名展示字符串为'yszd003,yszd'形式的
                {

                    isSingle = false;


                }
            }
            catch
            {
                isSingle = true;
            }
            return isSingle;
        }
      
        //插入品牌
        public bool InsertToBrand(object sender, ExternalMethodCallArgs args, int fbitTempSave)
        {
            // Reads the detail grid and the bill date from the sender's form and passes them to
            // SaveBrandResultInfo. It returns false, without touching the database, when the grid
            // has no data.
            bool bSaveResult =false;
           
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
            ExUltraGrid objExUltraGrid = HandleEventHelper.FindControl("DataGrid383", frm) as ExUltraGrid;
            ExDatePicker objExDatePicker = HandleEventHelper.FindControl("fdtmDate", frm) as ExDatePicker;
            // The date is taken as the picker's text and later quoted into the insert after
            // escaping.
            string strDtmDate = objExDatePicker.ControlValue;

            //取得gird的值
            DataSet objDsDetail = (DataSet)objExUltraGrid.DataSource;

            // Emptiness is tested on table 0, while SaveBrandResultInfo writes the rows of the
            // table named DTDetail.
            if (objDsDetail == null || objDsDetail.Tables[0].Rows.Count == 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0014);
                return bSaveResult;
            }

            bSaveResult = SaveBrandResultInfo(fbitTempSave, strDtmDate, objDsDetail);

            return bSaveResult;

        }

        /// <summary>
        /// Empties the detail grid's data set after the clear has been confirmed elsewhere; nothing
        /// happens when there is no data or no row.
        /// </summary>
        public void ClearClick(object sender, ExternalMethodCallArgs args)
        {
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
            ExUltraGrid objExUltraGrid = HandleEventHelper.FindControl("DataGrid383", frm) as ExUltraGrid;
           
            DataSet objDsDetail = (DataSet)objExUltraGrid.DataSource;

            //如果没有数据行则不执行清除
            if (objDsDetail == null || objDsDetail.Tables[0].Rows.Count == 0)
            {
                return;
            }
            // DataSet.Clear removes the rows of every table in the set, not only the detail table.
            objDsDetail.Clear();
        }

        /// <summary>
        /// Writes one new bill: a header row plus one detail row per live DTDetail row, committing
        /// only when every detail insert succeeded. Returns true on success; on failure it rolls
        /// back, logs the error and keeps the grid data.
        /// </summary>
        private bool SaveBrandResultInfo(int fbitTempSave, string strDtmDate, DataSet objDsDetail)
        {
            bool bSaveResult = false;

            string strSql = "";
            string strBrandResultCode;
            string strstrBrandResultCode = "";
            // The numbering rule is picked by bill type name; the ref string passed in is not read
            // here afterwards.
            strBrandResultCode = ReceiptNoRule.SetNewReceiptNo("竞争品牌业绩单", System.DateTime.Now, ref strstrBrandResultCode);//""为BillPrefix
            //如果是暂存的话，那么编号要和非暂存的区分开来，所以使用新的编号规则
            if (fbitTempSave == 1)
            {
                // A temporary save replaces the code with one from the 暂存 rule, so temporary and
                // regular bills are numbered by different rules.
                strBrandResultCode = ReceiptNoRule.SetNewReceiptNo("暂存竞争品牌业绩单", System.DateTime.Now, ref strstrBrandResultCode);//""为BillPrefix
            }

            // The header key is generated here, and every detail row inserted below refers to it.
            Guid brandResultId = Guid.NewGuid();
            
            //保存竞争品牌业绩单
            StringBuilder strBuilder=new StringBuilder();
            strBuilder.Append(" insert into dbo.RivalBrandResult(fchrRivalBrandResultID,fchrRivalBrandResultCode,fbitTempSave,fbitExport,fdtmDate,fchrMaker) values ");
            // Placeholders: {0} id, {1} code, {2} temp flag as an unquoted number, {3} date, {4}
            // maker. fbitExport always starts at 0.
            strBuilder.Append("(CAST('{0}'  as uniqueidentifier),'{1}',{2},0,'{3}','{4}')");
            strSql = string.Format(strBuilder.ToString(),brandResultId.ToString(), EscapeSqlValue(strBrandResultCode), fbitTempSave, EscapeSqlValue(strDtmDate), EscapeSqlValue(Tools.GetStringSysPara("操作员名称")));
            
            //保存竞争品牌业绩单分录表 16
            StringBuilder sB = new StringBuilder();
            sB.Append(" insert into RivalBrandResultDetail(fchrRivalBrandResultDetailID,fchrRivalBrandResultID,fchrRivalBrandID,flotMoney,ftinOrder)");
            // {3} money goes in as a quoted literal for SQL Server to convert; {4} is the display
            // order starting at 1.
            sB.Append(" values (CAST('{0}'  as uniqueidentifier),CAST('{1}'  as uniqueidentifier),CAST('{2}'  as uniqueidentifier),'{3}',{4}) ");

            string brandResultDetailId="";
            string strDetailSql = "";
            string strMoney = "";

            if (objDsDetail != null)
            {
                try
                {
                    // Must come before any _tran use: it opens the shared connection and begins
                    // the transaction that the detail inserts, commit and rollback below depend
                    // on.
                    ConectoinOpen();
                    // The header goes through the connection-string overload of ExecuteNonQuery,
                    // while the detail rows below go through _tran.
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                    // Order counter that advances once per live row, e.g. rows live, deleted, live
                    // get orders 1 and 2.
                    int i = 1;
                    foreach (DataRow dr in objDsDetail.Tables["DTDetail"].Rows)
                    {
                        //dataSet中删除的行无记录
                        if (dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached)
                        {
                            if (dr["fchrRivalBrandID"] != null)//存在品牌名称
                            {
                                // Missing or empty money is stored as 0, so the '{3}' literal is
                                // never empty.
                                if (dr["flotMoney"] == null || dr["flotMoney"].ToString() == "")
                                {
                                    strMoney = "0";
                                }
                                else
                                {
                                    strMoney = dr["flotMoney"].ToString();
                                }
                                brandResultDetailId = Guid.NewGuid().ToString();
                                strDetailSql = string.Format(sB.ToString(),brandResultDetailId, brandResultId, EscapeSqlValue(dr["fchrRivalBrandID"]), EscapeSqlValue(strMoney), i);
                                SqlAccess.ExecuteNonQuery(_tran, CommandType.Text, strDetailSql);
                            }
                            i++;
                        }
                    }
                    bSaveResult = true;
                    
                    // Commit runs only after the loop finished without an exception; the grid data
                    // is then cleared so the form is ready for the next bill.
                    _tran.Commit();
                    RetailMessageBox.ShowInformation(UFIDA_Retail_InputData.RES_STR_INFO_0016);
                    objDsDetail.Clear();

                }
                catch (Exception err)
                {
                    // Any failure after ConectoinOpen rolls back _tran, logs the message and shows
                    // 0017. The grid data is left in place, so the user can retry.
                    _tran.Rollback();
                    Logger.WriteLine(err.Message);
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0017);
                }
            }
            // Runs on success, on failure and when the data set is null, returning the shared
            // connection to Closed.
            ConectoinClose();
            return bSaveResult;
        }

        public bool JudgeClearBill(object sender, ExternalMethodCallArgs args)
        {
            // Only an explicit No cancels; any other answer lets the clear go ahead.
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0018) == DialogResult.No)
            {
                return false;
            }

            return true;
        }

        //判断输入项是否为多选
        public bool IsMultiSelectValue(object sender, ExternalMethodCallArgs args)
        {
            // Mirrors IsSingleSelectValue with the opposite default. Here the lookup is inside the
            // try, so a missing control or an empty value gives false, and the text box state is
            // not changed.
            bool isMulti = false;
            try
            {
                Control senderControl = sender as Control;
                Form frm = senderControl.FindForm();
                IValueControl objList = HandleEventHelper.FindControl("品牌名称", frm) as IValueControl;
                string strName = objList.ControlValue;
                if (strName.Split(",".ToCharArray()).Length > 1)
                {
                    isMulti = true;
                }
            }
            catch
            {
                isMulti = false;
            }
            return isMulti;

        }

        /// <summary>
        /// 检查竞品表是否已经有fchrRivalBrandID为指定值得行
        /// </summary>
        /// <param name="dt">竞品表</param>
        /// <param name="fchrRivalBrandID">竞争品牌ID</param>
        /// <returns></returns>
        public bool HaveRow(DataTable dt, object fchrRivalBrandID)
        {
            // A null id never matches. Otherwise a DataTable.Select filter such as
            // fchrRivalBrandID='abc' is built, and true means at least one row matched. Select's
            // default row-state filter does not return deleted rows.
            bool results = false;
            if (fchrRivalBrandID != null)
            {
                string strfchrRivalBrandID = fchrRivalBrandID.ToString();
                string selStr = "fchrRivalBrandID='" + fchrRivalBrandID + "'";
                DataRow[] rows = dt.Select(selStr);
                if (rows != null && rows.Length > 0)
                {
                    results = true;

                }
            }
            return results;
        }

        //双击竞品明细修改:控件为：l_dgrid_editDetail_FRMITxfscale
        public void EditDetail(object sender, ExternalMethodCallArgs args)
        {
            Control senderControl = sender as Control;
            HandleEvent objHandleEvent = args.HandleEvent;
            // Delegates the edit entirely to the shared HandleEvent.EditDetail, passing the
            // event's configuration node and the sender.
            objHandleEvent.EditDetail((XmlElement)args.ConfigNode, senderControl);
            Form frm = senderControl.FindForm();
        }

        //业绩单上移下移事件,修改方法改变界面数据与dataset中数据不符后的情况
        //原方案采用修改dataset,界面显示与dataset不符后的措施是重新查询,故采用的是每行单击只回滚单击行不符的情况
        public void OutBillMoveUpdateInfo(object sender, ExternalMethodCallArgs args)
        {

            // Checks whether the single-row editor differs from the current DataTable row. If it
            // does and the user confirms, the editor controls are overwritten from that row. Forms
            // titled RES_STR_INFO_0170 are left untouched.
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
          //如果是竟品视图，直接返回
            if (!frm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                Control cmdcontrol = HandleEventHelper.FindControl("ok88", frm);
                CommandButton okCommand = null;
                if (cmdcontrol != null)
                {
                    okCommand = cmdcontrol as CommandButton;
                    // A true Tag is set by DeleteDetailItem just before it clicks New, so that
                    // programmatic move skips the comparison. This method leaves the Tag set;
                    // IsNoOutBillMoveUpdate resets it.
                    if (okCommand.Tag != null && Tools.GetBoolColumnValue(okCommand.Tag))
                    {
                        return;
                    }
                }

                //如果要进行业绩单据的上下移的话，就需要判断是否修改了数据,
                //如果没有发生过修改，就允许移动；如果发生过修改，那么提示是否保
                //存修改，如果是，就保存数据并移动，否则就还原数据，不保存
                bool hasBeenChanged = false;//是否发生过改变

                DataTable dataTable = args.HandleEvent.GetDetailTable();
                ExNumbericText flotMoney = HandleEventHelper.FindControl("flotMoney", frm) as ExNumbericText;

                int currentRow = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                // The grid index counts only live rows, so it is mapped to a DataTable index
                // before dataTable.Rows is read.
                int rowIndex = GetCurrentTableRowIndex(dataTable, currentRow);

                // Both sides go through Tools.GetDblColumnValue, so the money is compared as
                // numbers rather than as text.
                double tableProductQty = Tools.GetDblColumnValue(dataTable.Rows[rowIndex]["flotMoney"]);
                double formProductQty = Tools.GetDblColumnValue(flotMoney.ControlValue);

                //判断数量是否发生变化
                if (tableProductQty != formProductQty)
                {
                    hasBeenChanged = true;
                }

                ExLabel fchrMachNameLabel = (HandleEventHelper.FindControl("品牌编码", frm) as ExLabel);
                RefControl fchrMachItemName = (HandleEventHelper.FindControl("品牌名称", frm) as RefControl);
                ExTextBox fchrMachID = (HandleEventHelper.FindControl("品牌ID", frm) as ExTextBox);

                string fchrMachItemCode = Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fchrRivalBrandCode"]);
                string strMachItemName = Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fchrRivalBrandName"]);
                string strMachID = Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fchrRivalBrandID"]);

                //判断其他字段是否发生变化
                string fchrMachItemCodeForm = Tools.GetStringColumnValue(fchrMachNameLabel.ControlValue);
                // Only the brand code is compared; the name and ID are read from the row only so
                // they can be restored below.
                if (fchrMachItemCode != fchrMachItemCodeForm)
                {
                    hasBeenChanged = true;
                }
                //如果发生过修改，那么就提示是否保存数据
                if (hasBeenChanged && RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0019) == DialogResult.Yes)
                {
                    fchrMachNameLabel.ControlValue = fchrMachItemCode;
                    fchrMachID.ControlValue = strMachID;
                    fchrMachItemName.ControlValue = strMachItemName;
                    // Money is written back using the system money format string.
                    flotMoney.ControlValue = tableProductQty.ToString(SysPara.FormatMoney());
                }
            }
        }

        //判断是否有数据修改，没有则移动，如果有修改则提示
        public bool IsNoOutBillMoveUpdate(object sender, ExternalMethodCallArgs args)
        {
    
            // Returns true when a row move may go ahead. Forms titled RES_STR_INFO_0170 always get
            // true. Otherwise the result is true only when the money and brand code in the form
            // equal the current DataTable row.
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
            //如果是竟品视图，直接返回
            if (!frm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                Control cmdcontrol = HandleEventHelper.FindControl("ok88", frm);
                CommandButton okCommand = null;
                if (cmdcontrol != null)
                {
                    okCommand = cmdcontrol as CommandButton;
                    // Consumes the flag set by DeleteDetailItem: it is reset to false and this
                    // single move is allowed, so the next move is checked normally.
                    if (okCommand.Tag != null && Tools.GetBoolColumnValue(okCommand.Tag))
                    {
                        okCommand.Tag = false;
                        return true;
                    }
                }

                bool isNoMove = true;//是否发生过改变

                DataTable dataTable = args.HandleEvent.GetDetailTable();
                ExNumbericText flotMoney = HandleEventHelper.FindControl("flotMoney", frm) as ExNumbericText;

                int currentRow = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
                int rowIndex = GetCurrentTableRowIndex(dataTable, currentRow);

                double tableProductQty = Tools.GetDblColumnValue(dataTable.Rows[rowIndex]["flotMoney"]);
                double formProductQty = Tools.GetDblColumnValue(flotMoney.ControlValue);

                //判断数量是否发生变化
                if (tableProductQty != formProductQty)
                {
                    isNoMove = false;
                }

                // Here the code comes from the fchrRivalBrandCode text box, whereas
                // OutBillMoveUpdateInfo reads the 品牌编码 label.
                ExTextBox fchrMachNameLabel = (HandleEventHelper.FindControl("fchrRivalBrandCode", frm) as ExTextBox);

                string fchrMachItemCode = Tools.GetStringColumnValue(dataTable.Rows[rowIndex]["fchrRivalBrandCode"]);

                //判断其他字段是否发生变化
                string fchrMachItemCodeForm = Tools.GetStringColumnValue(fchrMachNameLabel.ControlValue);
                if (fchrMachItemCode != fchrMachItemCodeForm)
                {
                    isNoMove = false;
                }

                return isNoMove;
            }
            return true;
        }

        /// <summary>
        /// Acts only on forms titled RES_STR_INFO_0170, the opposite condition from the two move
        /// handlers.
        /// </summary>
        public void SetHasChanged(object sender, ExternalMethodCallArgs args)
        {
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
            if (!frm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                return;
            }
            //将HasChange是赋值为 false;
            IEditForm editForm = frm as IEditForm;
            // Resets the form's HasChanged flag; the cast expects the form to implement IEditForm.
            editForm.HasChanged = false;

            //将一个单据内相同的商品由不能修改调整为可以修改
            ExNumbericText flotMoney = HandleEventHelper.FindControl("flotMoney", frm) as ExNumbericText;
            // Both the text box and the Lock flag are released, so the money field becomes
            // editable again.
            flotMoney.TextBox.Enabled = true;//设置可以修改数量
            flotMoney.Lock = false;//设置可以修改数量
        }

        /// <summary>
        /// 传入DataTable 和Grid当前选中行，返回TableTure实际选中行
        /// </summary>
        /// <param name="objTDetail"></param>
        /// <param name="selectIndex"></param>
        /// <returns></returns>
        public int GetCurrentTableRowIndex(DataTable objTDetail, int selectIndex)
        {
            // Maps a grid row index, which counts only live rows, to the DataTable index. The grid
            // index is returned unchanged when the loop never reaches it, e.g. for an empty table
            // or an index past the last live row.
            int tableTrueSelectIndex = selectIndex;

            // j is the 0-based position of the latest live row seen, and deleted or detached rows
            // do not advance it. For rows live, deleted, live with selectIndex 1: i=0 sets j=0,
            // i=1 keeps j=0, and i=2 sets j=1 and returns 2.
            int j = -1;
            for (int i = 0; i < objTDetail.Rows.Count; i++)
            {
                if (objTDetail.Rows[i].RowState != DataRowState.Deleted && objTDetail.Rows[i].RowState != DataRowState.Detached)
                {
                    j++;
                }

                // The match is tested on every row, live or not, so with selectIndex -1 a deleted
                // first row matches at once and 0 is returned.
                if (j.Equals(tableTrueSelectIndex))
                {
                    tableTrueSelectIndex = i;
                    break;
                }

                // When the last row is reached without any live row, the result is Count - 2 for
                // selectIndex ≥ 0. For example, 3 deleted rows give 1, and a single deleted row
                // gives -1.
                if (i == objTDetail.Rows.Count - 1)
                {
                    if (j == -1)
                    {
                        tableTrueSelectIndex = i - 1;
                    }
                }
            }

            return tableTrueSelectIndex;
        }

        /// <summary>
        /// 获取DataTable中有效的记录（非删除数）
        /// </summary>
        /// <param name="objTDetail"></param>
        /// <returns></returns>
        public int GetDataGridCount(DataTable objTDetail)
        {
            // Counts rows that are neither Deleted nor Detached, the same live-row rule
            // GetCurrentTableRowIndex uses.
            int detailCount = 0;
            for (int i = 0; i < objTDetail.Rows.Count; i++)
            {
                //dataSet中删除的行无记录
                if (objTDetail.Rows[i].RowState != DataRowState.Deleted && objTDetail.Rows[i].RowState != DataRowState.Detached)
                {
                    detailCount++;
                }
            }

            return detailCount;
        }
        //编辑时删除行的方法
        public void DeleteDetailItem(object sender, ExternalMethodCallArgs args)
        {
            // Removes the first live detail row whose brand ID equals the 品牌ID control's value.
            // When the lbFirstSelect flag is set, it then reselects the last grid row and clicks
            // the Edit button. Forms with other titles return without change.
            Control senderControl = sender as Control;
            Form frm = senderControl.FindForm();
            if (!frm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                return;
            }


            // senderControl now holds the 品牌ID control: a non-null Tag on it gates the removal,
            // and its value is the brand ID searched for.
            senderControl = HandleEventHelper.FindControl("品牌ID", frm);
            Control cmdcontrol = HandleEventHelper.FindControl("ok88", frm);
            CommandButton okCommand = null;
            if (cmdcontrol != null)
            {
                okCommand = cmdcontrol as CommandButton;
            }

            DataSet dsGrid = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
            DataTable detailTable = dsGrid.Tables["DTDetail"];
            if (senderControl.Tag != null)
            {
                string strMachID = (senderControl as IValueControl).ControlValue;
                // The Tag is reset to an empty string before the search.
                senderControl.Tag = "";

                if (!strMachID.Equals(""))
                {
                    // Only the first live match is removed. RemoveAt takes the row out of the
                    // table rather than leaving it marked Deleted.
                    for (int k = 0; k < detailTable.Rows.Count; k++)
                    {
                        if ((detailTable.Rows[k].RowState != DataRowState.Deleted && detailTable.Rows[k].RowState != DataRowState.Detached)
                            && detailTable.Rows[k]["fchrRivalBrandID"].ToString().Equals(strMachID))
                        {
                            detailTable.Rows.RemoveAt(k);
                            // Without an ok88 button the removal stands alone and no New click
                            // follows.
                            if (okCommand == null)
                            {
                                break;
                            }
                            
                            Button cmdSaveAndAdd = okCommand.GetButton(DetailCommand.New) as Button;

                            // The Tag is set before the click so the move handlers that read it
                            // let this programmatic move through without comparing values.
                            okCommand.Tag = true;
                            cmdSaveAndAdd.PerformClick();
                          
                            break;
                        }
                    }
                }
            }

            //删除行后是否需要选择新的行初始化控件信息
            bool isReLocateDetail = false;
            // A placeholder label keeps labelFirstSelect non-null; it is never added to the form.
            Label labelFirstSelect = new Label();
            labelFirstSelect.Name = "lbFirstSelect";
            //存储初始状态信息findControl方面需设置Name
            //带副屏的第一次进入应该是true
            bool labelFirstSelectvalue = false;
         
              // frm.Controls[key] looks only at the form's direct children by Name. A missing
              // label means false, so no reselection happens.
              if(frm.Controls["lbFirstSelect"]==null)
              {
                  labelFirstSelectvalue=false;
              }
              else
              {
                  labelFirstSelect = frm.Controls["lbFirstSelect"] as Label;
                  // The flag is kept in the label's Text and parsed with Tools.GetBoolColumnValue.
                  labelFirstSelectvalue = Tools.GetBoolColumnValue(labelFirstSelect.Text);
              }
            

            if (labelFirstSelectvalue)
            {
                isReLocateDetail = true;
            }

            if (isReLocateDetail)
            {
                // Counts live rows after the removal, unselects grid rows 0 to count-1, then makes
                // the last one current. With no live rows this selects index -1.
                int detailCount = 0;
                for (int i = 0; i < detailTable.Rows.Count; i++)
                {
                    //dataSet中删除的行无记录
                    if (detailTable.Rows[i].RowState != DataRowState.Deleted && detailTable.Rows[i].RowState != DataRowState.Detached)
                    {
                        detailCount++;
                    }
                }

                for (int k = 0; k < detailCount; k++)
                {
                    args.HandleEvent.InitFormClass.DGrid.UnSelect(k);
                }

                //不管是表格形式还是单据表体信息显示行形式，均选择最后一行
                args.HandleEvent.InitFormClass.DGrid.Select(detailCount - 1);
                args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex = detailCount - 1;


                // Always true here, because the method already returned for any other title.
                if (frm.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
                {


                    if (cmdcontrol != null)
                    {
                        okCommand = cmdcontrol as CommandButton;
                        Button cmdSaveAndAdd = okCommand.GetButton(DetailCommand.Edit) as Button;

                        // Button.PerformClick raises Click only when the button can be selected,
                        // which needs it to be visible. A hidden Edit button is therefore shown at
                        // zero width for the click.
                        int tmpWidth = cmdSaveAndAdd.Width;
                        bool tmpVisible = cmdSaveAndAdd.Visible;
                        if (!tmpVisible)
                        {
                            cmdSaveAndAdd.Visible = true;
                            cmdSaveAndAdd.Width = 0;
                        }

                        cmdSaveAndAdd.Select();
                        cmdSaveAndAdd.Focus();
                        cmdSaveAndAdd.PerformClick();

                        // The width is restored, and the button is hidden afterwards in every
                        // case.
                        cmdSaveAndAdd.Width = tmpWidth;
                        cmdSaveAndAdd.Visible = false;

                        // After the Edit click, the brand reference control is re-enabled through
                        // both its text box and its EnableControl string.
                        RefControl objRefControl = (HandleEventHelper.FindControl("品牌名称", frm) as RefControl);
                        objRefControl.TextBox.Enabled = true;
                        objRefControl.EnableControl = "True";
                    }

                }
            }


        }


        //---第一副屏上修改不影响到第二副屏准备方法
        public void tempUpdateSave(object sender, ExternalMethodCallArgs args)
        {
            // Temporary update: with isTempSave true, UpdateOperator rewrites only the detail rows
            // and skips the temp-flag and export checks.
            UpdateOperator(sender, args, true);
        }

        /// <summary>
        /// 修改业绩单操作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <param name="isTempSave">是否暂存，主要用于直接的保存</param>
        private void UpdateOperator(object sender, ExternalMethodCallArgs args,bool isTempSave)
        { 
            // Updates an existing bill identified by the first DTMain row. It validates the detail
            // rows, then, for a regular save, converts a temporary bill to a regular one and
            // refuses exported bills. The header and detail changes share _tran, and the form
            // closes after a successful commit.
            System.Data.SqlClient.SqlConnection sqlconnection = new System.Data.SqlClient.SqlConnection(SysPara.ConnectionString);
            try
            {
                HandleEvent objHandleEvent = args.HandleEvent;
                Control senderControl = sender as Control;//获取调用控件
                Form frm = senderControl.FindForm();//获取控件所在的窗体，供findControl使用
                ExUltraGrid objExUltraGrid = HandleEventHelper.FindControl("DataGrid383", frm) as ExUltraGrid;
                DataSet objDsDetail = (DataSet)objExUltraGrid.DataSource;
                //业绩时间
                ExDatePicker objExDatePicker = HandleEventHelper.FindControl("fdtmDate", frm) as ExDatePicker;
                string strDtmDate = objExDatePicker.ControlValue;

                string strBrandid = "";
                string fbitTempSave="0";
                int detailCount = 0;

                // A missing DTDetail table and a table with no live rows both end with message
                // 0020, before any connection is opened.
                if (objDsDetail.Tables["DTDetail"] == null)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0020);

                    return;
                }


                foreach (DataRow dr in objDsDetail.Tables["DTDetail"].Rows)
                {
                    //dataSet中删除的行无记录
                    if (dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached)
                    {
                        detailCount++;
                    }
                }

                if (detailCount == 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0020);
                    return;
                }

                DataTable dt;
                // The bill id and its stored temp flag come from the first DTMain row. When the
                // set holds only one table, strBrandid stays empty and message 0021 follows.
                if (objDsDetail.Tables.Count > 1)
                {
                    dt = objDsDetail.Tables["DTMain"];
                    if (dt != null)
                    {
                        if (dt.Rows[0]["fchrRivalBrandResultID"] != null)
                        {
                            strBrandid = dt.Rows[0]["fchrRivalBrandResultID"].ToString();
                            // The flag is kept as text, so both '1'/'0' and a bool's
                            // 'True'/'False' are handled below through ToLower.
                            fbitTempSave = dt.Rows[0]["fbitTempSave"].ToString();
                        }
                    }
                }

                string strSql = "";
                // Without an id nothing can be updated; otherwise the default header change is the
                // date alone.
                if (strBrandid == "")
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0021);
                    return;
                }
                else
                {
                    //构建修改发寸单主表的语句
                    strSql = @"update  RivalBrandResult   set fdtmDate='" + EscapeSqlValue(strDtmDate) + "' where  fchrRivalBrandResultID  ='" + EscapeSqlValue(strBrandid) + "'";
                }
                //只有当点击保存和暂存时，才进行已导出的切换判断
                if(!isTempSave)//不是暂存
                {
                    // A regular save of a temporary bill gets a fresh code from the regular rule
                    // and clears the flag. For example, stored 'True' becomes fbitTempSave=0 with
                    // a new number.
                    if (fbitTempSave == "1" || fbitTempSave.ToLower() == "true")
                    {  
                        //如果是暂存修改保存成暂存，则单据编号不改变，修改暂存标记，如果是暂存改为非暂存，则需要生成新的编号和修改标记。
                        string strBrandResultCode = "";
                        string strstrBrandResultCode = "";
                        strBrandResultCode = ReceiptNoRule.SetNewReceiptNo("竞争品牌业绩单", System.DateTime.Now, ref strstrBrandResultCode);

                        // Placeholder order: {2} is the id in the WHERE clause and {3} is the new
                        // code.
                        strSql = string.Format("update  RivalBrandResult   set fbitTempSave={0},fdtmDate='{1}',fchrRivalBrandResultCode='{3}' where  fchrRivalBrandResultID  ='{2}'", 0, EscapeSqlValue(strDtmDate), EscapeSqlValue(strBrandid), EscapeSqlValue(strBrandResultCode));
                    }
                    else if (fbitTempSave == "0" || fbitTempSave.ToLower() == "false")
                    {
                        // A regular save of a bill that is already regular is refused with message
                        // 0022. Any other flag text falls through with the date-only update.
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0022);
                        return;
                    }

                }

                // Opens the shared connection and starts _tran; every statement below, including
                // the export check, runs on that transaction.
                ConectoinOpen();
                if (!isTempSave)//不是暂存
                {
                    //先查询是否已经导出,如果已经导出则不能修改
                    string strSqlSelect = string.Format(" select COUNT(*) countNumb from RivalBrandResult where fchrRivalBrandResultID='{0}' and fbitExport=1",
                       EscapeSqlValue(strBrandid));
                    // Counts header rows with this id and fbitExport=1; any count above 0 stops
                    // the save with message 0023.
                    DataSet ds = SqlAccess.ExecuteDataset(_tran, CommandType.Text, strSqlSelect);
                    int countNumb = 0;
                    countNumb = Convert.ToInt32(ds.Tables[0].Rows[0]["countNumb"]);
                    if (countNumb > 0)
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0023);
                        // The connection is closed here because this return skips the
                        // ConectoinClose at the end of the method.
                        ConectoinClose();
                        return;

                    }
                    //保存
                    SqlAccess.ExecuteNonQuery(_tran, CommandType.Text, strSql);
                    //保存竞争品牌分录表 update 
                   
                    bool bSaveResult = SaveBrandResultDetailInfo(_tran, strBrandid, objDsDetail);
                    // Commit only when the detail rewrite reported success, then close the form
                    // after the confirmation message.
                    if (bSaveResult)
                    {
                        _tran.Commit();
                        RetailMessageBox.ShowInformation(UFIDA_Retail_InputData.RES_STR_INFO_0016);
                        frm.Close();
                    }
                    else
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0017);
                    }
                }
                else//是暂存
                {
                    // The temporary path writes only the detail rows: strSql is not executed here,
                    // and the export check is skipped.
                    bool bSaveResult = SaveBrandResultDetailInfo(_tran, strBrandid, objDsDetail);
                    if (bSaveResult)
                    {
                        _tran.Commit();

                        // The form closes without a confirmation message, unlike the regular path.
                        frm.Close();
                    }
                    else
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0017);
                    }
                }
            }
            catch
            {
                // Any exception after ConectoinOpen rolls back _tran and shows message 0017.
                _tran.Rollback();
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0017);
            }
            
            ConectoinClose();
        }
        /// <summary>
        /// 保存竞争品牌分录表
        /// </summary>
        /// <param name="objITransaction"></param>
        /// <param name="strBrandid"></param>
        /// <param name="objDsDetail"></param>
        /// <returns></returns>
        private bool SaveBrandResultDetailInfo(IDbTransaction objITransaction, string strBrandid, DataSet objDsDetail)
        {
            // Rewrites one bill's detail rows inside the caller's transaction: it deletes every
            // stored row for strBrandid, then inserts one row per live DataRow. It returns false
            // after logging any exception and leaves the commit or rollback to the caller. A null
            // data set gives false without touching the database.
            bool bSaveResult = false;
            StringBuilder sB = new StringBuilder();
            string strSql = "";
            string strSql1 = "";

            //删除竞争品牌分录表所有的数据
            string strDetailSql = "";
            strDetailSql = "delete from RivalBrandResultDetail  where fchrRivalBrandResultID='" + EscapeSqlValue(strBrandid) + "'  ";

            int i = 1;
            string brandResultDetailId="";
            string strMoney = "";
            if (objDsDetail != null)
            {
                try
                {
                    // The delete runs first, so rows removed in the grid do not survive; if it
                    // fails, no insert is attempted.
                    SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, strDetailSql);

                    //产品表信息
                    //保存竞争品牌分录表 16
                    strSql = " insert into RivalBrandResultDetail(fchrRivalBrandResultDetailID,fchrRivalBrandResultID,fchrRivalBrandID,flotMoney,ftinOrder)" +
                        " values (CAST('{0}'  as uniqueidentifier),CAST('{1}'  as uniqueidentifier),CAST('{2}'  as uniqueidentifier),'{3}',{4}) ";
                    foreach (DataRow dr in objDsDetail.Tables["DTDetail"].Rows)
                    {
                        //dataSet中删除的行无记录
                        if (dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached && dr["fchrRivalBrandID"] != null)
                        {

                            // Missing or empty money is stored as 0, as in SaveBrandResultInfo.
                            if (dr["flotMoney"] == null || dr["flotMoney"].ToString() == "")
                            {
                                strMoney = "0";
                            }
                            else
                            {
                                strMoney = dr["flotMoney"].ToString();
                            }
                            brandResultDetailId = Guid.NewGuid().ToString();
                            strSql1 = string.Format(strSql,brandResultDetailId, EscapeSqlValue(strBrandid), EscapeSqlValue(dr["fchrRivalBrandID"]), EscapeSqlValue(strMoney), i);
                            SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, strSql1);
                            // The order advances only for inserted rows, so deleted grid rows
                            // leave no gap, e.g. live, deleted, live gives 1 and 2.
                            i++;
                        }
                    }
                    bSaveResult = true;
                }
                catch (Exception err)
                {
                    Logger.WriteLine(err.Message);
                }

            }
            return bSaveResult;

        }

        //已导出是否允许修改（首先判断单据是否为暂存，如果是暂存则跳过判断已导出是否允许修改）
        public bool IsExport(object sender, ExternalMethodCallArgs args)
        { 
            //已导出默认为true
            bool bIsExport = true;
           
            // Returns true, meaning editing is allowed, unless the first DTMain row's fbitExport
            // text is exactly "1". A set with one table, no DTMain, or any other value keeps true.
            HandleEvent objHandleEvent = args.HandleEvent;
            
            Control senderControl = sender as Control;//获取调用控件
            Form frm = senderControl.FindForm();//获取控件所在的窗体，供findControl使用

            ExUltraGrid objExUltraGrid = HandleEventHelper.FindControl("DataGrid383", frm) as ExUltraGrid;
            DataSet objDsDetail = (DataSet)objExUltraGrid.DataSource;

            if (objDsDetail.Tables.Count > 1)
            {
                DataTable dt = objDsDetail.Tables["DTMain"];
                if (dt != null)
                {
                    if (dt.Rows[0]["fbitExport"] != null)
                    {
                        string strBrandid = dt.Rows[0]["fbitExport"].ToString();
                        if (strBrandid == "1")
                        {
                            bIsExport = false;
                        }
                    }
                }
            }
            return bIsExport;

        }

        //正常保存修改
        public void UpdateSave(object sender, ExternalMethodCallArgs args)
        {
            // Regular update: isTempSave false turns on the temp-flag handling and the export
            // check in UpdateOperator.
            UpdateOperator(sender, args, false);
        }
    }
}

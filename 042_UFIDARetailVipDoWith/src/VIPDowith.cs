/*
 * Event hooks for VIP consumer screens: most public methods take a sender and an
 * ExternalMethodCallArgs from a form-event framework, read controls or grid rows on that form, and
 * run SQL through SqlAccess, with the bool-returning ones acting as allow/deny checks. The
 * card-merge methods keep two stores in step: VipCodeCollate, which links a card code to an owning
 * consumer, and the comma-separated fchrVipcards list on VIPConsumer. CheckVipConsumer and
 * GetVipCards serve them. The query hooks rebuild the list form's XML WhereAs filter into Node and
 * InincludedSQL elements and pass it through ChangeVIPCustomDefineWhereAs. Other hooks validate
 * birthdays, phones and SMS codes, decrypt phones for display and print, upload a saved consumer,
 * and attach a card scanner.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.Data.SqlClient;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Busniness.LogicLayer;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Report;
using System.Reflection;
using UFIDA.Retail.ReadCardEquipment;

namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// Its only state is the dtRMUserDefine cache, so one instance can serve repeated hook calls
    /// and the cache lives exactly as long as the instance.
    /// </summary>
    public class VipDoWith
    {
        /// <summary>
        /// Rows of RMUserDefBase for VIP custom fields flagged multi-input.
        /// IsMultiInputVipCustomDefine fills it on first use and nothing here reloads it, so
        /// definition changes made while this instance lives are not seen.
        /// </summary>
        private DataTable dtRMUserDefine;

        public VipDoWith()
        {
        }

        /// <summary>
        /// 转义SQL字符串值中的单引号
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            // Doubles each single quote so the value can sit inside a quoted T-SQL literal.
            // Example: O'Neil becomes O''Neil. A null input returns null, which string.Format then
            // writes as an empty string.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 会员客户验证
        /// </summary>
        /// <param name="strVipConsumerID">会员编码</param>
        /// <param name="strVipCode">会员卡号</param>
        /// <returns></returns>
        private bool CheckVipConsumer(string strVipConsumerID, string strVipCode)
        {
            // Asks procCheckVIPConsumerRelation how a card relates to consumers and turns its
            // @State into a yes/no. States 1 and 2 ask the user and pass only on Yes, states 3 and
            // 4 warn and refuse, and any other state passes silently.
            string strMsg = "";
            int liState = 0;
            string strConsumerName = "";

            try
            {
                // Both inputs are NVarChar(100). GetVipCardCodeForAddVipConsumer passes an empty
                // consumer ID, so the procedure then judges the card on its own.
                SqlParameter ParaVipConsumerID = new SqlParameter("@fchrvipconsumerid", System.Data.SqlDbType.NVarChar, 100);
                ParaVipConsumerID.Value = strVipConsumerID;

                SqlParameter ParaVipCode = new SqlParameter("@fchrVipCode", System.Data.SqlDbType.NVarChar, 100);
                ParaVipCode.Value = strVipCode;

                // Output parameters: the procedure fills in the name of the consumer tied to the
                // card and a state code. Both are read only after ExecuteNonQuery returns.
                SqlParameter ParaConsumerName = new SqlParameter("@BackVipConsumeName", System.Data.SqlDbType.NVarChar, 100);
                ParaConsumerName.Direction = ParameterDirection.Output;

                SqlParameter ParaState = new SqlParameter("@State", System.Data.SqlDbType.Int);
                ParaState.Direction = ParameterDirection.Output;

                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.StoredProcedure
                   , "procCheckVIPConsumerRelation", new SqlParameter[] { ParaVipConsumerID, ParaVipCode, ParaConsumerName, ParaState });
                strConsumerName = Tools.GetStringColumnValue(ParaConsumerName.Value);
                liState = Tools.GetIntColumnValue(ParaState.Value);
                // Example: state 2 with name N shows RES_STR_INFO_0007 formatted with N. Answering
                // No returns false and the caller discards the card; Yes returns true.
                switch (liState)
                {
                    case 1:
                    case 2:
                        string strInfo = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0007, strConsumerName);
                        if (RetailMessageBox.ShowQuestion(strInfo) == DialogResult.No)
                        {
                            return false;
                        }
                        return true;
                    case 3:
                        strMsg = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0008, strConsumerName);
                        RetailMessageBox.ShowExclamation(strMsg);
                        return false;
                    case 4:
                        strMsg = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0009, strConsumerName);
                        RetailMessageBox.ShowExclamation(strMsg);
                        return false;
                    default:
                        return true;
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged. Returning false makes every caller treat the card as
                // refused.
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 新增会员业务时，添加会员卡
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void GetVipCardCodeForAddVipConsumer(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Runs from a control on the new-consumer form. If the fchrVipCode reference
                // control is not found on that form, the hook does nothing.
                Form form = (sender as Control).FindForm();
                RefControl refvipCode = HandleEventHelper.FindControl("fchrVipCode", form) as RefControl;
                if (refvipCode == null)
                {
                    return;
                }
                string strVipCode = refvipCode.RefID;
                // An empty consumer ID checks only the card side of the relation. On refusal,
                // every part of the reference (data set, name, number, ID and visible text) is
                // cleared so no half-selected card remains.
                if (!CheckVipConsumer("", strVipCode))
                {
                    refvipCode.SelectedDataSet = null;
                    refvipCode.RefName = string.Empty;
                    refvipCode.RefNo = string.Empty;
                    refvipCode.RefID = string.Empty;
                    refvipCode.TextBox.Text = string.Empty;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }
        /// <summary>
        /// 创建会员关系
        /// </summary>
        /// <param name="sender">系统自动传递</param>
        /// <param name="args">系统自动传递</param>
        public void CreateVipConsumerRelation(object sender, ExternalMethodCallArgs args)
        {
            // Adds one card row to the DTDetail grid after the user picks a card in the
            // Ref_VipCode selector. The row lives only in the grid's DataSet until
            // SaveVipConsumerRelation reads DTDetail and writes it.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            string sVipConsumerID = "";
            DataSet ds = new DataSet();
            DataRow dr = null, drSel = null;
            try
            {
                // The consumer ID comes from the header control, read through its ExLabel value.
                // CheckVipConsumer then validates the pair.
                Control refVipCon = HandleEvent.FindControl("fchrvipconsumerid", thisForm.MainForm);
                sVipConsumerID = HandleEventHelper.GetControlValues(refVipCon, "ExLabel");
                //取消最后一笔空记录
                HandleEvent.FilterEmptyRows(thisForm.DGrid);
                ExUltraGrid grid = thisForm.DGrid;
                DataSet gridds = grid.DataSource as DataSet;
                // Single-select picker on template Ref_VipCode: page 1, with empty parent
                // condition and filter, and focus placed in the filter box. After Init returns,
                // DialogResult reports whether the user confirmed.
                frmSelect sel = new frmSelect();
                sel.TemplateID = "Ref_VipCode";
                sel.PageNumber = 1;
                sel.MultiSelect = false;
                sel.MustShowForm = true;
                sel.ParentCondition = "";
                sel.FilterText = "";
                sel.FocusOnFilter = true;
                sel.Init();
                if (sel.DialogResult == DialogResult.OK)
                {
                    // GetCurrentDataRow gives the chosen selector row. Its fchrVipCode is the card
                    // checked against the consumer and against the rows already in the grid.
                    drSel = sel.GetCurrentDataRow();
                    //会员关系验证
                    if (CheckVipConsumer(sVipConsumerID, Tools.GetStringColumnValue(drSel["fchrVipCode"])))
                    {
                        DataTable dt = gridds.Tables["DTDetail"];
                        //会员关系检查
                        foreach (DataRow dtrow in dt.Rows)
                        {
                            // Deleted rows are skipped because reading fields of a deleted DataRow
                            // throws. A card already present in a live row ends the method with no
                            // row added and no message.
                            if (dtrow.RowState != DataRowState.Deleted)
                            {
                                if (Tools.GetStringColumnValue(drSel["fchrVipCode"]) == Tools.GetStringColumnValue(dtrow["fchrVipCode"]))
                                {
                                    return;
                                }
                            }
                        }
                        // Copies only the columns that the selector row and DTDetail share,
                        // matched by name; other DTDetail columns keep their defaults. Example:
                        // selector columns fchrVipCode, fbitUse and X copied into a DTDetail
                        // without X fill only the first two.
                        dr = dt.NewRow();
                        for (int i = 0; i < drSel.Table.Columns.Count; i++)
                        {
                            if (dt.Columns.Contains(drSel.Table.Columns[i].ColumnName))
                            {
                                dr[drSel.Table.Columns[i].ColumnName] = drSel[i];
                            }
                        }
                        dt.Rows.Add(dr);
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 删除会员关系
        /// </summary>
        /// <param name="sender">系统自动传递</param>
        /// <param name="args">系统自动传递</param>
        public void DeleteVipConsumerRelation(object sender, ExternalMethodCallArgs args)
        {
            // Marks the grid's current DTDetail row deleted after a confirmation. The change stays
            // in the DataSet; SaveVipConsumerRelation later treats deleted rows as cards to
            // unlink.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            DataSet ds = new DataSet();
            DataRow dr = null;
            int rowindex = 0;
            try
            {
                //取消最后一笔空记录
                HandleEvent.FilterEmptyRows(thisForm.DGrid);
                ExUltraGrid grid = thisForm.DGrid;
                DataSet gridds = grid.DataSource as DataSet;
                if (gridds == null)
                {
                    return;
                }
                DataTable dt = gridds.Tables["DTDetail"];

                // Rows.Count includes rows already marked deleted, so a grid whose rows are all
                // deleted still gets past this check.
                if (dt.Rows.Count == 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0010);
                    return;
                }

                if (RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0011) == DialogResult.Yes)
                {
                    // Counts Added rows before the delete. Deleting an Added row removes it from
                    // the table outright, while deleting any other row only marks it, and the
                    // comparison below relies on that difference.
                    int iCount = dt.Rows.Count;
                    int iDeletedCount = 0;
                    foreach (DataRow drChange in dt.Rows)
                    {
                        if (drChange.RowState == DataRowState.Added)
                        {
                            iDeletedCount = iDeletedCount + 1;
                        }
                    }
                    // The row to delete is resolved from the grid's current index through
                    // eventHandle.DetailRowsindex, not by indexing dt directly.
                    rowindex = grid.CurrentRowIndex;                  
                    dr = eventHandle.DetailRowsindex(dt, rowindex);
                    
                    dr.Delete();
                    // Example: 3 rows, none Added; deleting one only marks it, so the count stays
                    // 3 = 3 - 0 and SetUnchanged runs. Example: 3 rows with 1 Added; deleting that
                    // row drops the count to 2 = 3 - 1 and SetUnchanged runs, while deleting an
                    // unchanged row leaves 3 ≠ 2.
                    if ((iCount - iDeletedCount) == dt.Rows.Count)
                    {
                        eventHandle.SetUnchanged(null, grid);
                    }
                }
                
            }
            catch (Exception ex)
            {
                // The message is read and dropped, so any failure in this hook is silent.
                ex.Message.ToString();
            }
        }

        /// <summary>
        /// 获取会员名称
        /// </summary>
        /// <returns></returns>
        private string GetConsumerName(string strVIPConsumerID)
        {
            // Reads fnarconsumername for one consumer ID. The query uses the connection built from
            // the SysConn parameter; the first SqlConnection is replaced before use. A missing row
            // and a SqlException both give an empty string, so callers cannot tell them apart.
            SqlConnection conn = new SqlConnection();
            conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            string sVUserName = "";
            string sSql = "";
            try
            {
                // NOLOCK reads without waiting on locks, so a name being changed in another open
                // transaction can be read before that change commits or rolls back.
                sSql = string.Format("Select fnarconsumername FROM vipconsumer WITH(NOLOCK) WHERE fchrvipconsumerid='{0}'"
                    , EscapeSqlValue(strVIPConsumerID));
                object obj = SqlAccess.ExecuteScalar(conn, System.Data.CommandType.Text, sSql);
                if (obj != null)
                {
                    sVUserName = obj.ToString();
                }
                else
                {
                    sVUserName = "";
                }
            }
            catch (SqlException)
            {
            }
            return sVUserName;
        }

        /// <summary>
        /// 获取VIPCard
        /// </summary>
        /// <param name="strDeleteVipCode"></param>
        /// <returns></returns>
        private string GetVipCards(string strDeleteVipCode)
        {
            // Finds a consumer whose fchrVipcards list contains the card and returns that list
            // with the card removed. The merge methods use it before moving the card to another
            // consumer. Returns empty when no consumer lists the card or a SqlException occurs.
            SqlConnection conn = new SqlConnection();
            conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
            string strVipcards = "";
            string sSql = "";
            try
            {
                StringBuilder sbVipCard = new StringBuilder();
                // Wrapping the column and the code in commas makes LIKE match whole items only.
                // Example: list A01,A02 becomes ,A01,A02, and matches %,A02,%, but code A0 gives
                // %,A0,% and does not match. When several consumers list the card, ExecuteScalar
                // returns the first row's value.
                sSql = string.Format("SELECT fchrVipcards FROM VIPConsumer WHERE ',' + fchrVipcards + ',' LIKE '%,{0},%'"
                    , EscapeSqlValue(strDeleteVipCode));
                // This query runs on SysPara.ConnectionString. The SysConn connection built above
                // is not used by this method.
                object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sSql);
                if (obj != null && !string.IsNullOrEmpty(Tools.GetStringColumnValue(obj)))
                {
                    // Rebuilds the list without every item equal to the code, adding a leading
                    // comma per item that Substring(1) strips at the end. Example: A01,A02,A03
                    // minus A02 gives ,A01,A03 and then A01,A03. A list holding only the code
                    // gives an empty string.
                    string[] arrVipCard = Tools.GetStringColumnValue(obj).Split(',');
                    foreach (string strViPcard in arrVipCard)
                    {
                        if (strViPcard != strDeleteVipCode)
                        {
                            sbVipCard.AppendFormat(",{0}", strViPcard);
                        }
                    }
                    if (sbVipCard.Length > 0)
                    {
                        strVipcards = sbVipCard.ToString().Substring(1);
                    }
                }
            }
            catch (SqlException)
            {
            }
            return strVipcards;
        }

        /// <summary>
        /// 会员卡归并检查，是否有会员名称
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void DeleteVipConsumerOfVipCodeCollate(object sender, ExternalMethodCallArgs args)
        {
            // Before a consumer is removed from the list, clears the consumer ID and name on every
            // VipCodeCollate row linked to the current row's consumer. The card rows themselves
            // stay in the table.
            HandleEvent eventHandle = args.HandleEvent;
            try
            {
                ExUltraGrid grid = eventHandle.GetDataGrid();
                DataTable dtDetail = (grid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                if (grid == null || grid.CurrentRowIndex < 0)
                {
                    return;
                }
                if (dtDetail == null || dtDetail.Rows.Count == 0)
                {
                    return;
                }
                // CurrentRowIndex is used directly as an index into dtDetail.Rows to pick the
                // consumer.
                string vipConsumerID = dtDetail.Rows[grid.CurrentRowIndex]["fchrvipconsumerid"].ToString();
                string sSql = string.Format("UPDATE VipCodeCollate SET fchrvipconsumerid = NULL, fnarconsumername = NULL WHERE fchrvipconsumerid = '{0}'",
                      EscapeSqlValue(vipConsumerID));
                // Runs as a single statement outside any transaction. Errors are only logged and
                // do not stop the caller.
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sSql);                
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 上传会员客户信息到线上
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SaveVIPConsumerInfoToOnline(object sender, gerenalEventAgrs e)
        {
            // Wired by InitFrmDetail to the finish button of the edit form. It takes the saved
            // consumer row from e.SourceArgs, uploads that consumer through VIPOnlineOperater, and
            // stores the returned fintwechatid.
            string strMsg = "";   
            string strID = "";
            string strName = "";
            // Returns at once when IsConnecttion is false, so a save made without a connection
            // uploads nothing here.
            if (!BusinessHelper.IsConnecttion())
            {
                return;
            }
            try
            {
                DataRow drConsumerInfo = e.SourceArgs as DataRow;
                strID = drConsumerInfo["fchrvipconsumerid"].ToString();
                strName = drConsumerInfo["fnarconsumername"].ToString();
                Logger.WriteLine("fnarconsumername = " + strID + "|" + strName);
                //会员业务上传U9发送会员信息
                DataTable dt = this.SelectVipConsumer(strID);
                Logger.WriteLine("SelectVipConsumer返回" + dt.Rows.Count);
                if (dt != null && dt.Rows.Count > 0)
                {
                    VIPConsumerInfo vipConsumer = new VIPConsumerInfo();
                    vipConsumer.DetailData = dt;
                    string backXML = VIPOnlineOperater.SaveVIPConsumerInfo(vipConsumer, ref strMsg);
                    Logger.WriteLine("fintwechatid返回" + backXML);
                    // Any text in strMsg counts as a failure: the text is logged and the reply is
                    // not parsed.
                    if (!string.IsNullOrEmpty(strMsg))
                    {
                        Logger.WriteLine(strMsg);                    
                        return;
                    }
                    else
                    {
                        // The reply must be XML whose root element has a fintwechatid attribute. A
                        // non-empty value is written back to VipConsumer.fintWechatID. With
                        // XmlResolver set to null, loading fetches no external DTDs or entities. A
                        // missing attribute makes GetNamedItem return null, so InnerXml throws and
                        // the catch logs it.
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.XmlResolver = null;
                        xmlDoc.LoadXml(backXML);
                        XmlNode rootNode = xmlDoc.DocumentElement;
                        string fintwechatid = rootNode.Attributes.GetNamedItem("fintwechatid").InnerXml;
                        if (fintwechatid != string.Empty)
                        {
                            string strSql = string.Format("update VipConsumer set fintWechatID='{0}' where fchrvipconsumerid='{1}'",
                                EscapeSqlValue(fintwechatid), EscapeSqlValue(strID));
                            // The update is run through ExecuteDataTable, and the returned table
                            // is ignored.
                            SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        }
                    }                                      
                }
            }
#region catch
            catch (System.Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
#endregion catch
        }

        /// <summary>
        /// Builds the upload row: every VipConsumer column plus the aliases fchrTransactor,
        /// fchrDigStore and fchrVIPCode (from fchrVipCards), and two constant columns taken from
        /// the AccountId and StoreName parameters. The filters keep only unexported rows of the
        /// current store for this ID, so the result has zero rows, or one if the ID is unique.
        /// </summary>
        private DataTable SelectVipConsumer(string vipConsumerID)
        {
            string sSql = string.Format("SELECT '{0}' AS fchrAccountID,dbo.VipConsumer.*," + 
                "dbo.VipConsumer.fchrEmployee AS fchrTransactor , dbo.VipConsumer.fchrStoreid AS fchrDigStore, " +
                "dbo.VipConsumer.fchrVipCards AS fchrVIPCode,'{1}' AS fchrSource,dbo.VipConsumer.fdtmEnd " +
                "FROM dbo.VipConsumer  WITH(NOLOCK) WHERE VipConsumer.fbitExport=0 AND fchrStoreID IS NOT NULL AND fchrStoreID='{2}' "+
                "AND fchrvipconsumerid='{3}'",
                EscapeSqlValue(Tools.GetStringSysPara("AccountId")), EscapeSqlValue(Tools.GetStringSysPara("StoreName")),
                EscapeSqlValue(Tools.GetStringSysPara("StoreId")), EscapeSqlValue(vipConsumerID));
            return SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sSql);
        }

        /// <summary>
        /// 会员卡归并向会员客户关系表中插入数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void InsertVipConsumerOfVipCodeCollate(object sender, ExternalMethodCallArgs args)
        {
            // On the card-merge screen, gives the card in the last data row to that row's
            // consumer. Inside one transaction, it removes the card from the other consumers'
            // fchrVipcards lists and points the card's VipCodeCollate row at the new consumer. It
            // then clears the card-class and birthday fields through ClearValue.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            try
            {
                ExUltraGrid grid = eventHandle.GetDataGrid();
                DataTable dtDetail = eventHandle.GetDetailTable();
                if (grid == null || grid.CurrentRowIndex < 0)
                {
                    return;
                }
                if (dtDetail == null || dtDetail.Rows.Count == 0)
                {
                    return;
                }
                // Reads the second-to-last row, Rows.Count - 2, so at least two rows are needed
                // and the last row is never read. Example: 3 rows use index 1; 1 row returns here.
                if (dtDetail.Rows.Count - 2 < 0)
                {
                    return;
                }
                string vipConsumerID = dtDetail.Rows[dtDetail.Rows.Count - 2]["fchrvipconsumerid"].ToString();
                string consumerName = dtDetail.Rows[dtDetail.Rows.Count - 2]["fnarconsumername"].ToString();
                string vipCode = dtDetail.Rows[dtDetail.Rows.Count - 2]["fchrVipCode"].ToString();

                SqlConnection conn = null;
                IDbTransaction transaction = null;
                try
                {
                    try
                    {
                        // If the open fails, the connection is closed and the method returns
                        // without a message; nothing has been written yet.
                        conn = new SqlConnection(SysPara.ConnectionString);
                        SqlAccess.Open(conn);
                    }
                    catch
                    {
                        SqlAccess.Close(conn);
                        return;
                    }
                    transaction = SqlAccess.BeginTransaction(conn);

                    // GetVipCards reads, outside this transaction, the list of one consumer
                    // holding the card, minus the card. That list is then written, with fbitExport
                    // reset to 0, to every consumer other than vipConsumerID that VipCodeCollate
                    // links to the card.
                    string strvipcards = this.GetVipCards(vipCode);
                    string strSql = string.Format("UPDATE VIPConsumer SET fchrVipcards='{2}',fbitExport=0 WHERE fchrVipConsumerID IN (SELECT fchrVipConsumerID FROM VipCodeCollate WHERE fchrVipCode='{0}' AND fchrVipConsumerID<>'{1}')",
                        EscapeSqlValue(vipCode), EscapeSqlValue(vipConsumerID), EscapeSqlValue(strvipcards));
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);

                    // Second step: every VipCodeCollate row for the card is re-pointed to the
                    // chosen consumer, using the name shown in the grid row.
                    strSql = string.Format("UPDATE VipCodeCollate SET fchrvipconsumerid ='{0}', fnarconsumername ='{1}'  WHERE fchrVipCode='{2}'", EscapeSqlValue(vipConsumerID), EscapeSqlValue(consumerName), EscapeSqlValue(vipCode));
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);

                    // Commits before ClearValue, so the form fields are reset only after both
                    // updates are stored.
                    transaction.Commit();
                    SqlAccess.Close(conn);

                    this.ClearValue(sender, args);
                }
                catch (Exception e)
                {
                    // A failure in either update rolls both back. The message is discarded, so the
                    // user sees nothing.
                    transaction.Rollback();
                    SqlAccess.Close(conn);
#pragma warning disable
                    e.Message.ToString();
#pragma warning restore
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 保存会员关系
        /// </summary>
        /// <param name="sender">系统自动传递</param>
        /// <param name="args">系统自动传递</param>
        public void SaveVipConsumerRelation(object sender, ExternalMethodCallArgs args)
        {
            // Saves the relation grid for the consumer in the header, in one transaction on the
            // SysConn connection. It works out which listed cards are dropped, unlinks all of the
            // consumer's VipCodeCollate rows, relinks every live grid row, then rewrites the
            // consumer's fchrVipcards and sets fbitProvide.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            string sVipConsumerID = "";
            string sVipCode = "";
            string strSql = "";
            bool isExportFalse = false;
            string strConsumerName = "";
            DataSet ds = new DataSet();

            SqlConnection conn = null;
            IDbTransaction transaction = null;
            try
            {
                try
                {
                    // If the open fails, the connection is closed and the method returns silently
                    // before any change.
                    conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                    SqlAccess.Open(conn);
                }
                catch
                {
                    SqlAccess.Close(conn);
                    return;
                }

                transaction = SqlAccess.BeginTransaction(conn);
                Control oControl = null;
                //取消最后一笔空记录
                HandleEvent.FilterEmptyRows(thisForm.DGrid);
                ExUltraGrid grid = thisForm.DGrid;
                DataSet gridds = grid.DataSource as DataSet;
                oControl = HandleEvent.FindControl("fchrvipconsumerid", thisForm.MainForm);
                sVipConsumerID = HandleEventHelper.GetControlValues(oControl, "ExLabel");

                if (gridds != null)
                {
                    DataTable dt = gridds.Tables["DTDetail"];
                    // A table with no rows at all, deleted ones included, rolls back and returns
                    // without saving or showing a message.
                    if (dt.Rows.Count == 0)
                    {
                        transaction.Rollback();
                        SqlAccess.Close(conn);
                        return;
                    }
                    //电话卡VipCode
                    strSql = string.Format("SELECT fchrVipCode FROM VipCodeCollate WHERE fchrvipconsumerid='{0}'", EscapeSqlValue(sVipConsumerID));
                    // Cards already linked to this consumer in VipCodeCollate. This read runs
                    // outside the transaction on SysPara.ConnectionString; the fchrVipcards read
                    // below goes through the transaction.
                    DataTable dtPhoneCode = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    //删除的Vipcode
                    strSql = string.Format("SELECT fchrVipcards FROM VIPConsumer WHERE fchrvipconsumerid='{0}'", EscapeSqlValue(sVipConsumerID));
                    object obj = SqlAccess.ExecuteScalar(transaction, CommandType.Text, strSql);
                    // Collects quoted codes such as ,'A01','B02'. It starts with the cards on the
                    // consumer's list that VipCodeCollate does not link to the consumer, and live
                    // grid codes are appended later. Example: list A01,A02 with collate row A01
                    // leaves ,'A02'.
                    StringBuilder sbDeleteVipCodeSql = new StringBuilder();
                    if (obj != null && !string.IsNullOrEmpty(Tools.GetStringColumnValue(obj)))
                    {
                        string[] arrStr = Tools.GetStringColumnValue(obj).Split(',');
                        if (arrStr.Length > 0)
                        {
                            if (dtPhoneCode != null && dtPhoneCode.Rows.Count > 0)
                            {
                                for (int i = 0; i < arrStr.Length; i++)
                                {
                                    string strfilter = "fchrVipCode = '" + EscapeSqlValue(arrStr[i]) + "'";
                                    DataRow[] drArr = dtPhoneCode.Select(strfilter);
                                    if (drArr.Length == 0)
                                    {
                                        sbDeleteVipCodeSql.AppendFormat(",'{0}'", arrStr[i]);
                                    }
                                }
                            }
                            else
                            {
                                // With no collate rows for this consumer, every card on the list
                                // is kept.
                                foreach (string str in arrStr)
                                {
                                    sbDeleteVipCodeSql.AppendFormat(",'{0}'", str);
                                }
                            }
                        }
                    }

                    //会员客户归并表中删除客户
                    if (dt.Select("", "", DataViewRowState.Deleted).Length == dt.Rows.Count)
                    {
                        // Reached only when every grid row is marked deleted. The consumer's list
                        // becomes just the cards kept above, with quotes stripped. Example: ,'A02'
                        // gives A02; nothing kept gives an empty list.
                        string delVipCards = string.Empty;
                        if (sbDeleteVipCodeSql.Length > 0)
                        {
                            delVipCards = sbDeleteVipCodeSql.ToString().Substring(1).Replace("'", "");
                        }
                        strSql = string.Format("UPDATE VIPConsumer SET fchrVipcards= '{1}',fbitExport=0 WHERE fchrVipConsumerID = '{0}'", EscapeSqlValue(sVipConsumerID), delVipCards);
                        SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                    }
                    // Unlinks every card from this consumer first, so cards deleted in the grid
                    // stay unlinked and live rows are linked again below.
                    strSql = string.Format("UPDATE VipCodeCollate set fchrvipconsumerid=null,fnarconsumername=null WHERE fchrvipconsumerid='{0}'"
                                , EscapeSqlValue(sVipConsumerID));
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                    isExportFalse = false;
                    // For each live row: when fbitUse is set, the card is first removed from other
                    // consumers' lists, as in InsertVipConsumerOfVipCodeCollate. Every live code
                    // is then appended to the collected list, and isExportFalse is set to request
                    // the relink.
                    foreach (DataRow drSave in dt.Rows)
                    {
                        if (drSave.RowState != DataRowState.Deleted)
                        {
                            sVipCode = Tools.GetStringColumnValue(drSave["fchrVipCode"]);

                            // A DBNull fbitUse makes Convert.ToBoolean throw, and the outer catch
                            // then rolls the whole save back.
                            if (Convert.ToBoolean(drSave["fbitUse"]))
                            {
                                string strvipcards = this.GetVipCards(sVipCode);
                                strSql = string.Format("UPDATE VIPConsumer SET fchrVipcards='{2}',fbitExport=0 WHERE fchrVipConsumerID IN (SELECT fchrVipConsumerID FROM VipCodeCollate WHERE fchrVipCode='{0}' AND fchrVipConsumerID<>'{1}')",
                                    EscapeSqlValue(sVipCode), EscapeSqlValue(sVipConsumerID), EscapeSqlValue(strvipcards));
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                            }
                            sbDeleteVipCodeSql.AppendFormat(",'{0}'", sVipCode);
                            isExportFalse = true;
                        }
                    }
                    if (isExportFalse)
                    {
                        // GetConsumerName reads on its own connection, outside this transaction,
                        // so it sees the committed name.
                        strConsumerName = GetConsumerName(sVipConsumerID);
                        // The collected list is normalised two ways. For the IN list, quotes are
                        // stripped and commas become ','. For the new fchrVipcards, quotes are
                        // only stripped. Example: ,'A02','B01' gives IN ('A02','B01') and
                        // fchrVipcards A02,B01. Both updates go in one batch, which also sets
                        // fbitProvide to 1.
                        string sVipSql = sbDeleteVipCodeSql.ToString().Substring(1);
                        strSql = string.Format("UPDATE VipCodeCollate SET fchrvipconsumerid='{0}',fnarconsumername='{1}' WHERE fchrVipCode IN ('{2}');UPDATE VipConsumer SET fbitExport=0, fbitProvide=1,fchrVipCards='{3}' WHERE fchrvipconsumerid='{0}'", EscapeSqlValue(sVipConsumerID), EscapeSqlValue(strConsumerName), sVipSql.Replace("'", "").Replace(",", "','"), sVipSql.Replace("'", ""));
                        SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSql);
                    }
                    // After the commit, an IEditForm main form has HasChanged cleared, and then
                    // RES_STR_INFO_0012 is shown.
                    transaction.Commit();
                    SqlAccess.Close(conn);

                    if ((thisForm.MainForm) is IEditForm)
                    {
                        (thisForm.MainForm as IEditForm).HasChanged = false;
                    }

                    RetailMessageBox.ShowInformation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0012);
                }
            }
            catch (Exception ex)
            {
                // Rolls back and closes on any error after the transaction starts. The message is
                // discarded.
                transaction.Rollback();
                SqlAccess.Close(conn);
#pragma warning disable
                ex.Message.ToString();
#pragma warning restore
            }
        }

        /// <summary>
        /// 包含指定的值
        /// </summary>
        /// <param name="arrStr"></param>
        /// <param name="str"></param>
        /// <returns></returns>
        private bool IsContent(string[] arrStr, string str)
        {
            // Linear scan with ordinal, case-sensitive string equality. An empty array gives
            // false.
            foreach (string s in arrStr)
            {
                if (s == str)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// UpdateFbitExportNO
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void UpdateFbitExportNO(object sender, ExternalMethodCallArgs args)
        {
            // A null sender skips everything. Otherwise it flips fbitExport from 1 to 0 for the
            // header consumer, so SelectVipConsumer will pick that consumer up for upload again.
            if (sender == null)
            {
                return;
            }
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            try
            {
                Control oControl = null;
                oControl = HandleEvent.FindControl("fchrvipconsumerid", thisForm.MainForm);
                string sVipConsumerID = HandleEventHelper.GetControlValues(oControl, "ExLabel");
                // The fbitExport='1' condition makes the update touch only rows currently flagged
                // as exported.
                string strSql = string.Format("update vipconsumer set fbitExport='0' where fchrvipconsumerid='{0}' and fbitExport='1'"
                    , EscapeSqlValue(sVipConsumerID));
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }
#region 
        /// <summary>
        /// 更改查询语句
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeSearchText(object sender, ExternalMethodCallArgs args)
        {
            // Rewrites the list form's WhereAs XML before the query runs. Ordinary Node elements
            // are copied, the apply-time range is reshaped, and the birthday, point, card-code and
            // no-purchase filters become InincludedSQL fragments. The result then goes through
            // ChangeVIPCustomDefineWhereAs.
            try
            {
                frmQuery frmSearch = sender as frmQuery;
                frmList frmRoot = frmSearch.InitForm.MainForm as frmList;
                string whereAs = frmRoot.WhereAs;
                // An empty filter is left unchanged.
                if (whereAs == "")
                {
                    return;
                }
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(whereAs);
                StringBuilder builder = new StringBuilder();
                builder.Append("<Where>");

                // Visits only direct Node children of the Where root. Each needs a Name attribute,
                // and range nodes also need Value and Value1; a missing one throws, the catch logs
                // it, and WhereAs keeps its old value.
                XmlNodeList nodelist = doc.SelectNodes("Where/Node");
                string vipcodeSQL = "";
                string birthSQL = "";
                string timeRangeSQL = "";
                bool showNullCustomer = false;
                foreach (XmlNode nodecurrent in nodelist)
                {
                    switch (nodecurrent.Attributes["Name"].Value)
                    {
                        // The card code becomes a contains match. A second fchrVipCode node would
                        // replace, not extend, the clause.
                        case "fchrVipCode":
                            vipcodeSQL = string.Format(" and fchrVipCode LIKE '%{0}%' ", EscapeSqlValue(nodecurrent.Attributes["Value"].Value.Trim()));
                            break;
                        // Year, month, day and points all feed birthSQL, joined by and, with four
                        // cases each. Both ends give BETWEEN. Only the upper end sets the lower
                        // end to 0 and also admits NULL. Only the lower end gives >= or NULL.
                        // Neither end gives 1=1. Example: Value empty, Value1 1990 gives
                        // (fintBirthdayYear between '0' and '1990' or fintBirthdayYear is NULL).
                        case "fintBirthdayYear":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }
                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("fintBirthdayYear between '{0}' and '{1}'"
                                        , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    // Writing 0 back changes only the parsed node. The new filter
                                    // is built from builder, and this node is not copied into it.
                                    nodecurrent.Attributes["Value"].Value = "0";
                                    birthSQL += string.Format("(fintBirthdayYear between '{0}' and '{1}' or fintBirthdayYear is NULL)"
                                      , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));

                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(fintBirthdayYear >= '{0}' or fintBirthdayYear is NULL)"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }

                        case "fintBirthdayMonth":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("fintBirthdayMonth between '{0}' and '{1}'"
                                        , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = "0";
                                    birthSQL += string.Format("(fintBirthdayMonth between '{0}' and '{1}' or fintBirthdayMonth is NULL)"
                                      , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(fintBirthdayMonth>='{0}' or fintBirthdayMonth is NULL)"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }
                        case "fintBirthdayDay":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("fintBirthdayDay between '{0}' and '{1}'"
                                       , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = "0";
                                    birthSQL += string.Format("(fintBirthdayDay between '{0}' and '{1}' or fintBirthdayDay is NULL)"
                                      , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(fintBirthdayDay >= '{0}'  or fintBirthdayDay is NULL)"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }
                        // Points use the same four cases but never admit NULL. A missing lower end
                        // becomes Int32.MinValue, -2147483648, so the test is effectively at most
                        // Value1.
                        case "flotPointBalance":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }
                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("flotPointBalance between '{0}' and '{1}'"
                                        , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = Int32.MinValue.ToString();
                                    birthSQL += string.Format("(flotPointBalance between '{0}' and '{1}')"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(flotPointBalance >= '{0}')"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }
                        // Excludes consumers with any RetailVouch whose fdtmDate falls in the
                        // range, via NOT IN. The end value gets 23:59:59 appended so the whole
                        // last day counts. Example: end value D is compared as D 23:59:59.
                        case "fdtmTimeRange":
                            {
                                timeRangeSQL += string.Format(@"and ViewVipConsumerList.fchrvipconsumerid not in (select RetailVouch.fchrVipConsumerID from  RetailVouch where fdtmDate between '{0}' and '{1}' and fchrvipconsumerid is not null)"
                                ,EscapeSqlValue(nodecurrent.Attributes["Value"].Value),EscapeSqlValue(nodecurrent.Attributes["Value1"].Value + " 23:59:59"));

                                break;
                            }
                        // This node only sets a flag. The time-range fragment is emitted only when
                        // the flag is set, whatever order the two nodes arrive in.
                        case "ShowNullCustomer":
                            {
                                showNullCustomer = true;
                                break;
                            }
                        // The apply-time node is rebuilt with its end extended to 23:59:59, in the
                        // same Node form the filter already uses.
                        case "fdtmApplyTime":
                            {
                                string dateRang = string.Format("<Node Name='fdtmApplyTime' Value='{0}' Value1='{1}' />"
                                    , nodecurrent.Attributes["Value"].Value, (nodecurrent.Attributes["Value1"].Value + " 23:59:59"));
                                builder.Append(dateRang);
                                break;
                            }

                        // Every other node is copied as its full outer XML.
                        default:
                            {
                                builder.Append(nodecurrent.OuterXml);
                                break;
                            }
                    }
                }
                // One InincludedSQL element is emitted on every path, holding the birthday/points
                // group in parentheses followed by the card-code clause. With no such nodes the
                // group is 1=1. Example: only card ABC gives Value="(1=1)  and fchrVipCode LIKE
                // '%ABC%' ".
                if (birthSQL != "")
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", birthSQL, vipcodeSQL));
                }
                else
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", "1=1", vipcodeSQL));
                }

                // The no-purchase fragment gets its own element, guarded by 1=1, and only when the
                // checkbox node was present.
                if (showNullCustomer)
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", "1=1", timeRangeSQL));
                }
                builder.Append("</Where>");
                string newWhereAs = builder.ToString();
                // Multi-select custom fields are converted last, on the rebuilt XML, so their
                // nodes here are still plain copies.
                newWhereAs=ChangeVIPCustomDefineWhereAs(newWhereAs);
                frmRoot.WhereAs = newWhereAs;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Turns Node filters on multi-select VIP custom fields into pattern-match SQL. Such nodes
        /// are removed, and one InincludedSQL element per field is appended to the root. When no
        /// node name contains fchrVIPCusDefine, or none of those fields is multi-input, the input
        /// string is returned unchanged.
        /// </summary>
        private string ChangeVIPCustomDefineWhereAs(string whereAs)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(whereAs);
            // The XPath searches the whole document, matching any Node whose Name contains the
            // text, not only direct children of Where.
            XmlNodeList nodelist = doc.SelectNodes("//Node[contains(@Name, 'fchrVIPCusDefine')]");
            if (nodelist.Count == 0)
            {
                return whereAs;
            }

            Hashtable hashNeedChange = new Hashtable();

            #region 移除多选框引起的节点
            foreach (XmlNode nodecurrent in nodelist)
            {
                string fieldName = nodecurrent.Attributes["Name"].Value;
                string selectedValues = nodecurrent.Attributes["Value"].Value;
                // Each field is judged against the cached RMUserDefBase rows; single-input custom
                // fields keep their nodes.
                bool isMultiInput = this.IsMultiInputVipCustomDefine(fieldName);
                if (isMultiInput)
                {
                    nodecurrent.ParentNode.RemoveChild(nodecurrent);
                    // Hashtable.Add throws on a repeated field name, so two nodes for the same
                    // multi-input field end in an exception, which reaches the caller's catch.
                    hashNeedChange.Add(fieldName, selectedValues);
                }
            }

            //检查是否有变化
            if (hashNeedChange.Count == 0)
            {
                return whereAs;
            }
            #endregion

            // Each appended element carries the OR expression for one field. Its value goes
            // through an XmlAttribute, so XML escaping is handled by the DOM.
            foreach (string key in hashNeedChange.Keys)
            {
                //生成sql from范围匹配的用户自定义字段
                string selectedValues = hashNeedChange[key].ToString();
                string whereSql = this.GetWhereSQLForVipCustomeDefine(key, selectedValues);
                XmlElement element = doc.CreateElement("InincludedSQL");
                XmlAttribute attr = doc.CreateAttribute("Value");
                attr.Value = whereSql;
                element.Attributes.Append(attr);
                doc.DocumentElement.AppendChild(element);
            }
            return doc.OuterXml;
        }

        /// <summary>
        /// Builds an OR of PATINDEX tests, one per non-empty selected value. Each test checks
        /// whether ,value, occurs in the field. Example: field F with values A,B gives
        /// ((patindex('%,' + 'A' + ',%', F) &gt; 0) or (patindex('%,' + 'B' + ',%', F) &gt; 0)) .
        /// </summary>
        private string GetWhereSQLForVipCustomeDefine(string fieldName, string selectedValues)
        {
            string[] selecteValueArr = selectedValues.Split(',');
            List<string> listCondition = new List<string>();            
            foreach (string strCurrValue in selecteValueArr)
            {
                //当前值不为空
                if (!string.IsNullOrEmpty(strCurrValue))
                {
                    // The value is escaped, but the field name is inserted as is; it comes from
                    // the Name attribute of the node.
                    string condition = string.Format("(patindex('%,' + '{0}' + ',%', {1}) > 0)"
                        , EscapeSqlValue(strCurrValue), fieldName);
                    listCondition.Add(condition);
                }
            }
            // Empty items from a doubled or trailing comma are skipped, so A,,B gives two
            // conditions, not three.
            string result = " (" + string.Join(" or ", listCondition.ToArray()) + ") ";
            return result;

        }

        /// <summary>
        /// Loads once the RMUserDefBase rows of the VIP consumer class whose fbitMultiInput is 1.
        /// If the load fails, it returns false and leaves the cache null, so the next call tries
        /// again.
        /// </summary>
        private bool IsMultiInputVipCustomDefine(string fieldName)
        {
            if (dtRMUserDefine == null)
            {
                string sql = "select * from dbo.RMUserDefBase where fchrClass='VIP客户' and fbitMultiInput = 1";
                try
                {
                    dtRMUserDefine = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                }
                catch (Exception e)
                {
                    Logger.WriteLine(e.Message);
                    return false;
                }
            }
            // Exact, case-sensitive comparison of fchrDicDbName with the field name.
            foreach (DataRow dr in dtRMUserDefine.Rows)
            {
                if (dr["fchrDicDbName"].ToString() == fieldName)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// 检查是否用过本会员码
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVipCodeUsed(object sender, ExternalMethodCallArgs args)
        {
            // Save check. It finds the reference control captioned RES_STR_INFO_0064 and reads its
            // card code. When VipCodeCollate links that card to a different consumer than the one
            // on the form, it asks RES_STR_INFO_0013 with that owner's name. No card, no link, or
            // the same consumer returns true; an exception returns false.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            try
            {
                string vipCode = "";
                // Controls are matched by type name and caption. If several match, the last one's
                // value wins.
                foreach (Control ctrl in thisForm.DetailForm.OwnValueControls.ControlsList)
                {
                    if (ctrl.GetType().Name == "RefControl")
                    {
                        if ((ctrl as RefControl).Caption == UFIDA_Retail_VipDoWith.RES_STR_INFO_0064)
                        {
                            vipCode = (ctrl as RefControl).ControlValue;
                        }
                    }
                }
                if (vipCode == "")
                {
                    return true;
                }
                string sql = string.Format("SELECT VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid FROM VipCodeCollate INNER JOIN VipConsumer ON VipCodeCollate.fchrvipconsumerid = VipConsumer.fchrvipconsumerid where VipCodeCollate.fchrVipCode='{0}'", EscapeSqlValue(vipCode));
                DataTable dtCode = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                string vipConsumerID = (HandleEventHelper.FindControl("fchrvipconsumerid", thisForm.DetailForm) as IValueControl).ControlValue;
                // Only the first joined row is compared. A link whose consumer is missing from
                // VipConsumer drops out of the inner join and counts as unused.
                if (dtCode != null && dtCode.Rows.Count > 0 && dtCode.Rows[0]["fchrvipconsumerid"].ToString() != vipConsumerID)
                {
                    string info = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0013, dtCode.Rows[0]["fnarconsumername"].ToString());
                    if (DialogResult.Yes == RetailMessageBox.ShowQuestion(info))
                    {
                        return true;
                    }
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
        }
#endregion

        /// <summary>
        /// 检查是否允许保存消费者信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVipPhoneUsed(object sender, ExternalMethodCallArgs args)
        {
            // Passes the form's mobile phone and consumer ID to OpenCheckVipPhoneUsed and returns
            // its answer. A missing control leaves its cast null, so the access throws, the
            // message is shown, and false is returned.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            try
            {
                Control eCtrl = HandleEventHelper.FindControl("fnarmobilephone", thisForm.DetailForm);
                IValueControl vc1 = eCtrl as IValueControl;
                Control eCtrl2 = HandleEventHelper.FindControl("fchrvipconsumerid", thisForm.DetailForm);
                IValueControl vc2 = eCtrl2 as IValueControl;
                return VIPOnlineOperater.OpenCheckVipPhoneUsed(vc1.ControlValue, vc2.ControlValue);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 检查是否允许保存消费者信息(U易联，正式服务器)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVipPhoneUsedForUEL(object sender, ExternalMethodCallArgs args)
        {
            // Runs the online phone-uniqueness check only when IsMobileCheckOnly and UEServer are
            // both on and BackSystem equals the one value tested below. Otherwise it logs the two
            // flags and allows the save.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;

            bool IsMobileCheckOnly = Tools.GetBoolSysPara("IsMobileCheckOnly");//是否校验手机号唯一性
            bool IsUEServer = Tools.GetBoolSysPara("UEServer");//是否上传正式U易联
            string BackSystem = Tools.GetStringSysPara("BackSystem"); //管理端系统版本
           
            // Example: both flags on but any other BackSystem value returns true at once, without
            // reading the form.
            if (!IsMobileCheckOnly || !IsUEServer || BackSystem != "U8SCM")
            {
                Logger.WriteLine("IsMobileCheckOnly:" + IsMobileCheckOnly.ToString() + "  IsUEServer:" + IsUEServer.ToString());
                return true;//未启用校验手机号唯一，或未开启U易联，或管理端为U9系统，后续正常使用U9的规则
            }
            try
            {
                Control phoneCtrl = HandleEventHelper.FindControl("fnarmobilephone", thisForm.DetailForm);
                IValueControl phonevc = phoneCtrl as IValueControl;

                Control idCtrl = HandleEventHelper.FindControl("fchrvipconsumerid", thisForm.DetailForm);

                // An empty phone blocks the save with a warning. The cursor is restored first so
                // the message is not shown under a wait cursor.
                if (string.IsNullOrEmpty(phonevc.ControlValue))
                {
                    CursorHelper.RestoreCursor();
                    string info = "启用U易联且校验手机号唯一时，必须输入手机号码！";
                    RetailMessageBox.ShowExclamation(info);
                    return false;
                }
                else
                {
                    // The wait cursor is set before the remote query, and each branch below
                    // restores it before returning.
                    CursorHelper.SetCursorWaiting();
                    DataSet returnds = new DataSet();
                    string msg = "";
                    //调用门店查询接口
                    int state = VIPOnlineOperater.QueryVIPConsumer(1, phonevc.ControlValue, phonevc.ControlValue, "", ref msg, ref returnds);
                    if (state == -1)
                    {
                        // Two exact messages allow the save: one saying no matching enabled VIP
                        // was found, and one saying the management server cannot be reached. Any
                        // other text blocks the save and is shown. The match is on the full text,
                        // so any other wording falls into the blocking branch.
                        Logger.WriteLine(msg);
                        //没找到符合适用机构、品牌、有效期和启用VIP客户！或者与服务器连接异常都允许新增
                        if (msg == "服务器上没有找到符合适用机构、品牌、有效期和已启用的VIP客户！")
                        {
                            CursorHelper.RestoreCursor();
                            Logger.WriteLine("找不到会员手机号，可以保存。");
                            return true;
                        }
                        else if (msg == "系统无法正常访问管理端服务器，请确保网络连接正常！")
                        {
                            CursorHelper.RestoreCursor();
                            Logger.WriteLine("断网情况下，可以保存。");
                            return true;
                        }
                        else
                        {
                            CursorHelper.RestoreCursor();
                            Logger.WriteLine("服务器返回异常，不能保存！");
                            RetailMessageBox.ShowExclamation(msg);
                            return false;
                        }
                    }
                    else
                    {
                        // Any returned row blocks the save. The consumer ID on the form is not
                        // compared with the rows found.
                        if (returnds.Tables[0].Rows.Count >= 1)
                        {
                            CursorHelper.RestoreCursor();
                            Logger.WriteLine("服务器上查找移动电话号码重复,不能保存！");
                            RetailMessageBox.ShowExclamation("服务器上查找移动电话号码重复,不能保存！");
                            return false;
                        }
                        else
                        {
                            CursorHelper.RestoreCursor();
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                return false;
            }
        }

        #region 
        /// <summary>
        /// 会员客户删除检查
        /// </summary>
        /// <param name="sender">发送者</param>
        /// <param name="args">参数-包含句柄</param>
        /// <returns>允许操作为真</returns>
        public bool CheckDeleteVipConsumer(object sender, ExternalMethodCallArgs args)
        {
            // Before a delete, refuses a current row already exported, with RES_STR_INFO_0015.
            // Otherwise it asks RES_STR_INFO_0016 and returns true only on OK.
            HandleEvent eventHandle = args.HandleEvent;
            try
            {
                ExUltraGrid grid = eventHandle.GetDataGrid();

                DataTable dtDetail = (grid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                if (grid == null || grid.CurrentRowIndex < 0)
                {
                    return false;
                }

                if (dtDetail == null || dtDetail.Rows.Count == 0)
                {
                    return false;
                }
                // fbitExport is compared as text: a bit value converts to True or False, and
                // DBNull to an empty string, which counts as not exported.
                string IfVipConsumerUpload = dtDetail.Rows[grid.CurrentRowIndex]["fbitExport"].ToString();
                if (IfVipConsumerUpload == "True")
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_VipDoWith.RES_STR_INFO_0015);
                    return false;
                }
                // ShowConfirm is checked against OK, not Yes, unlike the ShowQuestion prompts
                // elsewhere.
                if (RetailMessageBox.ShowConfirm(UFIDA_Retail_VipDoWith.RES_STR_INFO_0016) == DialogResult.OK)
                {
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 处理列表打印
        /// 1 解密
        /// </summary>
        /// <param name="sender">发送者</param>
        /// <param name="e">参数-包含数据</param>
        /// <returns>处理后的参数</returns>
        public DataSet ProcessDataTable(object sender, ReportEventArgs e)
        {
            // Before a list report prints, replaces the first table with a copy whose
            // fnarmobilephone values are decrypted with DESCryptoServiceHelper. On error a warning
            // is shown and e.DataSource is returned in whatever state it reached.
            try
            {                
                DataTable dt = e.DataSource.Tables[0];
                
                // Rows are changed on a copy. Tables.Clear then removes the original, and any
                // other tables, because a DataTable can belong to only one DataSet.
                DataTable dt2 = dt.Copy();
                for (int i = 0; i < dt2.Rows.Count; i++)
                {                                                                    
                    string phone = Tools.GetStringColumnValue(dt2.Rows[i]["fnarmobilephone"]);
                    phone = DESCryptoServiceHelper.Decrypt(phone);
                    dt2.Rows[i]["fnarmobilephone"] = phone;
                }
                // After this step the data set holds exactly one table, the decrypted copy.
                e.DataSource.Tables.Clear();
                e.DataSource.Tables.Add(dt2);            
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowWarning(ex.Message);
            }
            return e.DataSource;
        }

        /// <summary>
        /// 刷新grid数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void RefreshDataGrid(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent eventHandle = args.HandleEvent;
            try
            {
                // Decrypts fnarmobilephone in place for every DTDetail row, then binds the same
                // data set to the form grid so clear numbers are shown.
                ExUltraGrid grid = eventHandle.GetDataGrid();
                if (grid.DataSource != null)
                {
                    DataSet ds = grid.DataSource as DataSet;
                    // Assigning a value to an unchanged row marks it Modified, so these rows
                    // report changes afterwards.
                    for (int i = 0; i < ds.Tables["DTDetail"].Rows.Count; i++)
                    {
                        string phone = Tools.GetStringColumnValue(ds.Tables["DTDetail"].Rows[i]["fnarmobilephone"]);
                        phone = DESCryptoServiceHelper.Decrypt(phone);
                        ds.Tables["DTDetail"].Rows[i]["fnarmobilephone"] = phone;
                    }
                    (eventHandle.InitFormClass).DGrid.DataSource = ds;                    
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
            
        }

        /// <summary>
        /// 会员卡已被使用时，重置所属会员的导出状态
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeHasExportVipState(object sender, ExternalMethodCallArgs args)
        {
            // Finds the card-code reference by caption, as CheckVipCodeUsed does. It then looks up
            // the consumer VipCodeCollate links to that card and sets that consumer's fbitExport
            // to 0.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            try
            {
                string vipCode = "";
                foreach (Control ctrl in thisForm.DetailForm.OwnValueControls.ControlsList)
                {
                    if (ctrl.GetType().Name == "RefControl")
                    {
                        if ((ctrl as RefControl).Caption == UFIDA_Retail_VipDoWith.RES_STR_INFO_0064)
                        {
                            vipCode = (ctrl as RefControl).ControlValue;
                        }
                    }
                }
                if (vipCode == "")
                {
                    return;
                }
                // No card code, no collate row, or an empty consumer ID on the first row leaves
                // everything unchanged.
                string sql = string.Format("select fchrvipconsumerid from VipCodeCollate  where fchrVipCode='{0}'", EscapeSqlValue(vipCode));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Only the first collate row for the card is used.
                    if (dt.Rows[0]["fchrvipconsumerid"].ToString() == "")
                    {
                        return;
                    }
                    sql = string.Format("update VipConsumer set fbitExport=0 where fchrvipconsumerid='{0}'", EscapeSqlValue(dt.Rows[0]["fchrvipconsumerid"].ToString()));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);

                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 检查生日是否正确
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckBirthday(object sender, ExternalMethodCallArgs args)
        {
            // Checks month 1–12, day 1–31 and year 1900–2099 on the detail form, stopping at the
            // first failure. It then fills the hidden card-class ID. When the reference has both
            // RefID and RefNo, RefID is used. Otherwise the typed class name is looked up, and an
            // unknown name or a failed lookup warns RES_STR_INFO_0017 and returns false.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;

            Form frmRoot = (sender as Control).FindForm();

            try
            {
                string checkValue = "";

                // Each control is tested against all three names, so the checks run in control
                // order, not year-month-day. Blank fields pass through CheckValue.
                foreach (Control ctrl in thisForm.DetailForm.OwnValueControls.ControlsList)
                {
                    if (ctrl.GetType().Name == "ExTextBox")
                    {
                        if ((ctrl as ExTextBox).Name == "fintBirthdayMonth")
                        {
                            checkValue = (ctrl as ExTextBox).ControlValue;
                            if (!this.CheckValue(checkValue, 1, 12))
                            {
                                return false;
                            }
                        }
                    }

                    if (ctrl.GetType().Name == "ExTextBox")
                    {
                        if ((ctrl as ExTextBox).Name == "fintBirthdayDay")
                        {
                            checkValue = (ctrl as ExTextBox).ControlValue;
                            if (!this.CheckValue(checkValue, 1, 31))
                            {
                                return false;
                            }
                        }
                    }

                    if (ctrl.GetType().Name == "ExTextBox")
                    {
                        if ((ctrl as ExTextBox).Name == "fintBirthdayYear")
                        {
                            checkValue = (ctrl as ExTextBox).ControlValue;
                            if (!this.CheckValue(checkValue, 1900, 2099))
                            {
                                return false;
                            }
                        }
                    }
                }

                // The card-class controls are looked up on the sender's form, not on
                // thisForm.DetailForm.
                RefControl vipCardClass = HandleEventHelper.FindControl("fchrVIPCardClassName", frmRoot) as RefControl;
                ExTextBox tbVipCardClass = HandleEventHelper.FindControl("fchrVIPCardClassID", frmRoot) as ExTextBox;
                if (!vipCardClass.RefID.Equals("") && !vipCardClass.RefNo.Equals(""))
                {
                    tbVipCardClass.ControlValue = vipCardClass.RefID;
                }
                else
                {
                    // Exact name match. If several classes share the name, the first row's ID is
                    // taken.
                    string sql = string.Format("SELECT fchrVIPCardClassID FROM VIPCardClass where fchrVIPCardClassName='{0}'", EscapeSqlValue(vipCardClass.ControlValue));
                    try
                    {
                        DataTable dtVipCardClass = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                        if (dtVipCardClass.Rows.Count > 0)
                        {
                            tbVipCardClass.ControlValue = dtVipCardClass.Rows[0][0].ToString();
                        }
                        else
                        {
                            string info = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0017);
                            RetailMessageBox.ShowWarning(info);
                            return false;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine(ex.Message);
                        string info = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0017);
                        RetailMessageBox.ShowWarning(info);
                        return false;          
                    }                    
                }
                return true;
            }
            catch (Exception ex)
            {                
                Logger.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 检查范围值
        /// </summary>
        /// <param name="vaule"></param>
        /// <param name="startValue"></param>
        /// <param name="endValue"></param>
        /// <returns></returns>
        private bool CheckValue(string vaule ,int startValue, int endValue)
        {
            // Blank input passes. Text that is not an integer, or lies outside [startValue,
            // endValue], shows a warning and returns false.
            if (string.IsNullOrEmpty(vaule.Trim()))
            {
                return true;
            }

            try
            {
                // Convert.ToInt32 accepts only whole numbers here, so 12.5 or an empty-but-spaced
                // value mixed with letters fails into the catch.
                int birthdayDay = Convert.ToInt32(vaule.Trim());
                if (birthdayDay > endValue || birthdayDay < startValue)
                {
                    // The message is chosen by the bounds: startValue above 1000 selects the year
                    // text, endValue 31 the day text, anything else the month text. Example: 13
                    // against 1..12 shows RES_STR_INFO_0020 formatted with 1 and 12.
                    if (startValue > 1000)
                    {
                        string info = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0018, startValue, endValue);
                        RetailMessageBox.ShowWarning(info);
                    }
                    else if (endValue == 31)
                    {
                        string info = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0019, startValue, endValue);
                        RetailMessageBox.ShowWarning(info);
                    }
                    else
                    {
                        string info = string.Format(UFIDA_Retail_VipDoWith.RES_STR_INFO_0020, startValue, endValue);
                        RetailMessageBox.ShowWarning(info);
                    }
                    return false;
                }
            }
            catch
            {
                if (startValue > 1000)
                {
                    string info = UFIDA_Retail_VipDoWith.RES_STR_INFO_0027;
                    RetailMessageBox.ShowWarning(info);
                }
                else if (endValue == 31)
                {
                    string info = UFIDA_Retail_VipDoWith.RES_STR_INFO_0028;
                    RetailMessageBox.ShowWarning(info);
                }
                else
                {
                    string info = UFIDA_Retail_VipDoWith.RES_STR_INFO_0029;
                    RetailMessageBox.ShowWarning(info);
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// 会员消费查询
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void VipConsumer(object sender, ExternalMethodCallArgs args)
        {
            // Opens the consumption view for the current list row.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            string sVipconsumerID = "";
            // 获取Document
            Type type = thisForm.ListGrid.GetType();
            // DataSource and CurrentRowIndex are read from ListGrid by reflection on its runtime
            // type. CurrentRowIndex must return an object array whose first item holds the row
            // index.
            DataSet ds = (DataSet)type.InvokeMember("DataSource", BindingFlags.GetProperty, null, thisForm.ListGrid, null);
            object[] id = (object[])type.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, thisForm.ListGrid, null);
            int rowindex = int.Parse(id[0].ToString());
            // The index is read before this check. A null data set, no tables, or an empty
            // DTDetail shows RES_STR_INFO_0021 instead.
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0021);
                return;
            }
            sVipconsumerID = ds.Tables[ApplicationConstraints.DetailTableName].Rows[rowindex]["fchrvipconsumerid"].ToString();
            // The consumer ID reaches the dialog through StrVipConsumer, and the dialog is shown
            // modally, centred on its parent.
            frmVipConsumer frm = new frmVipConsumer();
            frm.StrVipConsumer = sVipconsumerID;
            frm.StartPosition = FormStartPosition.CenterParent;
            frm.ShowDialog();
        }

        /// <summary>
        /// 显示时间范围
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ShowTimeRange(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            // Shows or hides the no-purchase date range on the query form according to the
            // ShowNullCustomer checkbox.
            Form frmRoot = (sender as Control).FindForm();

            ExCheckBox showTimeRange = HandleEventHelper.FindControl("ShowNullCustomer", frmRoot) as ExCheckBox;
            ExDatePickerRang timeRange = HandleEventHelper.FindControl("fdtmTimeRange", frmRoot) as ExDatePickerRang;

            // Checked: the range goes just below the checkbox, takes its width and a height of
            // 200, and the form grows by 30. Cleared: the form shrinks by 30 and the range
            // collapses to 0 by 0. The form height moves by 30 on every call.
            if (showTimeRange.Checked)
            {
                timeRange.Top = showTimeRange.Bottom + showTimeRange.Margin.Bottom;
                timeRange.Width = showTimeRange.Width;
                timeRange.Height = 200;
                frmRoot.Height += 30;
            }
            else
            {
                frmRoot.Height -= 30;
                timeRange.Width = 0;
                timeRange.Height = 0;
            }            
        }

        /// <summary>
        /// test
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void Test(object sender, ExternalMethodCallArgs args)
        {
            // Subscribes queryForm_Querying to the query form's Querying event. Each call adds
            // another subscription.
            frmQuery frmSearch = sender as frmQuery;
            frmSearch.Querying += new EventHandler(queryForm_Querying);
        }

        private void queryForm_Querying(object sender, EventArgs e)
        {
            // When a query runs, removes the date-range control from the form if the
            // ShowNullCustomer checkbox is unchecked. It then opens a card scanner that feeds
            // scanned codes into the fchrVipCode reference.
            bool removeChange = false;
            foreach (Control x in ((Control)sender).Controls)
            {
                // Names are matched ignoring case. The removal happens only when the checkbox
                // comes before the range control in Controls, because removeChange is set while
                // iterating.
                if (x.Name.Equals("ShowNullCustomer", StringComparison.CurrentCultureIgnoreCase))
                {
                    if (!(x as ExCheckBox).Checked)
                    {
                        removeChange = true;
                    }
                }
                if (x.Name.Equals("fdtmTimeRange", StringComparison.CurrentCultureIgnoreCase))
                {
                    if (removeChange)
                    {
                        ((Control)sender).Controls.Remove(x);
                    }
                }

            }
            frmQuery frmSearch = sender as frmQuery;
            RefControl rcVipCode = HandleEventHelper.FindControl("fchrVipCode", frmSearch) as RefControl;
            if (rcVipCode == null)
            {
                return;
            }

            // A new scanner is created on every Querying call. Nothing is wired when
            // OpenCardScanner leaves it unopened.
            CardScanner cs = new CardScanner();
            if (cs != null)
            {
                cs.OpenCardScanner();
                if (cs.IsOpened)
                {
                    // Scans are taken only while the card text box is enabled and has focus.
                    cs.cardScanningEvent += () =>
                    {
                        return rcVipCode.TextBox.Enabled && rcVipCode.TextBox.Focused;
                    };
                    // A scanned code is written as the reference's value.
                    cs.cardScannedEvent += (cardCode) =>
                    {
                        rcVipCode.ControlValue = cardCode;
                    };
                    // Emptying the text box makes the scanner drop its remembered code, so the
                    // same card can be scanned again.
                    rcVipCode.TextBox.TextChanged += (s, args) =>
                    {
                        if (rcVipCode.TextBox.TextLength == 0)
                        {
                            cs.ClearOldCardCode();
                        }
                    };
                    // The scanner is closed with the query form.
                    frmSearch.FormClosing += (s, args) =>
                    {
                        cs.CloseCardScanner();
                    };
                }
            }
        }

        public void ClearValue(object sender, ExternalMethodCallArgs args)
        {
            // Blanks the card-class reference and the three birthday boxes on the sender's form. A
            // missing control leaves its cast null, and the assignment throws to the caller, since
            // nothing here catches.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            Form frmRoot = (sender as Control).FindForm();

            RefControl rfvipcardclass = HandleEventHelper.FindControl("fchrVIPCardClassName", frmRoot) as RefControl;
            ExTextBox tbyear = HandleEventHelper.FindControl("fintBirthdayYear", frmRoot) as ExTextBox;
            ExTextBox tbMonth = HandleEventHelper.FindControl("fintBirthdayMonth", frmRoot) as ExTextBox;
            ExTextBox tbDay = HandleEventHelper.FindControl("fintBirthdayDay", frmRoot) as ExTextBox;
            rfvipcardclass.ControlValue = "";
            tbyear.ControlValue = "";
            tbMonth.ControlValue = "";
            tbDay.ControlValue = "";


        }


        public void ChangeSearchTextForNotice(object sender, ExternalMethodCallArgs args)
        {
            // Same rewrite as ChangeSearchText, but for the notice main form frmMain. It adds one
            // node, fchrVipCodeBalance, which becomes a card-code range in its own InincludedSQL
            // element.
            try
            {
                frmQuery frmSearch = sender as frmQuery;
                frmMain frmRoot = frmSearch.InitForm.MainForm as frmMain;
                string whereAs = frmRoot.WhereAs;
                if(whereAs == "")
                {
                    return;
                }
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(whereAs);
                StringBuilder builder = new StringBuilder();
                builder.Append("<Where>");

                XmlNodeList nodelist = doc.SelectNodes("Where/Node");
                string vipcodeSQL = "";
                string vipcodeBalanceSQL = "";
                string birthSQL = "";
                string timeRangeSQL = "";
                bool showNullCustomer = false;
                foreach (XmlNode nodecurrent in nodelist)
                {
                    switch (nodecurrent.Attributes["Name"].Value)
                    {
                        case "fchrVipCode":
                            vipcodeSQL = string.Format(" and fchrVipCode LIKE '%{0}%' ", EscapeSqlValue(nodecurrent.Attributes["Value"].Value.Trim()));
                            break;
                        // Always adds " and " first. With both ends empty it adds 1=1 and breaks
                        // out of the switch; otherwise execution continues to the BETWEEN below.
                        case "fchrVipCodeBalance":
                            {
                                vipcodeBalanceSQL += " and ";
                                if (nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    vipcodeBalanceSQL += "1=1";
                                    break;
                                }
                            }
                            // Codes are compared as strings, so the range is alphabetical.
                            // Example: A100 to A199 gives  and fchrVipCode between 'A100' and
                            // 'A199', emitted later as (1=1) followed by that text.
                            vipcodeBalanceSQL += string.Format("fchrVipCode between '{0}' and '{1}'", EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                            break;
                        case "fintBirthdayYear":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }
                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("fintBirthdayYear between '{0}' and '{1}'"
                                        , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = "0";
                                    birthSQL += string.Format("(fintBirthdayYear between '{0}' and '{1}' or fintBirthdayYear is NULL)"
                                      , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));

                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(fintBirthdayYear >= '{0}' or fintBirthdayYear is NULL)"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }

                        case "fintBirthdayMonth":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("fintBirthdayMonth between '{0}' and '{1}'"
                                        , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }


                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = "0";
                                    birthSQL += string.Format("(fintBirthdayMonth between '{0}' and '{1}' or fintBirthdayMonth is NULL)"
                                      , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(fintBirthdayMonth>='{0}' or fintBirthdayMonth is NULL)"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }
                        case "fintBirthdayDay":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("fintBirthdayDay between '{0}' and '{1}'"
                                       , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = "0";
                                    birthSQL += string.Format("(fintBirthdayDay between '{0}' and '{1}' or fintBirthdayDay is NULL)"
                                      , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(fintBirthdayDay >= '{0}'  or fintBirthdayDay is NULL)"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }
                        case "flotPointBalance":
                            {
                                if (birthSQL.Length > 0)
                                {
                                    birthSQL += " and ";
                                }
                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("flotPointBalance between '{0}' and '{1}'"
                                        , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (nodecurrent.Attributes["Value"].Value.Equals("") && !nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    nodecurrent.Attributes["Value"].Value = Int32.MinValue.ToString();
                                    birthSQL += string.Format("(flotPointBalance between '{0}' and '{1}')"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value), EscapeSqlValue(nodecurrent.Attributes["Value1"].Value));
                                    break;
                                }

                                if (!nodecurrent.Attributes["Value"].Value.Equals("") && nodecurrent.Attributes["Value1"].Value.Equals(""))
                                {
                                    birthSQL += string.Format("(flotPointBalance >= '{0}')"
                                     , EscapeSqlValue(nodecurrent.Attributes["Value"].Value));
                                    break;
                                }
                                birthSQL += "1=1";
                                break;
                            }
                        case "fdtmTimeRange":
                            {
                                timeRangeSQL += string.Format(@"and ViewVipConsumerList.fchrvipconsumerid not in (select RetailVouch.fchrVipConsumerID from  RetailVouch where fdtmDate between '{0}' and '{1}' and fchrvipconsumerid is not null)"
                                ,EscapeSqlValue(nodecurrent.Attributes["Value"].Value),EscapeSqlValue(nodecurrent.Attributes["Value1"].Value + " 23:59:59"));

                                break;
                            }
                        case "ShowNullCustomer":
                            {
                                showNullCustomer = true;
                                break;
                            }
                        case "fdtmApplyTime":
                            {
                                string dateRang = string.Format("<Node Name='fdtmApplyTime' Value='{0}' Value1='{1}' />"
                                    , nodecurrent.Attributes["Value"].Value, (nodecurrent.Attributes["Value1"].Value + " 23:59:59"));
                                builder.Append(dateRang);
                                break;
                            }

                        default:
                            {
                                builder.Append(nodecurrent.OuterXml);
                                break;
                            }
                    }
                }
                if (birthSQL != "")
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", birthSQL, vipcodeSQL));
                }
                else
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", "1=1", vipcodeSQL));
                }

                if (showNullCustomer)
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", "1=1", timeRangeSQL));
                }
                // Emitted whenever a balance node was present, including the 1=1 case.
                if (vipcodeBalanceSQL != "")
                {
                    builder.Append(string.Format("<InincludedSQL Value=\"({0}) {1}\" />", "1=1", vipcodeBalanceSQL));
                }
                builder.Append("</Where>");
                string newWhereAs = builder.ToString();
                newWhereAs = ChangeVIPCustomDefineWhereAs(newWhereAs);
                frmRoot.WhereAs = newWhereAs;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        /// <summary>
        /// 会员通知发布时间与当前系统时间比较
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool PublishTimeCompareToNow(object sender, ExternalMethodCallArgs args)
        {
            // Reads the date control named by the DateControlName attribute of the hook's config
            // node. Returns true only if that date is later than the current local time. A past or
            // equal time, an unparsable value, or any lookup failure gives false and shows
            // RES_STR_INFO_0022.
            bool result = false;
            try
            {
                string datecontrolName = args.ConfigNode.Attributes["DateControlName"].Value;

                Control ctrl = sender as Control;
                Form frmRoot = ctrl.FindForm();

                IValueControl dateControl = HandleEventHelper.FindControl(datecontrolName, frmRoot) as IValueControl;
                // Convert.ToDateTime parses using the current culture, so the control's text must
                // be in a format that culture accepts.
                DateTime date = Convert.ToDateTime(dateControl.ControlValue);

                // DateTime.Compare is positive only when date is later. Equal to the millisecond
                // still counts as not in the future.
                int resultInt = DateTime.Compare(date, DateTime.Now);

                if (resultInt > 0)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }

            }
            catch
            {
                result = false;
            }
            if (!result)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0022);
            }
            return result;
        }

        /// <summary>
        /// 编辑会员通知内容
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void EditeNoticeContent(object sender, ExternalMethodCallArgs args)
        {
            // Opens FrmVIPNotices with the text box content. On OK, the edited content is written
            // back through SetControlProperty instead of assigning ControlValue directly.
            ExTextBox tbContent = sender as ExTextBox;
            string vipContent = tbContent.ControlValue;
            FrmVIPNotices frm = new FrmVIPNotices();
            frm.VIPNoticeContent = vipContent;
            frm.ShowDialog();
            if (frm.DialogResult == DialogResult.OK)
            {
                // SetControlProperty is given the text box and the property name, so the change
                // goes through the event handle.
                args.HandleEvent.SetControlProperty(tbContent, "ControlValue", frm.VIPNoticeContent);

            }
        }

        /// <summary>
        /// 检查处理方案内容格式是否规范
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckNoticeContent(object sender, ExternalMethodCallArgs args)
        {
            // Reads the DateControlName config attribute to find the content text box. A missing
            // box counts as invalid and shows RES_STR_INFO_0006.
            bool result = false;
            string contentControlName = args.ConfigNode.Attributes["DateControlName"].Value;

            Control ctrl = sender as Control;
            Form frmRoot = ctrl.FindForm();

            ExTextBox tbContent = HandleEventHelper.FindControl(contentControlName, frmRoot) as ExTextBox;

            if (tbContent != null)
            {
                FrmVIPNotices frm = new FrmVIPNotices();

                frm.VIPNoticeContent = tbContent.ControlValue;
                // The dialog is only constructed, never shown. CheckCententLength judges the
                // content assigned to it.
                result = frm.CheckCententLength();

            }
            if (!result)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0006);
            }
            return result;

        }

        public void VipConsumerIDChanged(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Only ever enables the card-class reference, never disables it.
                Form frmRoot = (sender as Control).FindForm();
                // Both conditions are needed: the form caption must equal the fixed edit caption,
                // and the StoreAllowAppointVIPClass parameter must be on.
                if(frmRoot.Text.Equals("修改") && SysPara.GetBoolean("StoreAllowAppointVIPClass"))
                {
                    RefControl fchrVIPCardClassName = HandleEventHelper.FindControl("fchrVIPCardClassName",frmRoot) as RefControl;
                    fchrVIPCardClassName.EnableControl = "true";
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("UFIDA.Retail.VipDoWith.VipDoWith.VipConsumerIDChanged:" + ex.Message);
            }
        }

        public void ChangeVipCodeEnable(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Form frmRoot = (sender as Control).FindForm();
                RefControl fchrVIPCardClassName = HandleEventHelper.FindControl("fchrVIPCardClassName", frmRoot) as RefControl;

                // If either reference is missing, the hook returns quietly.
                if (fchrVIPCardClassName == null)
                {
                    return;
                }

                // The class ID comes from SelectForm.RefID of the card-class reference. The query
                // runs on the SysConn connection string.
                string sql = string.Format(@"SELECT fintCard FROM VIPCardClass WHERE fchrVIPCardClassID = '{0}'"
                    , EscapeSqlValue(fchrVIPCardClassName.SelectForm.RefID));
                object obj = SqlAccess.ExecuteScalar(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, sql);

                RefControl fchrVIPCode = HandleEventHelper.FindControl("fchrVipCode", frmRoot) as RefControl;
                if(fchrVIPCode == null)
                {
                    return;
                }
                if (Tools.GetIntColumnValue(obj) == 1)
                {
                    fchrVIPCode.EnableControl = "true";
                }
                else
                { 
                    fchrVIPCode.EnableControl = "true";
                }
                

            }
            catch (Exception ex)
            {
                Logger.WriteLine("VipDoWith.ChangeVipCodeEnable Exception:" + ex.Message);
            }
        }

        public bool CheckVipCode(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("UFIDA.Retail.VipDoWith.VipDoWith.VipConsumerIDChanged:" + ex.Message);
                return false;
            }
        }
        #endregion
        /// <summary>
        /// 检查会员信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVipConsumerAllowGetCard(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent eventHandle = args.HandleEvent;
            try
            {
                // Allows the action only when the list has a current row and DTDetail has rows.
                // Otherwise it warns with RES_STR_INFO_0023 or RES_STR_INFO_0024. Exceptions are
                // logged and return false.
                ExUltraGrid grid = eventHandle.GetDataGrid();
                DataTable dtDetail = (grid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                if (grid == null || grid.CurrentRowIndex < 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0023);
                    return false;
                }
                if (dtDetail == null || dtDetail.Rows.Count == 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0024);
                    return false;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 重载VIP客户编辑界面,
        /// 扫描会员卡的时候，自动激活Ref控件的下拉框，并给控件赋值, 
        /// 并自动下一步
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void InitFrmDetail(object sender, ExternalMethodCallArgs args)
        {
            // Hooks the consumer edit form when it loads. It subscribes
            // SaveVIPConsumerInfoToOnline to the finish button, then attaches a card scanner to
            // the card-code reference and the fchrElectVipName box.
            frmDetail frmRoot = sender as frmDetail;

            // Subscribed before the fchrVipCode check, so the upload is wired even on a form
            // without the card reference.
            frmRoot.CommandButtons.onAfterFinishClick += new CustomEventHandler(SaveVIPConsumerInfoToOnline);

            RefControl rcVipCode = HandleEventHelper.FindControl("fchrVipCode", frmRoot) as RefControl;
            ExTextBox electVipName = HandleEventHelper.FindControl("fchrElectVipName", frmRoot) as ExTextBox;
            if (rcVipCode == null)
            {
                return;
            }

            // A new scanner is opened per form. The handlers below are attached only when it
            // reports IsOpened.
            CardScanner cs = new CardScanner();
            if (cs != null)
            {
                cs.OpenCardScanner();
                if (cs.IsOpened)
                {
                    cs.cardScanningEvent += () =>
                    {
                        // Scans are taken while either box is enabled and focused.
                        return ((rcVipCode.TextBox.Enabled && rcVipCode.TextBox.Focused) || (electVipName.TextBox.Enabled && electVipName.TextBox.Focused));
                        
                    };
                    cs.cardScannedEvent += (cardCode) =>
                    {
                        if (rcVipCode.TextBox.Focused)
                        {
                            rcVipCode.ControlValue = cardCode;
                            // The code goes to whichever box has focus. SendKeys.Send with {Tab}
                            // then queues a Tab keystroke, moving focus to the next field as a
                            // typed Tab would.
                            SendKeys.Send("{Tab}");
                        }
                        else if (electVipName.TextBox.Focused)
                        {
                            electVipName.ControlValue = cardCode;
                            SendKeys.Send("{Tab}");
                        }
                        
                    };
                    // Only emptying the card reference's text box resets the scanner's remembered
                    // code.
                    rcVipCode.TextBox.TextChanged += (s, e) =>
                    {
                        if (rcVipCode.TextBox.TextLength == 0)
                        {
                            cs.ClearOldCardCode();
                        }
                    };
                    // The scanner is released when the edit form closes.
                    frmRoot.FormClosing += (s, e) =>
                    {
                        cs.CloseCardScanner();
                    };
                }
            }
        }

        /// <summary>
        /// 当手机号为空或非11位时，询问是否继续(内地)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public bool CheckMobile(object sender, ExternalMethodCallArgs args)
        {
            try
            {                
                // Applies only when the form caption matches RES_STR_INFO_0069 or
                // RES_STR_INFO_0070; other forms pass. An empty phone passes.
                Form frmRoot = (sender as Control).FindForm();

                if (frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0070) || frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0069))
                {
                    IValueControl ctrl = HandleEventHelper.FindControl("fnarmobilephone", frmRoot) as IValueControl;
                    if (ctrl == null)
                    {
                        if (RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0026) == DialogResult.No)
                        {
                            return false;
                        }
                    }
                    string strMoblie = ctrl.ControlValue;                                                                  

                    if (!string.IsNullOrEmpty(strMoblie))
                    {     
                        
                        // Three tests on a non-empty phone: all digits, a leading 1, and exactly
                        // 11 characters. Example: a 10-digit number starting with 1 fails the
                        // length test and asks RES_STR_INFO_0026; No cancels.
                        if (!Tools.IsNumber(strMoblie) || !strMoblie.StartsWith("1") || strMoblie.Length !=11)
                        {
                            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_VipDoWith.RES_STR_INFO_0026) == DialogResult.No)
                            {
                                return false;
                            }
                        }           
                    }                    
                }
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("UFIDA.Retail.VipDoWith.VipDoWith.VipConsumerIDChanged:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 发送验证码到会员输入的手机号
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool GetPhoneVerifiCode(object sender, ExternalMethodCallArgs args)
        {
            // On the two captioned forms, checks that a phone is entered and, using CheckMobile's
            // rule, asks for confirmation on a doubtful number. It then requests an SMS code
            // through GetVerifiCodeToPhone. On success, the returned code and the phone are stored
            // in the ExVerifiControl, where CheckVerifiCode later compares them.
            HandleEvent eventHandle = args.HandleEvent;
            Init thisForm = eventHandle.InitFormClass;
            try
            {
                string strMsg = "";              
                Form frmRoot = (sender as Control).FindForm();

                if (frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0070) || frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0069))
                {

                    ExTextBox ctrlPhone = HandleEventHelper.FindControl("fnarmobilephone", frmRoot) as ExTextBox;
                    ExVerifiControl ctrlVerifiCode = (ExVerifiControl)HandleEventHelper.FindControl("VerifiCode", frmRoot);

                    // A missing or empty phone warns, resets IsSendOver, focuses the phone box,
                    // and returns false.
                    if (ctrlPhone == null || string.IsNullOrEmpty(ctrlPhone.ControlValue))
                    {
                        RetailMessageBox.ShowWarning("请先输入移动电话号码。");
                        if (ctrlVerifiCode != null)
                        {
                            ctrlVerifiCode.IsSendOver = false;
                        }
                        if (ctrlPhone != null)
                        {
                            ctrlPhone.SetFocus();
                        }
                        return false;
                    }

                    string strMoblie = ctrlPhone.ControlValue;
                    if (!string.IsNullOrEmpty(strMoblie))
                    {

                        // Declining here resets IsSendOver, so the control does not treat a code
                        // as sent.
                        if (!Tools.IsNumber(strMoblie) || !strMoblie.StartsWith("1") || strMoblie.Length != 11)
                        {
                            if (RetailMessageBox.ShowQuestion("移动电话号码可能不正确，是否继续发送验证码？") == DialogResult.No)
                            {
                                ctrlVerifiCode.IsSendOver = false;
                                return false;
                            }
                        }
                    } 

                    // The request uses mode 1. On success strMsg holds the code. A false result
                    // leaves the control unchanged, and the method still returns true.
                    if (VIPOnlineOperater.GetVerifiCodeToPhone(strMoblie, "1", ref strMsg))
                    {
                
                        if (ctrlVerifiCode == null)
                        {
                            return false;
                        }
                        // VerifiPhone pins the stored code to this number, so CheckVerifiCode can
                        // detect a later phone change.
                        ctrlVerifiCode.IsSendOver = true;
                        ctrlVerifiCode.VerificationCode = strMsg;
                        ctrlVerifiCode.VerifiPhone = strMoblie;                        
                    }
            
                }
                return true;
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowException(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// 检查输入的验证码是否正确(内地)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVerifiCode(object sender, ExternalMethodCallArgs args)
        {
            // When VIPMoblieSendCheck is off, the check is skipped and returns true. A form
            // without the VerifiCode control returns false.
            bool IsCheck = Tools.GetBoolSysPara("VIPMoblieSendCheck");
            if (!IsCheck)
            {
                Logger.WriteLine("VIPMoblieSendCheck:" + IsCheck.ToString());
                return true;
            }
            Form frmRoot = (sender as Control).FindForm();
            ExVerifiControl ctrlVerifiCode = (ExVerifiControl)HandleEventHelper.FindControl("VerifiCode", frmRoot);
            if (ctrlVerifiCode == null)
            {
                return false;
            }
            Control ctrl = HandleEventHelper.FindControl("fnarmobilephone", frmRoot);
            ExTextBox ctrlPhone = ctrl as ExTextBox;
            string phone = ctrlPhone.ControlValue;

            // Any caption other than the two checked here falls through to return false.
            if (frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0070) || frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0069))
            {
                if (frmRoot.Text.Equals(UFIDA_Retail_VipDoWith.RES_STR_INFO_0070))
                {
                    try
                    {
                        Control ctrl1 = HandleEventHelper.FindControl("fchrvipconsumerid", frmRoot);
                        IValueControl idvc = ctrl1 as IValueControl;
                        string vip = idvc.ControlValue;
                        //转密文处理
                        string phone2 = DESCryptoServiceHelper.Encrypt(phone.Trim().Replace("'", "''"));
                        string sql1 = string.Format(@"SELECT fnarconsumername FROM VipConsumer WHERE (fnarmobilephone='{0}' OR fnarmobilephone='{1}') ",
                            EscapeSqlValue(phone), EscapeSqlValue(phone2), vip);
                        sql1 = sql1 + "AND fchrvipconsumerid = '" + EscapeSqlValue(vip) + "'";
                        DataTable dtConsumerName = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql1);
                        // No matching row falls through to the code checks below.
                        if (dtConsumerName != null && dtConsumerName.Rows.Count > 0)
                        {
                            return true;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine("UFIDA.Retail.VipDoWith.VipDoWith.CheckVerifiCode:" + ex.Message);
                        return false;
                    }
                }

                // Checks run in order: phone present, code present, phone unchanged since sending,
                // and code equal to the stored one. The first failure warns and moves focus.
                if (ctrlPhone.ControlValue.ToString().Equals(""))
                {
                    RetailMessageBox.ShowWarning("请先输入移动电话号码！");
                    ctrlPhone.SetFocus();
                    return false;
                }
                if (ctrlVerifiCode.ControlValue.ToString().Equals(""))
                {
                    RetailMessageBox.ShowWarning("请输入短信验证码！");
                    ctrlVerifiCode.SetFocus();
                    return false;
                }
                // Editing the phone after the code was sent fails here, so a new code must be
                // requested for the new number.
                if (ctrlVerifiCode.VerifiPhone.ToString() != phone)
                {
                    RetailMessageBox.ShowWarning("手机号发生变化，与验证的手机号不一致！");
                    ctrlPhone.SetFocus();
                    return false;
                }
                // The typed code must equal the stored one exactly, case included.
                if (ctrlVerifiCode.VerificationCode.ToString() != ctrlVerifiCode.ControlValue.ToString())
                {
                    RetailMessageBox.ShowWarning("您输入的验证码错误，请重新输入！");
                    ctrlVerifiCode.SetFocus();
                    return false;
                }
                return true;
            }
            // Reached only when the form caption is neither of the two checked ones.
            return false;
        }
        
    }
    
}

/*
 * Looks up a VIP member for the current sale and loads the result into the form. The lookup key is
 * the text in the VIP search box, a consumer id already set on the form, or the member of a held
 * bill. CheckOtherNumber queries the local database first: through a stored procedure when no
 * consumer id is known, or a direct join on the consumer id otherwise. One row is used directly,
 * several rows go to a selection step, and no rows can lead to an online lookup. Once a member is
 * known it calls OnLineVipPoint, which in online-point mode gets the balance from the server, adds
 * points from local sales not yet exported, and writes the point counters back to VipConsumer. The
 * two methods share form fields such as fchrVipConsumerID, fchrCodeSelected, fchrPointBalance,
 * dtPoint, iBalance and objDs. A refresh call to OnLineVipPoint reuses the dtPoint filled by an
 * earlier call made without refresh.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Discount;


namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormRetail : System.Windows.Forms.Form, UFIDA.Retail.Interfaces.ICheckableForm, IDataWindow
    {
        /// <summary>
        /// 会员查询
        /// </summary>
        public bool CheckOtherNumber(bool isRefresh)
        {
            //获取会员卡类类型
            string strCardAgency = string.Empty;//卡号加密
            string strOldCard = string.Empty;//促销卡
            string straccountValue = string.Empty;//物理卡
            // The encrypted and raw full-text keys are filled only when the VIPCardMode parameter
            // is not "1"; otherwise both stay empty and the search relies on the account value and
            // the consumer id.
            if (Tools.GetStringSysPara("VIPCardMode") != "1")
            {
                // The DES helper encrypts the text after trimming and after single quotes are
                // doubled, so the encrypted key is built from the quoted form of the input.
                strCardAgency = UFIDA.Retail.Utility.DESCryptoServiceHelper.Encrypt(this.VipSearchTxt.TextBox.TextBox.Text.Trim().Replace("'", "''"));
                // Keeps the whole trimmed input, commas included, as the raw card key; for input
                // "8001,8002" this stays "8001,8002".
                strOldCard = this.VipSearchTxt.TextBox.TextBox.Text.Trim().Replace("'", "''");
            }
            // Takes only the part before the first comma, so "8001,8002" gives "8001". This one is
            // filled whatever the card mode is.
            straccountValue = this.VipSearchTxt.TextBox.TextBox.Text.Trim().Split(',')[0].Replace("'", "''");

            //输入为空，弹出提示信息
            if (string.IsNullOrEmpty(straccountValue) && string.IsNullOrEmpty(strOldCard) && string.IsNullOrEmpty(fchrVipConsumerID) && string.IsNullOrEmpty(fchrCodeSelected))
            {
                // Reached only when all four possible keys are empty, so there is nothing to
                // search by; the user sees message VIP0010 and the lookup fails.
                ItemData.MessageBox("VIP折扣", "VIP0010");
                return false;
            }

            //判断是否是联网，如果联网查询结果计算积分，判断是否是联网操作
            if (VIPOnlineOperater.IsVIPOnline())
            {
                //联网,查询数据库是否认证成功，查询不到余额，提示用户断网重试             
                if (!VIPOnlineOperater.IsConnecttion() && !SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                {
                    // In online VIP mode, a lost connection stops the lookup unless the
                    // VipAllowSaleOffLineWhenPointOnLine parameter lets sales go on offline.
                    RetailMessageBox.ShowExclamation(UFIDA.Retail.Business.Common.WSOnlineAgent.DisConnectMsg);
                    return false;
                }
            }


            // Holds the SQL text for the local query; which statement goes in depends on whether a
            // consumer id is already known.
            StringBuilder objSqlBuilder = new StringBuilder();

            if (billDate.Equals(""))
            {
                // An empty bill date is replaced with the current local time as text, so the
                // procedure call below always gets a date. The value stays in the field for later
                // calls.
                billDate = DateTime.Now.ToString();
            }

            //判断挂单会员查询
            if(RetailBillEvents.vipCustomer != null)
            {
                // When a held bill carries a VIP customer, its owner id replaces any consumer id
                // on the form. The query below then searches by id instead of by typed text.
                fchrVipConsumerID = RetailBillEvents.OwerVipID;
            }
            if (string.IsNullOrEmpty(fchrVipConsumerID))
            {
                // With no consumer id, the stored procedure gets the bill date and all three text
                // keys (encrypted, raw and first segment), and decides the match itself.
                objSqlBuilder.AppendFormat(@" exec procQueryVipInfo @BillDate='{0}',@EncryptValue='{1}',@DecryptValue='{2}',@VipCode='{3}'",
           billDate.Replace("'", "''"), strCardAgency, strOldCard, straccountValue);
            }
            else
            {
                // Direct lookup by consumer id. It returns one row per matching consumer, with
                // card class and card type joined in. flotPointBalance is the sum of six point
                // counters, each treated as 0 when NULL; OnLineVipPoint later rewrites these
                // counters. fbitOneStore is '是' only when the consumer's store id equals the id
                // read from StoreDefine; a NULL store id is first replaced by a fixed GUID.
                objSqlBuilder.AppendFormat(@" DECLARE @StoreID AS UNIQUEIDENTIFIER
	                                   SELECT @StoreID = fchrStoreDefineID FROM StoreDefine WITH(NOLOCK)
                                       SELECT dbo.VIPCardClass.fchrVIPCardClassName, dbo.VipConsumer.fchrvipconsumerid, dbo.VipConsumer.fchrVIPCardClassID,
		                              dbo.VipConsumer.fnarconsumername, dbo.VipConsumer.fnarsex, dbo.VipConsumer.fdtmbirthday, dbo.VipConsumer.fnarcertificatetype,
		                              dbo.VipConsumer.fnarcertificatecode, dbo.VipConsumer.fnarphone, dbo.VipConsumer.fnarmobilephone, dbo.VipConsumer.fnaremail,
		                              dbo.VipConsumer.fnaraddress, dbo.VipConsumer.fnarpostalcode, dbo.VipConsumer.fbitExport, dbo.VipConsumer.fbitProvide,
                                      dbo.VipConsumer.fdtmDate, dbo.VipConsumer.fdtmApplyTime, dbo.VipConsumer.fchrEmployee, dbo.VipConsumer.fchrStoreid,
		                              dbo.VipConsumer.fchrVIPCusDefine1, dbo.VipConsumer.fchrVIPCusDefine2, dbo.VipConsumer.fchrVIPCusDefine3, dbo.VipConsumer.fchrVIPCusDefine4,
		                              dbo.VipConsumer.fchrVIPCusDefine5, dbo.VipConsumer.fchrVIPCusDefine6, dbo.VipConsumer.fchrVIPCusDefine7, dbo.VipConsumer.fchrVIPCusDefine8,
		                              dbo.VipConsumer.fchrVIPCusDefine9, dbo.VipConsumer.fchrVIPCusDefine10, dbo.VipConsumer.fchrVIPCusDefine11,
		                              dbo.VipConsumer.fchrVIPCusDefine12, dbo.VipConsumer.fchrVIPCusDefine13, dbo.VipConsumer.fchrVIPCusDefine14,
		                              dbo.VipConsumer.fchrVIPCusDefine15, dbo.VipConsumer.fchrVIPCusDefine16, dbo.VipConsumer.fchrVIPCusDefine17,
		                              dbo.VipConsumer.fchrVIPCusDefine18, dbo.VipConsumer.fchrVIPCusDefine19, dbo.VipConsumer.fchrVIPCusDefine20,
		                              dbo.VipConsumer.fchrVIPCusDefine21, dbo.VipConsumer.fchrVIPCusDefine22, dbo.VipConsumer.fchrVIPCusDefine23,
		                              dbo.VipConsumer.fchrVIPCusDefine24, dbo.VipConsumer.fchrVIPCusDefine25, dbo.VipConsumer.fchrVIPCusDefine26, 
                                      dbo.VipConsumer.fchrVIPCusDefine27, dbo.VipConsumer.fchrVIPCusDefine28, dbo.VipConsumer.fchrVIPCusDefine29,
		                              dbo.VipConsumer.fchrVIPCusDefine30, dbo.VipConsumer.fchrVIPCusDefine31, dbo.VipConsumer.fchrVIPCusDefine32,
		                              dbo.VipConsumer.fchrVIPCusDefine33, dbo.VipConsumer.fchrVIPCusDefine34, dbo.VipConsumer.fchrVIPCusDefine35,
		                              dbo.VipConsumer.fchrVIPCusDefine36, dbo.VipConsumer.fchrVIPCusDefine37, dbo.VipConsumer.fchrVIPCusDefine38,
		                              dbo.VipConsumer.fchrVIPCusDefine39, dbo.VipConsumer.fchrVIPCusDefine40, dbo.VipConsumer.fchrVIPCusDefine41,
		                              dbo.VipConsumer.fchrVIPCusDefine42, dbo.VipConsumer.fchrVIPCusDefine43, dbo.VipConsumer.fchrVIPCusDefine44, 
                                      dbo.VipConsumer.fchrVIPCusDefine45, dbo.VipConsumer.fchrVIPCusDefine46, dbo.VipConsumer.fchrVIPCusDefine47,
		                              dbo.VipConsumer.fchrVIPCusDefine48, dbo.VipConsumer.fchrVIPCusDefine49, dbo.VipConsumer.fchrVIPCusDefine50,
		                              dbo.VipConsumer.fchrVIPCusDefine51, dbo.VipConsumer.fchrVIPCusDefine52, dbo.VipConsumer.fchrVIPCusDefine53,
		                              dbo.VipConsumer.fchrVIPCusDefine54, dbo.VipConsumer.fchrVIPCusDefine55, dbo.VipConsumer.fchrVIPCusDefine56,
		                              dbo.VipConsumer.fchrVIPCusDefine57, dbo.VipConsumer.fchrVIPCusDefine58, dbo.VipConsumer.fchrVIPCusDefine59, 
                                      dbo.VipConsumer.fchrVIPCusDefine60,
                                      dbo.VipConsumer.fchrvipcards AS fchrVipCode,  --dbo.VipCodeCollate.fchrVipCode,
		                              --dbo.VipCodeCollate.fdtmEndDate, dbo.VipCodeCollate.fdtmStartDate, dbo.VipCodeCollate.fdtmStopDate,
		                             (IsNull(fintMinusTotal,0) +IsNull(VipConsumer.fintReturnTotal,0)+IsNull(flotInitialTotal,0)+IsNull(VipConsumer.fintTotal,0)+IsNull(fintInitTotal,0))+IsNull(fintPointPayTotal,0) as flotPointBalance,
		                              --dbo.VipCodeCollate.fbitUse, dbo.VipCodeCollate.fintLevels, 
                                      dbo.VIPCardClass.fchrVIPCardTypeID,
		                              dbo.vipcardtype.fdecvipdiscountrate, dbo.vipcardtype.fnarcardtypename,
                                      dbo.VipConsumer.fdtmEnd,dbo.VipConsumer.fdtmStop,dbo.VipConsumer.fbitNoUsed,dbo.VIPCardClass.fintCard,
                                      CASE WHEN ISNULL(fchrStoreID,'FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF') != @StoreID THEN '否' ELSE '是' END AS fbitOneStore,dbo.VipConsumer.fchrvipcards,
                                      dbo.VipConsumer.fintBirthdayYear,dbo.VipConsumer.fintBirthdayMonth,dbo.VipConsumer.fintBirthdayDay,dbo.VIPCardClass.fchrVIPPointPayRuleID,dbo.VIPCardClass.fchrAddPointRuleID,
                                      dbo.VipConsumer.fintWechatID,dbo.VipConsumer.fchrSource ,dbo.VipConsumer.fchrOpenID 
		                        FROM  dbo.VipConsumer 
                                      --LEFT JOIN dbo.VipCodeCollate ON dbo.VipConsumer.fchrvipconsumerid = dbo.VipCodeCollate.fchrvipconsumerid 
                                      INNER JOIN dbo.VIPCardClass ON dbo.VipConsumer.fchrVIPCardClassID = dbo.VIPCardClass.fchrVIPCardClassID 
                                      INNER JOIN dbo.vipcardtype ON dbo.VIPCardClass.fchrVIPCardTypeID = dbo.vipcardtype.fchrVipCardTypeID
                               WHERE
		                              --fbitUse=1 AND cast('{0}' as datetime)  >=fdtmStartDate
		                              --AND  cast('{0}' as datetime) <= fdtmEndDate and 
                                      dbo.VipConsumer.fchrvipconsumerid='{1}' ", billDate.Replace("'", "''"), fchrVipConsumerID.Replace("'", "''"));            
            }


            // Everything from the query to the final selection runs inside this try block. Any
            // exception, including one from a branch's row access, is logged and turns into a
            // false return.
            try
            {
                // The dataset is kept in objDs, and the multi-row branch below reads it again
                // through objDs.Tables[0], which is the same table as dtCard.
                this.objDs = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, objSqlBuilder.ToString());
                DataTable dtCard = objDs.Tables[0];

                //带入会员下所有卡片
                if (dtCard != null && string.IsNullOrEmpty(fchrCodeSelected))
                {
                    // Splits a comma-separated card list into one row per card, but only when no
                    // card code has been chosen yet. Example: fchrVipCards "A,B,C" puts "A" in the
                    // original row and adds two copies holding "B" and "C".
                    foreach (DataRow dr in dtCard.Rows)
                    {
                        if (Tools.GetStringColumnValue(dr["fchrVipCards"]).IndexOf(',') != -1)
                        {
                            string[] arrcards = Tools.GetStringColumnValue(dr["fchrVipCards"]).Split(new char[]{','});
                            dr["fchrVipCode"] = arrcards[0];
                            for (int i = 1; i < arrcards.Length; i++)
                            {
                                DataRow row = dtCard.NewRow();
                                row.ItemArray = dr.ItemArray;
                                row["fchrVipCode"] = arrcards[i];
                                dtCard.Rows.Add(row);
                            }
                            // Stops after the first row whose card list has a comma. Rows are
                            // added to the table being enumerated, so carrying on with the foreach
                            // would throw. Any later multi-card rows are not split.
                            break;
                        }
                    }
                    // Marks the added card rows as unchanged, so the table reads as plain query
                    // data and not as pending inserts.
                    dtCard.AcceptChanges();
                }

                if (dtCard.Rows.Count == 1)
                {//本地查询到一条数据的时候
                    // A single local match counts as an offline member, so the print flag is
                    // cleared and any online result from an earlier lookup is dropped.
                    VipOperate.VipOnLine = false;
                    VipOperate.dsVipInfo = new DataSet();                   
                    // VaildIsDisable vets the row before any form state is set; a false result
                    // ends the lookup with nothing loaded.
                    if (!VaildIsDisable(dtCard))
                    {
                        return false;
                    }                    
                    // SetFieldValue copies the row into the form fields before points are
                    // refreshed.
                    SetFieldValue(dtCard);
                    
                    //联网查询结果积分
                    #region 联网查询结果积分
                    string msg = "";
                    bool retFlag = true;
                    // The consumer id is stored before the point query, so it is kept even if that
                    // query fails.
                    vipConsumerID = dtCard.Rows[0]["fchrvipconsumerid"].ToString();
                    // OnLineVipPoint updates fchrPointBalance and the stored counters for this
                    // consumer when online-point mode is on.
                    retFlag = OnLineVipPoint(isRefresh, dtCard.Rows[0]["fchrvipconsumerid"].ToString(), ref msg);

                    // The lookup fails only when the point query returns false and also leaves a
                    // message. A false result with an empty message lets the member be used.
                    if (!string.IsNullOrEmpty(msg) && !retFlag)
                    {
                        RetailMessageBox.ShowExclamation(msg);
                        return false;
                    }
                    #endregion

                    if (string.IsNullOrEmpty(fchrCodeSelected))
                    {
                        // With no card chosen yet, the selected code becomes the whole
                        // fchrVipCards value, which may be a comma-separated list.
                        fchrCodeSelected = dtCard.Rows[0]["fchrVipCards"].ToString();
                    }

                    // The card list is shown only when the form is twice its base width. The
                    // matching tree node is selected, or the list is rebuilt with this row alone.
                    if (this.Width.Equals(formWidth * 2))
                    {
                        //为方便后已卡号选择，如果在列卡号中存在，则进行选中
                        TreeNode trnNode = new TreeNode();
                        string vipCode = string.Format("{0}", dtCard.Rows[0]["fchrVipCode"]);
                        bool haveFind = false;
                        for (int i = 0; i < vipSearch.treeView1.Nodes.Count; i++)
                        {
                            // Each node's Tag must hold a DataRow with a fchrVipCode column,
                            // because the comparison reads it directly.
                            DataRow dr1 = vipSearch.treeView1.Nodes[i].Tag as DataRow;
                            if (vipCode.Equals(dr1["fchrVipCode"].ToString()))
                            {
                                vipSearch.treeView1.SelectedNode = vipSearch.treeView1.Nodes[i];
                                haveFind = true;
                                break;
                            }
                        }

                        // No node matched, so the old nodes are cleared and a single node for this
                        // card is added and selected. This keeps the list in step with the member
                        // just loaded.
                        if (!haveFind)
                        {
                            vipSearch.treeView1.Nodes.Clear();
                            trnNode = new TreeNode();
                            trnNode.Tag = dtCard.Rows[0];
                            trnNode.Text = string.Format("{0}", dtCard.Rows[0]["fchrVipCode"]);
                            vipSearch.treeView1.Nodes.Add(trnNode);
                            vipSearch.treeView1.SelectedNode = vipSearch.treeView1.Nodes[0];
                        }
                    }                    
                    // fintCard is read as a boolean flag from the card class before CheckNeedCard
                    // gives the result.
                    fintCard = Tools.GetBoolColumnValue(dtCard.Rows[0]["fintCard"]);
                    return CheckNeedCard;
                }
                else if (dtCard.Rows.Count == 0)
                {
                    //联网开关为开，并且勾选状态下，认为是联网模式
                    DialogResult dr = DialogResult.No;
                    // With no local rows, the dialog result decides the next step: Yes goes to an
                    // online lookup, and No or Cancel end in failure. The else branch forces Yes
                    // without looking at VipPointOnLine.
                    if (!Tools.GetBoolColumnValue("UEServer"))
                    {
                        if (!Tools.GetBoolSysPara("VipPointOnLine"))
                        {
                            // Online point mode is off, so there is nowhere else to search;
                            // message VIP0015 is shown and the lookup fails.
                            dr = ItemData.MessageBox("VIP折扣", "VIP0015");
                            return false;
                        }
                        else if (!this.isChecked)
                        {
                            // When isChecked is false the server is queried without testing the
                            // connection first.
                            dr = DialogResult.Yes;
                        }
                        else if (!VIPOnlineOperater.IsConnecttion() && SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                        {
                            // Disconnected, with offline sales allowed: Cancel skips the online
                            // query and the method returns false at the else branch.
                            dr = DialogResult.Cancel;
                        }
                        else
                        {
                            dr = DialogResult.Yes;
                        }
                    }
                    else
                    {
                        //总店机器默认联网，忽略VipPointOnLine系统参数
                        dr = DialogResult.Yes;
                    }

                    if (DialogResult.Yes == dr)
                    {
                        //联网状态下，如果直接根据本地数据库查询不到，进行联网查询
                        UFIDA.Retail.Utility.CursorHelper.SetCursorWaiting();
                        // The online query fills this dataset, and its first table is read in both
                        // branches below.
                        DataSet dsVipInfo = new DataSet();
                        string msg = "";
                        // Searches the server with the raw card key, the first segment and the
                        // consumer id; the encrypted key is not sent. A return of -1 marks a
                        // failure, and msg carries its text.
                        int retRows = UFIDA.Retail.Business.Common.VIPOnlineOperater.QueryVIPConsumer(strOldCard, straccountValue, fchrVipConsumerID, ref msg, ref dsVipInfo);
                        if (retRows == -1)
                        {
                            if (!string.IsNullOrEmpty(msg))
                            {
                                // Only a failure that comes with a message stops here. A -1 with
                                // an empty message goes on to the row checks below.
                                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(msg);
                                return false;
                            }
                        }
                        else if (dsVipInfo.Tables[0].Rows.Count == 1)
                        {
                            /******如果是一张卡则默认使用，如果有多张卡则搜索出卡信息弹出卡号选择后使用*****/
                            if (!VaildIsDisable(dsVipInfo.Tables[0]))
                            {
                                return false;
                            }
                            //成功查询到会员信息
                            SetFieldValue(dsVipInfo.Tables[0]);
                            //为方便后已卡号选择，如果在列卡号中存在，则进行选中
                            if (("," + Tools.GetStringColumnValue(dsVipInfo.Tables[0].Rows[0]["fchrVipCards"]) + ",").IndexOf("," + this.VipSearchTxt.TextBox.TextBox.Text + ",") == -1)
                            {
                                // A typed code that is not one of the member's cards replaces the
                                // selected code with the full card list. Example: cards "C1,C2"
                                // and typed "C3" give "C1,C2"; typed "C2" is found in ",C1,C2,"
                                // and leaves the selection as it was.
                                fchrCodeSelected = Tools.GetStringColumnValue(dsVipInfo.Tables[0].Rows[0]["fchrVipCards"]).Trim();
                            }
                            VipOperate.dsVipInfo.Tables.Clear();
                            // A DataTable can belong to only one DataSet, so a copy is stored in
                            // VipOperate instead of the query's own table.
                            VipOperate.dsVipInfo.Tables.Add(dsVipInfo.Tables[0].Copy());
                        }


                        if (dsVipInfo.Tables[0].Rows.Count > 1)
                        {
                            // The wait cursor is restored before the selection dialog opens. The
                            // non-short-circuit & means CheckNeedCard is evaluated even when the
                            // selection returns false.
                            UFIDA.Retail.Utility.CursorHelper.RestoreCursor();

                            //打开卡类型选择选择
                            return this.SelectVipConsumer(dsVipInfo.Tables[0]) & CheckNeedCard;
                        }
                        else
                        {
                            UFIDA.Retail.Utility.CursorHelper.RestoreCursor();
                            // For a single online row this repeats the VaildIsDisable and
                            // card-code steps already done above, before marking the member as
                            // online.
                            if (!VaildIsDisable(dsVipInfo.Tables[0]))
                            {
                                return false;
                            }                            
                            if (("," + Tools.GetStringColumnValue(dsVipInfo.Tables[0].Rows[0]["fchrVipCards"]) + ",").IndexOf("," + this.VipSearchTxt.TextBox.TextBox.Text + ",") == -1)
                            {
                                // Same card-list rule as for the first online row: the full list
                                // is used when the typed text is not one of the cards.
                                fchrCodeSelected = Tools.GetStringColumnValue(dsVipInfo.Tables[0].Rows[0]["fchrVipCards"]).Trim();
                            }
                            //用于打印的标记
                            VipOperate.VipOnLine = true;
                            UFIDA.Retail.Utility.CursorHelper.RestoreCursor();
                            // The cursor is restored again here because this branch returns
                            // directly.
                            return CheckNeedCard;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (dtCard.Rows.Count > 1)
                {
                    // Several local rows go to the selection step only when no consumer id is set
                    // or the member comes from isVipFromOwe. Otherwise control falls through and
                    // the first row is used.
                    if (string.IsNullOrEmpty(this.fchrVipConsumerID) || this.isVipFromOwe)
                    {
                        VipOperate.VipOnLine = false;
                        VipOperate.dsVipInfo = new DataSet();
                        // The selection runs on objDs.Tables[0], which is the same table as
                        // dtCard, so it includes the card rows added by the split above.
                        bool retFlag = this.SelectVipConsumer(this.objDs.Tables[0]) & CheckNeedCard;

                        #region  联网查询结果积分
                        string msg1 = "";
                        bool retFlag1 = true;
                        // Points are queried with the form's fchrVipConsumerID as it stands after
                        // the selection call. If it is still empty, OnLineVipPoint returns true at
                        // once.
                        retFlag1 = OnLineVipPoint(isRefresh, this.fchrVipConsumerID, ref msg1);

                        if (!string.IsNullOrEmpty(msg1) && !retFlag1)
                        {
                            RetailMessageBox.ShowExclamation(msg1);
                            // A point query failure with a message overrides a successful
                            // selection, but the message is shown first.
                            retFlag = false;
                        }
                        #endregion

                        return retFlag;
                    }
                }

                // Reached only when several local rows came back for a known consumer id and the
                // member did not come from isVipFromOwe. The first row is loaded without
                // VaildIsDisable and without a point refresh.
                VipOperate.VipOnLine = false;
                VipOperate.dsVipInfo = new DataSet();
                SetFieldValue(dtCard);
                //为方便后已卡号选择，如果在列卡号中存在，则进行选中
                if (("," + Tools.GetStringColumnValue(dtCard.Rows[0]["fchrVipCards"]) + ",").IndexOf("," + this.VipSearchTxt.TextBox.TextBox.Text + ",") == -1)
                {
                    // Same card-list rule as above, applied to the first local row.
                    fchrCodeSelected = Tools.GetStringColumnValue(dtCard.Rows[0]["fchrVipCards"]).Trim();
                }
                return true;
            }
            catch (Exception ex)
            {
                // Failures are logged only; the user sees no message and the caller receives
                // false.
                Logger.WriteLine("会员查询异常" + ex);
                return false;
            }
        }

        /// <summary>
        /// 联网查询积分
        /// </summary>
        /// <returns>True为使用联网查询结果积分</returns>
        private bool OnLineVipPoint(bool isRefresh, string vipConsumerID, ref string msg)
        {
            // Any database or server error in this method is caught below and reported through msg
            // with a false return.
            try
            {
                if (string.IsNullOrEmpty(vipConsumerID))
                {
                    msg = "";
                    // With no consumer id there is nothing to refresh, and the method reports
                    // success with an empty message.
                    return true;
                }
                // Single quotes are doubled so the id fits inside the quoted SQL literals below.
                // The counter overwrite, however, uses the fchrVipConsumerID field, not this
                // parameter.
                string safeConsumerID = vipConsumerID.Replace("'", "''");
                //联网查询积分
                if (VIPOnlineOperater.IsVIPOnline())
                {
                    // A normal call asks the server for the balance and ledger; a refresh call
                    // only re-applies the ledger already held in dtPoint.
                    if (!isRefresh)
                    {
                        dtPoint.Clear();
                        iBalance = 0;
                        // QueryPoint returns the online balance, or -1 on failure, and refills
                        // dtPoint with the ledger row. dtPoint is cleared first so an earlier
                        // member's ledger cannot be written back.
                        iBalance = VIPOnlineOperater.QueryPoint(vipConsumerID, ref msg, ref dtPoint);
                        if (iBalance == -1)
                        {
                            //如果是认证不成功，则不用记入数据库
                            if (!SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                            {
                                // On a failed online query, the balance is shown as "0" unless
                                // offline sales are allowed, in which case it keeps its earlier
                                // value. Either way the method ends at the final return with true,
                                // so the caller does not show msg.
                                fchrPointBalance = "0";
                            }
                        }
                        else
                        {
                            double dblSumCurrentPoint = 0;
                            double dblSumCurrentPointMinus = 0;
                            double dblSumPointPay = 0;
                            string strSqlCmd = "";
                            //读取会员销售未上传的积分
                            strSqlCmd = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6", safeConsumerID);
                            // The three sums cover local vouchers not yet exported or
                            // VIP-calculated, with ftinPayment 2 and fintPresellState other than
                            // 6. Each sum is 0 when there are no such vouchers.
                            dblSumPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlCmd));
                            strSqlCmd = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint>0", safeConsumerID);
                            // Only positive current points are summed here; the next query sums
                            // the negative ones, and the two are kept apart for separate counters.
                            dblSumCurrentPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlCmd));
                            strSqlCmd = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint<0", safeConsumerID);
                            dblSumCurrentPointMinus = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlCmd));

                            // The shown balance is the server balance plus local sales the server
                            // has not seen yet. Example: iBalance 100, positive points 20,
                            // negative points -5 and point pay 0 give "115".
                            fchrPointBalance = (iBalance + dblSumCurrentPoint + dblSumCurrentPointMinus + dblSumPointPay).ToString();

                            ///保存积分账本数据到数据库
                            if (dtPoint != null && dtPoint.Rows.Count == 1 && dtPoint.Columns.Count == 7)
                            {
                                DataRow dr = dtPoint.Rows[0];

                                ///更新积分账本数据到数据库
                                strSqlCmd = @"SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'";
                                strSqlCmd = string.Format(strSqlCmd, Convert.ToDouble(Tools.GetDblColumnValue(dr["fintMinusTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintReturnTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["flotInitialTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintInitTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintPointPayTotal"])), (fchrVipConsumerID ?? "").Replace("'", "''"));
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSqlCmd);

                                ///依照消费、推荐账本明细计算的积分，此处不同步
                                strSqlCmd = string.Format("SET NOCOUNT OFF;UPDATE VipConsumer SET fintPointPayTotal=ISNULL(fintPointPayTotal,0)+{0},fintTotal=ISNULL(fintTotal,0)+{1},fintReturnTotal=ISNULL(fintReturnTotal,0)+{2} WHERE fchrvipconsumerid='{3}'", dblSumPointPay, dblSumCurrentPoint, dblSumCurrentPointMinus, safeConsumerID);
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSqlCmd);
                            }
                            return true;
                        }
                    }
                    else
                    {
                        #region 未完成小票整单完成无法结算时删除消费信息导至不能及时更新积分问题
                        // Refresh path: it depends on dtPoint still holding one seven-column row
                        // from an earlier normal call. If not, nothing is written and
                        // fchrPointBalance is not recalculated.
                        if (dtPoint != null && dtPoint.Rows.Count == 1 && dtPoint.Columns.Count == 7)
                        {
                            DataRow dr = dtPoint.Rows[0];

                            ///更新积分账本数据到数据库
                            string strSqlCmd = @"SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'";
                            // The counters are overwritten before the sums are added, the same
                            // order as the normal path, so repeated refreshes do not add the
                            // unexported points twice.
                            strSqlCmd = string.Format(strSqlCmd, Convert.ToDouble(Tools.GetDblColumnValue(dr["fintMinusTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintReturnTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["flotInitialTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintInitTotal"])), Convert.ToDouble(Tools.GetDblColumnValue(dr["fintPointPayTotal"])), (fchrVipConsumerID ?? "").Replace("'", "''"));
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSqlCmd);

                            double dblSumCurrentPoint = 0;
                            double dblSumCurrentPointMinus = 0;
                            double dblSumPointPay = 0;

                            //读取会员销售未上传的积分
                            strSqlCmd = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6", safeConsumerID);
                            dblSumPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlCmd));
                            strSqlCmd = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint>0", safeConsumerID);
                            dblSumCurrentPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlCmd));
                            strSqlCmd = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint<0", safeConsumerID);
                            // The voucher sums are read again on each refresh, so sales saved
                            // since the last call are included.
                            dblSumCurrentPointMinus = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSqlCmd));

                            ///依照消费、推荐账本明细计算的积分，此处不同步
                            strSqlCmd = string.Format("SET NOCOUNT OFF;UPDATE VipConsumer SET fintPointPayTotal=ISNULL(fintPointPayTotal,0)+{0},fintTotal=ISNULL(fintTotal,0)+{1},fintReturnTotal=ISNULL(fintReturnTotal,0)+{2} WHERE fchrvipconsumerid='{3}'", dblSumPointPay, dblSumCurrentPoint, dblSumCurrentPointMinus, safeConsumerID);
                            // The sums are added to the same three counters as in the normal path;
                            // fchrPointBalance is left as it was.
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSqlCmd);
                        }
                        #endregion
                    }
                }
                // Reached when online mode is off, after a refresh, or after a failed online
                // query; each of these counts as success.
                return true;
            }
            catch (Exception ex)
            {
                // The exception text goes back to the caller, which shows it because this path
                // also returns false.
                msg = ex.Message;
                UFIDA.Retail.Utility.Logger.WriteLine(ex.ToString());
                return false;
            }
        }
    }
}

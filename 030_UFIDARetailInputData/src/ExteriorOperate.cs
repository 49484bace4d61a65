/*
 * Wires up event handlers for retail report query screens and rewrites report templates in XML
 * before they are shown or queried. The load handlers attach change handlers to named query
 * controls: a detail checkbox that enables or clears item filters, a member box that looks up and
 * validates a member, and an order-range combo that gates the order-state combo. The template
 * hooks edit XmlDocument trees in place. They turn item-type filter values into LIKE clauses,
 * insert user-defined item and header columns and query cells read from RMUserDefBase, and build
 * return-reason columns from BackNotes. The same column set is also built as a DataTable. The
 * class keeps no state of its own; every method reads the database through SqlAccess with
 * SysPara.ConnectionString and works only on what its caller passes in.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Collections;
using System.Windows.Forms;
using UFIDA.Retail.Report;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Data;
using UFIDA.Retail.Business.Common;
using AppContext = UFIDA.Retail.Common.AppContext;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Stateless holder of report callbacks: it has no fields, so one instance can serve any number
    /// of report screens. Each method depends only on its arguments, the query controls carried by
    /// ReportEventArgs, SysPara settings and database reads.
    /// </summary>
    public class ExteriorOperate
    {
        /// <summary>
        /// Nothing to initialise, because the class keeps no fields.
        /// </summary>
        public ExteriorOperate()
        {

        }

        /// <summary>
        /// 查询对象加载时
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ReportRetailDetailLoaded(object sender, ReportEventArgs e)
        {
            // The handler is subscribed before SetDetailStatus runs once by hand. The first call
            // puts the dependent filters in line with the checkbox's current value, and the
            // subscription keeps them in line on every later toggle.
            ExCheckBox fbitShowDetail = e.QueryControls["fbitShowDetail"] as ExCheckBox;
            fbitShowDetail.ValueChanged += new EventHandler(ShowDetail_ValueChanged);
            SetDetailStatus(fbitShowDetail);

            //ec订单报表页面加载事件
            this.ECOrderReportApplyLoaded(sender, e);
        }

        /// <summary>
        /// Reuses SetDetailStatus with the checkbox that raised the event, so a toggle and the
        /// initial load go through the same enable-and-clear logic.
        /// </summary>
        private void ShowDetail_ValueChanged(object sender, EventArgs e)
        {
            ExCheckBox fbitShowDetail = sender as ExCheckBox;
            SetDetailStatus(fbitShowDetail);
        }

        /// <summary>
        /// 设置商品等（不显示明细的时候不能输入）是否可输入
        /// </summary>
        /// <param name="fbitShowDetail">是否显示明细CheckBox</param>
        private void SetDetailStatus(ExCheckBox fbitShowDetail)
        {
            // A missing checkbox means there is nothing to toggle, so the method exits without
            // touching any sibling control.
            if (fbitShowDetail == null)
                return;

            bool bShowDetail = Convert.ToBoolean(fbitShowDetail.ControlValue);
            // Only the direct children of the checkbox's parent are scanned. A filter control
            // nested one container deeper is neither enabled nor cleared here.
            Control parent = fbitShowDetail.Parent;

            foreach (Control c in parent.Controls)
            {
                // A control qualifies by one of four exact names or by containing "ub" or
                // "itemcdef" anywhere in its lower-cased name. For example "fchrItemCDef3" becomes
                // "fchritemcdef3" and matches, and so would any other name that happens to contain
                // "ub".
                if (
                    c.Name == "fchrBackID" ||
                    c.Name == "fchrItemID" ||
                    c.Name == "fchrPosID" ||
                    c.Name == "fchrEmployeeID" ||
                    c.Name.ToLower().IndexOf("ub") != -1 ||
                    c.Name.ToLower().IndexOf("itemcdef") != -1
                    )
                {
                    // Enabling goes through IExpandControl, so a matching control that does not
                    // implement it keeps its current enabled state.
                    IExpandControl expandControl = c as IExpandControl;
                    if (expandControl != null)
                    {
                        expandControl.Enable(bShowDetail);
                    }

                    // Turning detail off also wipes the filter values. Without this, a value typed
                    // earlier would still be sent with the query even though the control is
                    // disabled.
                    if (!bShowDetail)
                    {
                        expandControl.ControlValue = "";
                        // Reference controls carry a separate ID, display name and number besides
                        // ControlValue. All four are blanked so that no part of an earlier
                        // selection survives.
                        RefControl crsql = c as RefControl;
                        if (crsql != null)
                        {
                            crsql.RefID = "";
                            crsql.RefName = "";
                            crsql.RefNo = "";
                            crsql.ControlValue = "";
                        }
                    }
                }
            }
        }

        public void ReportGiftTokenDetailLoaded(object sender, ReportEventArgs e)
        {
        }

        /// <summary>
        /// On leaving the gift-token box, the typed fragment is resolved to a full code. On success
        /// the box shows the first matching code; on failure any message is shown and the box is
        /// emptied.
        /// </summary>
        private void fchrGiftTokenCode_ExLeave(object sender, EventArgs e)
        {
            ExTextBox textBox = sender as ExTextBox;
            // The wait cursor is restored at the end on both branches. GetGiftTokenCode catches
            // its own exceptions, so the restore is reached after a failed lookup too.
            CursorHelper.SetCursorWaiting();
            string errorString = string.Empty;
            //获取小票码信息dt
            DataTable dtGiftToken = new DataTable();

            if (GetGiftTokenCode(sender, ref dtGiftToken, ref errorString))
            {
                if (dtGiftToken.Rows.Count > 0)
                {
                    // Rows come back ordered by code, so the lowest matching code wins. For
                    // example, typing "123" when "A1234" and "B1230" exist fills in "A1234".
                    textBox.ControlValue = Tools.GetStringColumnValue(dtGiftToken.Rows[0]["fchrGiftTokenCode"]);
                }

            }
            else
            {
                // An empty box makes GetGiftTokenCode return false without a message, so the user
                // sees no dialog and the box simply stays empty.
                if (errorString != string.Empty)
                {
                    RetailMessageBox.ShowExclamation(errorString);
                }

                textBox.ControlValue = string.Empty;
            }
            CursorHelper.RestoreCursor();
        }

        /// <summary>
        /// Returns true only when at least one code matches, and only then replaces dt. On no match
        /// errorString receives the not-found resource text; on any exception it receives the
        /// exception message, which is also logged. An empty input returns false with errorString
        /// untouched.
        /// </summary>
        private bool GetGiftTokenCode(object sender, ref DataTable dt, ref string errorString)
        {
            try
            {
                ExTextBox textBox = sender as ExTextBox;
                if (string.IsNullOrEmpty(textBox.ControlValue))
                {
                    return false;
                }
                // Single quotes in the input are doubled so the value stays inside the SQL string
                // literal. The %…% pattern makes this a substring match anywhere in the code, not
                // a prefix match.
                string strSQL = string.Format("select fchrGiftTokenCode from  GatheringVouchGiftTokenDetail  where fchrGiftTokenCode like '%{0}%' order by fchrGiftTokenCode", textBox.ControlValue.Replace("'", "''"));
                //从数据库中查询数据
                DataTable dtVipConsumer = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                // A null table and an empty table are both treated as "not found", with the same
                // message.
                if (dtVipConsumer != null && dtVipConsumer.Rows.Count > 0)
                {
                    dt = dtVipConsumer;
                }
                else
                {
                    errorString = UFIDA_Retail_InputData.RES_STR_INFO_0177;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                errorString = ex.Message;
                Logger.WriteLine(ex.Message);
                return false;
            }
        }
        #region 储值消费明细表
        /// <summary>
        /// Wires the member filter of the deposit report. The showVIP checkbox enables or clears
        /// the member name box, and the name box validates on leave and keeps the hidden ID box in
        /// step.
        /// </summary>
        public void ReportDepositLoaded(object sender, ReportEventArgs e)
        {

            ExCheckBox showVIP = e.QueryControls["showVIP"] as ExCheckBox;
            showVIP.ValueChanged += new EventHandler(showVIP_ValueChanged);
            SetNoVIPStatus(showVIP);
            ExTextBox fchrVipConsumerID = e.QueryControls["fchrVipConsumerID"] as ExTextBox;
            ExTextBox txtVipCardNo = e.QueryControls["fchrVipConsumerName"] as ExTextBox;
            // The ID box is stored in the name box's Tag. The ValueChanged and ExLeave handlers
            // read Tag to reach their partner control without searching the form by name.
            txtVipCardNo.Tag = fchrVipConsumerID;
            // The key-down handler has an empty body, so key presses in the name box trigger
            // nothing here; lookup happens only on leave.
            txtVipCardNo.ExKeyDown += new KeyEventHandler(fchrVipConsumerName_ExKeyDown);
            txtVipCardNo.ValueChanged += new EventHandler(fchrVipConsumerName_ValueChanged);
            txtVipCardNo.ExLeave += new EventHandler(fchrVipConsumerName_ExLeave);
        }

        /// <summary>
        /// Re-applies SetNoVIPStatus with the checkbox that changed, as on load.
        /// </summary>
        void showVIP_ValueChanged(object sender, EventArgs e)
        {
            ExCheckBox showVIP = sender as ExCheckBox;
            SetNoVIPStatus(showVIP);
        }

        /// <summary>
        /// Both boxes are located by name among the checkbox parent's controls through
        /// HandleEventHelper. The checked state decides whether the name box can be edited.
        /// </summary>
        private void SetNoVIPStatus(ExCheckBox showVIP)
        {
            if (showVIP == null)
                return;
            bool IsVIP = Convert.ToBoolean(showVIP.ControlValue);
            ExTextBox unit2 = HandleEventHelper.GetControlByName("fchrVipConsumerName", showVIP.Parent) as ExTextBox;
            ExTextBox fchrVipConsumerID = HandleEventHelper.GetControlByName("fchrVipConsumerID", showVIP.Parent) as ExTextBox;
            if (unit2 != null)
            {
                unit2.Enabled = IsVIP;
            }
            // When the member filter is switched off, both the name and the ID are blanked so a
            // previously chosen member is not sent with the query.
            if (!IsVIP)
            {
                fchrVipConsumerID.ControlValue = string.Empty;
                unit2.ControlValue = string.Empty;
            }
        }

        /// <summary>
        /// Emptying the name box also empties the ID, keeping the pair consistent. Any other edit
        /// leaves the old ID in place until the leave handler validates the new text.
        /// </summary>
        void fchrVipConsumerName_ValueChanged(object sender, EventArgs e)
        {
            ExTextBox textBox = sender as ExTextBox;
            ExTextBox fchrVipConsumerID = textBox.Tag as ExTextBox;
            if (textBox.ControlValue == string.Empty)
            {
                fchrVipConsumerID.ControlValue = string.Empty;
            }
        }
        /// <summary>
        /// Validates what was typed when focus leaves the name box. On success both boxes are
        /// overwritten from the first row of the lookup; on failure the message (if any) is shown
        /// and both boxes are cleared.
        /// </summary>
        void fchrVipConsumerName_ExLeave(object sender, EventArgs e)
        {
            ExTextBox textBox = sender as ExTextBox;
            ExTextBox fchrVipConsumerID = textBox.Tag as ExTextBox;
            CursorHelper.SetCursorWaiting();
            string errorString = string.Empty;
            //获取会员信息dt
            DataTable dtVipConsumer = new DataTable();

            if (GetVipConsumer(sender, ref dtVipConsumer, ref errorString))
            {
                if (dtVipConsumer.Rows.Count > 0)
                {
                    // The typed text is replaced by the stored consumer name. For example,
                    // entering a mobile number leaves the member's name in the box and the
                    // member's ID in the hidden box.
                    textBox.ControlValue = Tools.GetStringColumnValue(dtVipConsumer.Rows[0]["fnarConsumerName"]);
                    fchrVipConsumerID.ControlValue = Tools.GetStringColumnValue(dtVipConsumer.Rows[0]["fchrVipConsumerID"]);
                }

            }
            else
            {
                if (errorString != string.Empty)
                {
                    RetailMessageBox.ShowExclamation(errorString);
                }
                fchrVipConsumerID.ControlValue = string.Empty;
                textBox.ControlValue = string.Empty;
            }
            CursorHelper.RestoreCursor();
        }

        void fchrVipConsumerName_ExKeyDown(object sender, KeyEventArgs e)
        {
        }
        /// <summary>
        /// Resolves the typed value to exactly one member, first from the local VipConsumer table
        /// and, when nothing is found there, through VIPOnlineOperater. The single row then passes
        /// three status checks: the not-used flag, an end date before today, and a stop date today
        /// or later. Each failure returns false with a resource message; an exception returns its
        /// message.
        /// </summary>
        private bool GetVipConsumer(object sender, ref DataTable dtVipConsumer, ref string errorString)
        {
            try
            {
                ExTextBox textBox = sender as ExTextBox;
                if (string.IsNullOrEmpty(textBox.ControlValue))
                {
                    return false;
                }

                // The trimmed, quote-doubled input is also run through
                // DESCryptoServiceHelper.Encrypt. SelectVipConsumer compares phone, mobile and
                // certificate columns with both the plain and the encrypted form, so a row matches
                // whichever form it holds.
                string encryptValue = DESCryptoServiceHelper.Encrypt(textBox.ControlValue.Trim().Replace("'", "''"));//加密后的值
                string decryptValue = textBox.ControlValue.Trim().Replace("'", "''");//输入的值
                dtVipConsumer = SelectVipConsumer(encryptValue, decryptValue);

                if (dtVipConsumer == null || dtVipConsumer.Rows.Count == 0)
                {
                    DataSet tempDataSet = new DataSet();
                    // The online query receives the plain value in both of its first two
                    // arguments. A result of -1 together with a non-empty errorString ends the
                    // lookup with that message.
                    int nRowCount = VIPOnlineOperater.QueryVIPConsumer(decryptValue, decryptValue, "", ref errorString, ref tempDataSet);
                    if (nRowCount == -1)
                    {
                        if (!string.IsNullOrEmpty(errorString))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        // Only a single online match is accepted. Several matches give the same
                        // message as several local matches (RES_STR_INFO_0162), and none gives
                        // RES_STR_INFO_0163.
                        if (tempDataSet.Tables[0].Rows.Count == 1)
                        {
                            dtVipConsumer = tempDataSet.Tables[0];
                        }
                        else if (tempDataSet.Tables[0].Rows.Count > 1)
                        {
                            errorString = UFIDA_Retail_InputData.RES_STR_INFO_0162;
                            return false;
                        }
                        else
                        {
                            errorString = UFIDA_Retail_InputData.RES_STR_INFO_0163;
                            return false;
                        }
                    }
                }
                else if (dtVipConsumer.Rows.Count > 1)
                {
                    errorString = UFIDA_Retail_InputData.RES_STR_INFO_0162;
                    return false;
                }

                // All status checks read row 0, which is the only row once the ambiguity checks
                // above have passed.
                bool fbitNoUsed = Tools.GetBoolColumnValue(dtVipConsumer.Rows[0]["fbitNoUsed"]);
                DateTime fdtmBegin = DateTime.MinValue;
                DateTime fdtmEnd = DateTime.MaxValue;
                if (fbitNoUsed)//会员卡暂停使用
                {
                    errorString = UFIDA_Retail_InputData.RES_STR_INFO_0160;
                    return false;
                }
                // The end date is checked only when the column has text. The comparison is strict,
                // so a card ending today is still accepted and one that ended yesterday is
                // rejected. If parsing fails, TryParse leaves DateTime.MinValue, which is earlier
                // than today and counts as expired.
                if (Tools.GetStringColumnValue(dtVipConsumer.Rows[0]["fdtmEnd"]).Length > 0)
                {
                    DateTime.TryParse(Tools.GetStringColumnValue(dtVipConsumer.Rows[0]["fdtmEnd"]), out fdtmEnd);
                    if (fdtmEnd.Date < DateTime.Now.Date)
                    {
                        errorString = UFIDA_Retail_InputData.RES_STR_INFO_0161;//会员卡已失效
                        return false;
                    }

                }
                // The stop date reuses the fdtmEnd variable. A stop date of today or later rejects
                // the card with the same message as the not-used flag, while a stop date already
                // in the past lets it through. An unparseable stop date becomes DateTime.MinValue
                // and therefore passes.
                if (Tools.GetStringColumnValue(dtVipConsumer.Rows[0]["fdtmStop"]).Length > 0)
                {
                    DateTime.TryParse(Tools.GetStringColumnValue(dtVipConsumer.Rows[0]["fdtmStop"]), out fdtmEnd);
                    if (fdtmEnd.Date >= DateTime.Now.Date)
                    {
                        errorString = UFIDA_Retail_InputData.RES_STR_INFO_0160;//会员卡暂停使用
                        return false;
                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                errorString = ex.Message;
                Logger.WriteLine(ex.Message);
                return false;
            }
        }
        /// <summary>
        /// 查询VIP
        /// </summary>
        /// <param name="decryptValue"></param>
        /// <returns></returns>
        private DataTable SelectVipConsumer(string encryptValue, string decryptValue)
        {
            // The card column holds a comma-separated list. Wrapping both it and the input in
            // commas makes the match exact per entry: ",12," is found in ",11,12,13," but not in
            // ",123,". The name is compared only in plain form; phone, mobile and certificate are
            // compared in both plain and encrypted form.
            StringBuilder builder = new StringBuilder();
            builder.AppendFormat(" ((','+VipConsumer.fchrVipCards+',' like '%,{0},%') or ", decryptValue);
            builder.AppendFormat(" (VipConsumer.fnarconsumername='{0}') or ", decryptValue);
            builder.AppendFormat(" (fnarPhone='{0}') or (fnarPhone='{1}') or ", decryptValue, encryptValue);
            builder.AppendFormat(" (fnarMobilePhone='{0}') or (fnarMobilePhone='{1}') or ", decryptValue, encryptValue);
            builder.AppendFormat(" (fnarcertificatecode='{0}') or (fnarcertificatecode='{1}'))", decryptValue, encryptValue);

            StringBuilder str = new StringBuilder();
            str.Append("SELECT VipConsumer.fnarconsumername, VipConsumer.fchrvipconsumerid, VipConsumer.fnarmobilephone, VipConsumer.fnarPhone, VipConsumer.fchrVipCards, fbitNoUsed, fdtmEnd, fdtmStop, VipConsumer.*  ");
            str.Append("FROM VipConsumer  ");
            str.AppendFormat("WHERE {0}", builder);
            DataTable dtVipConsumer = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str.ToString());
            return dtVipConsumer;

        }
        #endregion

        #region 动态SQL拼凑
        /// <summary>
        /// BI动态模板数据获取
        /// </summary>
        /// <param name="dom">动态的查询模板</param>
        /// <param name="queryData">模板传递过来的查询数据</param>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForQuerying(XmlDocument dom, XmlElement queryData)
        {
            try
            {
                // Filters are read from queryData's owner document, not from dom. The rewrite
                // therefore changes the query data, and dom is returned exactly as it came in.
                XmlDocument doc = queryData.OwnerDocument;

                // The item-type filter value is expected to hold a list in parentheses. It is
                // negated when its second space-separated word is "not". For "x not in
                // ('01','02')" the result is "(fchrItemType Not like ''01%'') AND (fchrItemType
                // Not like ''02%'')"; without "not" the terms are joined by OR. AND is used for
                // the negated form because each exclusion must hold at once.
                XmlNode fchrItemType = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrItemType']");
                if (fchrItemType != null)
                {
                    bool notLike = false;
                    string pos = fchrItemType.Attributes["Value"].Value;
                    if (pos.Split(" ".ToCharArray())[1].Trim().ToLower().Equals("not"))
                    {
                        notLike = true;
                    }
                    // Takes the text after the first "(", strips trailing ")" and splits on
                    // commas. Each item then loses its surrounding single quotes before being
                    // written, with doubled quotes, as a prefix pattern.
                    string[] ss = pos.Split("(".ToCharArray())[1].TrimEnd(")".ToCharArray()).Split(",".ToCharArray());
                    StringBuilder builder = new StringBuilder();
                    for (int i = 0; i < ss.Length; i++)
                    {
                        if (notLike)
                        {
                            builder.AppendFormat("(fchrItemType Not like ''{0}%'')", ss[i].Trim("'".ToCharArray()));
                        }
                        else
                        {
                            builder.AppendFormat("(fchrItemType like ''{0}%'')", ss[i].Trim("'".ToCharArray()));
                        }
                        if (i + 1 != ss.Length)
                        {
                            if (notLike)
                            {
                                builder.Append(" AND ");
                            }
                            else
                            {
                                builder.Append(" OR ");
                            }
                        }
                    }
                    // The new value is assigned only after the whole string is built. An exception
                    // from a malformed value, such as no second word or no "(", leaves the filter
                    // untouched, and the empty catch lets dom return normally.
                    fchrItemType.Attributes["Value"].Value = builder.ToString();
                }
            }
            catch
            {

            }
            return dom;

        }
        /// <summary>
        /// BI动态模板数据获取 要货申请单
        /// </summary>
        /// <param name="dom">动态的查询模板</param>
        /// <param name="queryData">模板传递过来的查询数据</param>
        /// <returns></returns>

        public XmlDocument DocumentRealStocksTemplateForQuerying(XmlDocument dom, XmlElement queryData)
        {
            try
            {
                // Same item-type rewrite as DocumentTemplateForQuerying, but a fchrCode filter is
                // required first.
                XmlDocument doc = queryData.OwnerDocument;
                XmlNode fchrItemType = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrItemType']");
                XmlNode Code = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrCode']");

                // Without a fchrCode filter the query data's content is replaced by an error
                // element carrying resource text 0166, and the item-type filter is not rewritten.
                if (Code == null)
                {

                    queryData.InnerXml = string.Format("<error>{0}</error>", new object[] { UFIDA_Retail_InputData.RES_STR_INFO_0166 });
                    return dom;
                }
                if (fchrItemType != null)
                {
                    bool notLike = false;
                    string pos = fchrItemType.Attributes["Value"].Value;
                    if (pos.Split(" ".ToCharArray())[1].Trim().ToLower().Equals("not"))
                    {
                        notLike = true;
                    }
                    string[] ss = pos.Split("(".ToCharArray())[1].TrimEnd(")".ToCharArray()).Split(",".ToCharArray());
                    StringBuilder builder = new StringBuilder();
                    for (int i = 0; i < ss.Length; i++)
                    {
                        if (notLike)
                        {
                            builder.AppendFormat("(fchrItemType Not like ''{0}%'')", ss[i].Trim("'".ToCharArray()));
                        }
                        else
                        {
                            builder.AppendFormat("(fchrItemType like ''{0}%'')", ss[i].Trim("'".ToCharArray()));
                        }
                        if (i + 1 != ss.Length)
                        {
                            if (notLike)
                            {
                                builder.Append(" AND ");
                            }
                            else
                            {
                                builder.Append(" OR ");
                            }
                        }
                    }
                    fchrItemType.Attributes["Value"].Value = builder.ToString();
                }
            }
            catch
            {

            }
            return dom;

        }
        #endregion

        #region 报表模板columns动态数据获取
        /// <summary>
        /// Reads per-report switches from the attributes of //Data/ConfigDocument. It then inserts
        /// user-defined query cells and grid columns at the named anchor locations, removes the
        /// produce-date column for two back systems when asked, and hands one specific report to
        /// RequireVouchCusDefine.
        /// </summary>
        public XmlDocument DocumentTemplateForReport(XmlDocument dom)
        {
            XmlNode node = dom.SelectSingleNode("//Data/ConfigDocument");
            string key = "";
            string key1 = "";
            bool CloseGridDefItem = false;
            bool CloseWhereDefItem = false;
            bool CloseGridFreeItem = false;
            bool CloseBatchProductDate = false;            
            try
            {
                XmlElement configDocumentNode = node as XmlElement;
                // Attributes are read one by one inside the try. If a read throws, the flags
                // already read keep their values, and the rest stay false or empty, so none of the
                // later insertions run for an unread location.
                CloseGridDefItem =   Tools.GetBoolAttribute(configDocumentNode, "CloseGridDefItem");
                CloseWhereDefItem = Tools.GetBoolAttribute(configDocumentNode, "CloseWhereDefItem");
                CloseGridFreeItem = Tools.GetBoolAttribute(configDocumentNode, "CloseGridFreeItem");
                key = Tools.GetStringAttribute(configDocumentNode, "GridDefLocation");
                string key2 = Tools.GetStringAttribute(configDocumentNode, "GridFreeLocation");
                key1 = Tools.GetStringAttribute(configDocumentNode, "WhereDefLocation");
                CloseBatchProductDate = Tools.GetBoolAttribute(configDocumentNode, "CloseBatchProductDate");

            }
            catch
            {
                SysPara.SetSysPara("A", "true");
                SysPara.GetBoolean("A");
            }
            // The where cells go into QueryConfig and the grid columns into ReportGrid. The two
            // calls edit different nodes, and each runs only when not switched off and given a
            // non-empty anchor name.
            if (!CloseWhereDefItem && !key1.Equals(""))
            {
                dom = ReportGridItemCDefWhere(dom, key1);
            }
            if (!CloseGridDefItem && !key.Equals(""))
            {
                dom = ReportGridItemCDef(dom, key);
            }
            // Removal applies only when BackSystem is U8SCM or NC5X. Only the first grid child
            // whose MappingName is "fdtmproducedate" (any case) is removed, because the loop
            // breaks right after it.
            if (CloseBatchProductDate)
            {
                if (SysPara.GetString("BackSystem") == "U8SCM" || SysPara.GetString("BackSystem") == "NC5X")
                {
                    XmlNode node1 = dom.SelectSingleNode("//Data/ReportGrid");
                    for (int i = 0; i < node1.ChildNodes.Count; i++)
                    {
                        if (node1.ChildNodes[i].Attributes["MappingName"].Value.ToLower() == "fdtmproducedate")
                        {
                            node1.RemoveChild(node1.ChildNodes[i]);
                            break;
                        }
                    }
                }
            }
            // The match is on the document's BaseURI, which names the file it was loaded from. A
            // template loaded from a string has an empty BaseURI and never takes this branch.
            if (dom.BaseURI.Contains("报表_要货申请单汇总表_R"))
            {
                RequireVouchCusDefine requireVouchCusDefine = new RequireVouchCusDefine();
                dom = requireVouchCusDefine.DocumentTemplateForRequireReport(dom);
            }
            return dom;
        }
        #region 将品号字段显示为平面显示

        /// <summary>
        /// Builds the planar-display columns of the item extension field. The result is empty when
        /// anything is undefined; otherwise it has two parallel lists: one entry per row group of
        /// "code^value" pairs joined by "&amp;", and one multi-line caption per group.
        /// columnHeaderLines receives the largest X position. fieldName is a by-value parameter, so
        /// the value found here stays local.
        /// </summary>
        private ArrayList ItemPlanarColumn(string fieldName, ref int columnHeaderLines)
        {

            StringBuilder strSQL = new StringBuilder();
            ArrayList array = new ArrayList();
            fieldName = "";
            // Three result sets in one batch: the extension field name, its cells with both
            // coordinates above zero ordered by Y then X, and the maximum X of those cells.
            // Ordering by Y is what lets the loop below group cells by Y.
            strSQL.Append("select fchrFieldName from UserDefine Where ftinExtendType=1;");
            strSQL.Append("select * from UserDefineDatas where fchrFieldName= (select Top 1 fchrFieldName from UserDefine Where ftinExtendType=1)and fintDispX>0 and fintDispY>0 order by fintDispY,fintDispX;");
            strSQL.Append("select Max(fintDispX) from UserDefineDatas where fchrFieldName= (select Top 1 fchrFieldName from UserDefine Where ftinExtendType=1);");

            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
            if (ds == null) //没有定义平面显示字段
            {
                return array;
            }
            DataTable columnNameDT = ds.Tables[0];                        //平面显示列的机读代码
            DataTable columnValueDT = ds.Tables[1];                       //平面显示列的预定义显示
            DataTable columnDT = ds.Tables[2];                            //平面显示列的最大X坐标

            //没有平面显示字段
            if (columnNameDT.Rows.Count == 0)
            {
                return array;
            }
            if (columnValueDT.Rows.Count == 0)
            {
                //没有平面显示配置
                return array;
            }
            fieldName = Tools.GetStringColumnValue(columnNameDT.Rows[0]["fchrFieldName"]);

            if (fieldName.Equals(""))
            {
                return array;
            }
            if (columnDT.Rows.Count < 1)
            {
                return array;
            }
            // The largest X becomes the header line count, so each caption is later padded to that
            // many lines.
            columnHeaderLines = Tools.GetIntColumnValue(columnDT.Rows[0][0]);


            string fintDispY = "";
            string fintDispXNext = "";
            string caption = "";
            int iColumn = 0;

            StringBuilder headName = new StringBuilder();
            ArrayList beanWidth = new ArrayList();
            ArrayList textHead = new ArrayList();
            StringBuilder headValue = new StringBuilder();
            bool endInput = false;
            string fchrCode = "";
            ArrayList arrayCoulumValue = new ArrayList();
            string fPos = "";
            int newRow = 0;

            //设置文本区数据
            for (int i = 0; i < columnValueDT.Rows.Count; i++)
            {
                // The variable names are crossed over: fchrCode holds the fchrValue column (the
                // caption text), fPos holds the fchrCode column, and caption holds the X
                // coordinate, which is kept in beanWidth as the target line.
                fintDispY = Tools.GetStringColumnValue(columnValueDT.Rows[i]["fintDispY"]);
                fchrCode = Tools.GetStringColumnValue(columnValueDT.Rows[i]["fchrValue"]);
                caption = Tools.GetStringColumnValue(columnValueDT.Rows[i]["fintDispX"]);
                fPos = Tools.GetStringColumnValue(columnValueDT.Rows[i]["fchrCode"]);


                if (!headName.ToString().Equals(""))
                {
                    headName.AppendFormat("&{0}^{1}", fPos, fchrCode);
                    beanWidth.Add(caption);
                    textHead.Add(fchrCode);
                }
                else
                {
                    headName.AppendFormat("{0}^{1}", fPos, fchrCode);
                    beanWidth.Add(caption);
                    textHead.Add(fchrCode);
                }
                // A group ends when the next row has a different Y or there is no next row. For
                // the last row a fresh GUID stands in for the next Y, and it can never equal a
                // real Y, so the final group is always closed.
                if (columnValueDT.Rows.Count != i + 1)
                {
                    fintDispXNext = Tools.GetStringColumnValue(columnValueDT.Rows[i + 1]["fintDispY"]);
                }
                else
                {
                    fintDispXNext = Guid.NewGuid().ToString();
                }
                if (!fintDispXNext.Equals(fintDispY))
                {
                    endInput = true;
                }
                if (endInput)//换行
                {
                    array.Add(headName.ToString());
                    iColumn = 0;
                    for (int j = 0; j < textHead.Count; j++)
                    {
                        newRow = Convert.ToInt32(beanWidth[j]);
                        if (newRow == iColumn + 1 || newRow - iColumn < 0)
                        {
                            if (headValue.ToString().Equals(""))
                            {
                                headValue.AppendFormat("{0}", textHead[j].ToString());
                                iColumn = iColumn + 1;
                            }
                            else
                            {
                                headValue.Append("\r\n");
                                headValue.AppendFormat("{0}", textHead[j].ToString());
                                iColumn = iColumn + 1;
                            }
                        }
                        else
                        {
                            if (j == 0)
                                iColumn++;
                            for (int hc = newRow - iColumn, n = 0; n < hc; n++)
                            {
                                headValue.AppendFormat("\r\n");
                                iColumn++;
                            }
                            headValue.AppendFormat("{0}", textHead[j].ToString());
                        }
                    }

                    // Short captions are padded with extra line breaks up to the header line
                    // count, so all planar columns have headers of the same height.
                    if (columnHeaderLines > iColumn)
                    {
                        for (int n = 0; n <= columnHeaderLines - iColumn; n++)
                        {
                            headValue.AppendFormat("\r\n");
                        }
                    }
                    arrayCoulumValue.Add(headValue.ToString());

                    //初始化
                    headName = new StringBuilder();
                    textHead = new ArrayList();
                    beanWidth = new ArrayList();
                    headValue = new StringBuilder();
                    endInput = false;
                }
            }
            ArrayList objArray = new ArrayList();
            // Both lists are added only when at least one group was produced. Callers therefore
            // see either zero or two entries and test the count before indexing.
            if (array.Count > 0)
            {
                objArray.Add(array);
                objArray.Add(arrayCoulumValue);
            }
            return objArray;
        }

        /// <summary>
        /// Adds the planar item columns to a report template. A hidden checkbox cell
        /// "fbitIsFreeExtend" is appended to QueryConfig, and one grid column per planar group is
        /// inserted before the column whose MappingName equals location. Each inserted column
        /// carries a Hidden rule bound to that checkbox.
        /// </summary>
        private XmlDocument ReportGridItemFree(XmlDocument objDoc, string location)
        {
            string fieldName = "";
            ArrayList objList = new ArrayList();

            ArrayList objList1 = new ArrayList();

            ArrayList objList2 = new ArrayList();
            int columnHeaderLines = 1;
            objList = ItemPlanarColumn(fieldName, ref columnHeaderLines);
            // Fewer than two entries means ItemPlanarColumn found no configuration, and the
            // template is returned without the checkbox cell.
            if (objList.Count < 2)//没有定义平面显示配置或者没有平面显示字段信息
            {
                return objDoc;
            }
            objList1 = objList[0] as ArrayList;
            objList2 = objList[1] as ArrayList;
            XmlNode grid = objDoc.SelectSingleNode("//Data/ReportGrid");
            XmlNode config = objDoc.SelectSingleNode("//Data/QueryConfig");
            XmlNode field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
            ((XmlElement)field).SetAttribute("ControlType", "5");
            ((XmlElement)field).SetAttribute("ToolTips", "二维展现");
            ((XmlElement)field).SetAttribute("Caption", "二维展现");
            ((XmlElement)field).SetAttribute("Name", "fbitIsFreeExtend");
            ((XmlElement)field).SetAttribute("Hidden", "True");
            ((XmlElement)field).SetAttribute("Enable", "");
            ((XmlElement)field).SetAttribute("ColSpan", "1");
            ((XmlElement)field).SetAttribute("Format", "");
            ((XmlElement)field).SetAttribute("LMark", "");
            ((XmlElement)field).SetAttribute("RMark", "");
            ((XmlElement)field).SetAttribute("Checked", "False");
            // The checkbox cell is appended before the grid is checked, so it is present, still
            // hidden, even when the template has no ReportGrid.
            config.AppendChild(field);
            if (grid == null)
            {
                return objDoc;
            }
            XmlNode field1 = null;
            XmlNode node = null;
            string name = "";
            // If no column name matches location, node keeps the last child the loop visited, so
            // the new columns go in before the last column. node is null only when the grid has no
            // children.
            for (int i = 0; i < grid.ChildNodes.Count; i++)
            {
                node = grid.ChildNodes[i];
                name = node.Attributes["MappingName"].Value;
                if (name.ToLower().Equals(location.ToLower()))
                {
                    break;
                }
            }
            XmlNode xchile = null;
            if (node == null)
            {
                return objDoc;
            }
            for (int i = 0; i < objList1.Count; i++)
            {
                field1 = objDoc.CreateNode(XmlNodeType.Element, "Field", "");
                ((XmlElement)field1).SetAttribute("Caption", objList2[i].ToString());
                ((XmlElement)field1).SetAttribute("MappingName", objList1[i].ToString());
                ((XmlElement)field1).SetAttribute("Format", "P");
                ((XmlElement)field1).SetAttribute("Width", "100");
                ((XmlElement)field1).SetAttribute("Align", "2");
                ((XmlElement)field1).SetAttribute("AllowSort", "1");
                ((XmlElement)field1).SetAttribute("AllowTotal", "0");
                ((XmlElement)field1).SetAttribute("Hidden", "0");
                ((XmlElement)field1).SetAttribute("AllowColLock", "1");
                ((XmlElement)field1).SetAttribute("ColLockState", "0");
                ((XmlElement)field1).SetAttribute("AllowRowSummary", "1");
                ((XmlElement)field1).SetAttribute("ShowSummary", "1");
                ((XmlElement)field1).SetAttribute("ShowSummaryType", "1");
                ((XmlElement)field1).SetAttribute("AllowFilter", "1");
                // Each planar column gets a Hidden element with operator "not contain" on
                // fbitIsFreeExtend and value 1, tying the column's visibility to that checkbox.
                xchile = objDoc.CreateNode(XmlNodeType.Element, "Hidden", "");
                ((XmlElement)xchile).SetAttribute("Type", "QUERY");
                ((XmlElement)xchile).SetAttribute("Field", "fbitIsFreeExtend");
                ((XmlElement)xchile).SetAttribute("Operator", "not contain");
                ((XmlElement)xchile).SetAttribute("Value", "1");
                field1.AppendChild(xchile);

                grid.InsertBefore(field1, node);
            }
            // The header height is capped at 10 lines. ColumnHeaderLines itself is set to 1, and
            // the real count is kept in TempColumnHeaderLines.
            if (columnHeaderLines > 10)//如果超过10行则用10
            {
                columnHeaderLines = 10;
            }
            ((XmlElement)grid).SetAttribute("ColumnHeaderLines", "1");
            ((XmlElement)grid).SetAttribute("TempColumnHeaderLines", columnHeaderLines.ToString());
            // The checkbox cell is made visible only when at least one planar column was inserted.
            if (objList1.Count > 0)
            {
                field.Attributes["Hidden"].Value = "False";
            }
            return objDoc;

        }
        /// <summary>
        /// getItemFreeColumn 获取品号平面扩展信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <returns></returns>
        public DataTable ItemFreeColumn(object sender, ReportEventArgs e)
        {
            // Returns the same planar columns as ReportGridItemFree, but as DataTable rows in the
            // CreateTable layout instead of XML. An empty table means nothing is configured.
            string fieldName = "";
            ArrayList objList = new ArrayList();

            ArrayList objList1 = new ArrayList();

            ArrayList objList2 = new ArrayList();
            int columnHeaderLines = 1;
            DataTable objTable = CreateTable();
            objList = ItemPlanarColumn(fieldName, ref columnHeaderLines);
            // ItemPlanarColumn returns either zero or two entries, so checking for fewer than one
            // is enough before both lists are read.
            if (objList.Count < 1)
            {
                return objTable;
            }
            objList1 = objList[0] as ArrayList;
            objList2 = objList[1] as ArrayList;

            DataRow dr = null;
            for (int i = 0; i < objList1.Count; i++)
            {
                dr = objTable.NewRow();
                dr["Caption"] = objList2[i].ToString();
                dr["MappingName"] = objList1[i].ToString();
                dr["Format"] = "P";
                dr["Width"] = "100";
                dr["Align"] = "2";
                dr["AllowSort"] = "1";
                dr["AllowTotal"] = "0";
                dr["Hidden"] = "0";
                dr["AllowColLock"] = "1";
                dr["ColLockState"] = "0";
                dr["AllowRowSummary"] = "1";
                dr["ShowSummary"] = "1";
                dr["ShowSummaryType"] = "1";
                dr["AllowFilter"] = "1";
                objTable.Rows.Add(dr);
            }


            return objTable;
        }
        #endregion
        #endregion

        #region 报表模板queryconfig动态数据获取

        //BI在组装查询界面
        public XmlDocument DocumentTemplateForReportBack(XmlDocument dom)
        {
            // Returns the template unchanged; all work for this report happens in
            // DocumentTemplateForQueryingBack.
            return dom;


        }
        //BI在组装查询界面
        public XmlDocument DocumentTemplateForQueryingBack(XmlDocument dom, XmlElement queryData)
        {

            // Every existing grid column is removed, scanning from the end so removal does not
            // shift the indices still to be visited. The grid is then rebuilt from scratch: five
            // item columns, visible user-defined item fields, and one column per return reason per
            // statistic kind.
            XmlNode grid = dom.SelectSingleNode("//Data/ReportGrid");
            //标题列
            for (int i = grid.ChildNodes.Count - 1; i >= 0; i--)
            {
                grid.RemoveChild(grid.ChildNodes[i]);
            }


            //标识项目
            string back = "";
            //获取查询
            for (int i = 0; i < queryData.SelectNodes("Filter//MyFilter").Count; i++)
            {
                // The back filter is recognised by its exact Field expression. Its value becomes a
                // WHERE clause over the union below, with the "retailvouchDetail." prefix removed
                // and doubled quotes turned back into single quotes. An empty value restricts the
                // list to the fixed placeholder row; no matching filter leaves back empty, and
                // every reason is listed.
                if (queryData.SelectNodes("Filter//MyFilter")[i].Attributes["Field"].Value == "isnull(cast(retailvouchDetail.fchrbackid as varchar(50)),'''')")
                {

                    if (!string.IsNullOrEmpty(queryData.SelectNodes("Filter//MyFilter")[i].Attributes["Value"].Value))
                    {
                        back = " where " + queryData.SelectNodes("Filter//MyFilter")[i].Attributes["Value"].Value.Replace("retailvouchDetail.", "").Replace("''", "'");
                    }
                    else
                    {
                        back = " where isnull(cast(fchrbackid as varchar(50)),'') in ('C651814D-00DC-48D8-8EFD-AE55E30A8A38')";
                    }


                }
            }
            StringBuilder LocalSQL = new StringBuilder();
            // A fixed row with a blank note is unioned with BackNotes, so the reason list has a
            // column for that placeholder as well as one per stored reason. Rows are ordered by
            // note text.
            LocalSQL.Append("select fchrbackid,fchrbacknotes from (select 'C651814D-00DC-48D8-8EFD-AE55E30A8A38' as fchrbackid,'  ' as fchrbacknotes union select fchrbackid,fchrbacknotes from BackNotes ) a " + back + " order by fchrbacknotes");
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, LocalSQL.ToString());

            //获取column列表头
            ArrayList objArray = new ArrayList();
            ArrayList objArray1 = new ArrayList();
            objArray.AddRange(@"fchritemcode,fchrItemName,fchrSpec,fchrYear,fchrQuarter".Split(','));
            // Captions come from resource text 0179 split on commas and are matched to the five
            // mapping names by index, so that text must yield at least five entries in the same
            // order.
            objArray1.AddRange(UFIDA_Retail_InputData.RES_STR_INFO_0179.Split(','));
            XmlNode field = null;
            for (int i = 0; i < objArray.Count; i++)
            {
                field = dom.CreateNode(XmlNodeType.Element, "Field", "");
                ((XmlElement)field).SetAttribute("Caption", objArray1[i].ToString());
                ((XmlElement)field).SetAttribute("MappingName", objArray[i].ToString());
                ((XmlElement)field).SetAttribute("Format", "");
                ((XmlElement)field).SetAttribute("Width", "100");
                ((XmlElement)field).SetAttribute("Align", "0");
                ((XmlElement)field).SetAttribute("AllowSort", "1");
                ((XmlElement)field).SetAttribute("AllowTotal", "0");
                ((XmlElement)field).SetAttribute("Hidden", "0");
                ((XmlElement)field).SetAttribute("AllowColLock", "1");
                ((XmlElement)field).SetAttribute("ColLockState", "0");
                ((XmlElement)field).SetAttribute("AllowRowSummary", "0");
                ((XmlElement)field).SetAttribute("ShowSummary", "0");
                ((XmlElement)field).SetAttribute("ShowSummaryType", "1");
                ((XmlElement)field).SetAttribute("AllowFilter", "1");
                // Year and quarter columns are hidden by the IsShowYears system setting and the
                // spec column by IsShowSpec, through Hidden elements of type SysPara.
                if (objArray[i].ToString() == "fchrYear" || objArray[i].ToString() == "fchrQuarter")
                {
                    XmlNode Hidden = dom.CreateNode(XmlNodeType.Element, "Hidden", "");
                    ((XmlElement)Hidden).SetAttribute("Type", "SysPara");
                    ((XmlElement)Hidden).SetAttribute("Value", "IsShowYears");
                    field.AppendChild(Hidden);
                }
                if (objArray[i].ToString() == "fchrSpec")
                {
                    XmlNode Hidden = dom.CreateNode(XmlNodeType.Element, "Hidden", "");
                    ((XmlElement)Hidden).SetAttribute("Type", "SysPara");
                    ((XmlElement)Hidden).SetAttribute("Value", "IsShowSpec");
                    field.AppendChild(Hidden);
                }
                grid.AppendChild(field);
            }
            DataTable ItemCDef = ItemUserDefDataTable();
            DataTable UDefhidden = ItemUDefIsHiddenListDataTable();
            string fchrFieldCaption = "";
            string UDefisHidden = "";
            // Item fields fchrItemCDef1 to 16 are added unless the list-visibility table marks
            // them hidden; a field missing from that table counts as hidden. Fields 13 and 14 get
            // format "U", and fields 15 and 16 get "D".
            for (int i = 1; i <= 16; i++)
            {
                UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fchrItemCDef" + i.ToString());
                if (!UDefisHidden.Equals("True"))
                {
                    field = dom.CreateNode(XmlNodeType.Element, "Field", "");
                    fchrFieldCaption = GetItemCDefCaption(ItemCDef, "fchrItemCDef" + i.ToString());
                    ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption);
                    ((XmlElement)field).SetAttribute("MappingName", "fchrItemCDef" + i.ToString());
                    if (i == 13 || i == 14)
                    {
                        ((XmlElement)field).SetAttribute("Format", "U");
                    }
                    else if (i == 15 || i == 16)//NC只有日期定义
                    {
                        ((XmlElement)field).SetAttribute("Format", "D");
                    }
                    else
                    {
                        ((XmlElement)field).SetAttribute("Format", "");
                    }
                    ((XmlElement)field).SetAttribute("Width", "100");
                    ((XmlElement)field).SetAttribute("Align", "0");
                    ((XmlElement)field).SetAttribute("AllowSort", "0");
                    ((XmlElement)field).SetAttribute("AllowTotal", "0");
                    ((XmlElement)field).SetAttribute("Hidden", "False");
                    ((XmlElement)field).SetAttribute("AllowColLock", "1");
                    ((XmlElement)field).SetAttribute("ColLockState", "0");
                    ((XmlElement)field).SetAttribute("AllowRowSummary", "0");
                    ((XmlElement)field).SetAttribute("ShowSummary", "0");
                    ((XmlElement)field).SetAttribute("ShowSummaryType", "1");
                    ((XmlElement)field).SetAttribute("AllowFilter", "1");

                    grid.AppendChild(field);
                }
            }

            //获取DATASET数据        
            string[] sourceKind = new string[2];
            // The default kinds are quantity, amount and count. A "staticKind" filter, if present,
            // replaces them with its comma-separated value.
            sourceKind = "数量,金额,单数".Split(',');

            for (int i = 0; i < queryData.SelectNodes("Filter//MyFilter").Count; i++)
            {
                if (queryData.SelectNodes("Filter//MyFilter")[i].Attributes["Field"].Value == "staticKind")
                {
                    sourceKind = queryData.SelectNodes("Filter//MyFilter")[i].Attributes["Value"].Value.Split(',');
                }
            }

            // Columns are reasons times kinds. With three reasons and the default kinds, nine
            // columns named like "note(数量)" are added. Amount gets format M, quantity Q and count
            // "#0"; any other kind gets no Format attribute.
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                for (int i = 0; i < sourceKind.Length; i++)
                {
                    field = dom.CreateNode(XmlNodeType.Element, "Field", "");
                    ((XmlElement)field).SetAttribute("Caption", dr["fchrbacknotes"].ToString() + "(" + sourceKind[i].ToString() + ")");
                    ((XmlElement)field).SetAttribute("MappingName", dr["fchrbacknotes"].ToString() + "(" + sourceKind[i].ToString() + ")");
                    if (sourceKind[i].Equals("金额"))
                    {
                        ((XmlElement)field).SetAttribute("Format", "M");
                    }
                    if (sourceKind[i].Equals("数量"))
                    {
                        ((XmlElement)field).SetAttribute("Format", "Q");
                    }
                    if (sourceKind[i].Equals("单数"))
                    {
                        ((XmlElement)field).SetAttribute("Format", "#0");
                    }

                    ((XmlElement)field).SetAttribute("Width", "120");
                    ((XmlElement)field).SetAttribute("Align", "2");
                    ((XmlElement)field).SetAttribute("AllowSort", "1");
                    ((XmlElement)field).SetAttribute("AllowTotal", "0");
                    ((XmlElement)field).SetAttribute("Hidden", "0");
                    ((XmlElement)field).SetAttribute("AllowColLock", "1");
                    ((XmlElement)field).SetAttribute("ColLockState", "0");
                    ((XmlElement)field).SetAttribute("AllowRowSummary", "1");
                    ((XmlElement)field).SetAttribute("ShowSummary", "1");
                    ((XmlElement)field).SetAttribute("ShowSummaryType", "1");
                    ((XmlElement)field).SetAttribute("AllowFilter", "1");
                    grid.AppendChild(field);

                }
            }
            return dom;
        }

        /// <summary>
        /// Builds the column list of the return-reason report as DataTable rows instead of XML.
        /// Unlike DocumentTemplateForQueryingBack, every name gets one row per kind: the five item
        /// columns, the visible user-defined fields, and every BackNotes reason, with no filter on
        /// the reasons.
        /// </summary>
        public DataTable ItemBackColumn(object sender, ReportEventArgs e)
        {

            ArrayList objArray = new ArrayList();
            ArrayList objArray1 = new ArrayList();
            ArrayList objArray2 = new ArrayList();
            DataTable objTable = CreateTable();
            #region 获取原因备注

            //获取原因备注
            string back = "";
            StringBuilder LocalSQL = new StringBuilder();
            // Same placeholder-plus-BackNotes union as the XML version, but without a WHERE
            // clause, so every stored reason gets columns.
            LocalSQL.Append("select 'C651814D-00DC-48D8-8EFD-AE55E30A8A38' as fchrbackid,'  ' as fchrbacknotes union select fchrbackid,fchrbacknotes from BackNotes order by fchrbacknotes");
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, LocalSQL.ToString());
            DataTable backTable = ds.Tables[0];
            #endregion
            //获取column列表头
            objArray.AddRange(@"fchritemcode,fchrItemName,fchrSpec,fchrYear,fchrQuarter".Split(','));
            // objArray holds mapping names and objArray2 holds captions, filled in the same order.
            // The loop below reads both at the same index, so the resource text must supply
            // exactly five captions for the lists to stay aligned.
            objArray2.AddRange(UFIDA_Retail_InputData.RES_STR_INFO_0179.Split(','));

            DataTable ItemCDef = ItemUserDefDataTable();
            DataTable UDefhidden = ItemUDefIsHiddenListDataTable();
            string fchrFieldCaption = "";
            string UDefisHidden = "";
            for (int i = 1; i <= 16; i++)
            {
                UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fchrItemCDef" + i.ToString());
                if (!UDefisHidden.Equals("True"))
                {
                    fchrFieldCaption = GetItemCDefCaption(ItemCDef, "fchrItemCDef" + i.ToString());
                    objArray2.Add(fchrFieldCaption);
                    objArray.Add("fchrItemCDef" + i.ToString());
                }
            }

            foreach (DataRow dr in backTable.Rows)
            {
                objArray.Add(dr["fchrbacknotes"].ToString());
                objArray2.Add(dr["fchrbacknotes"].ToString());
            }

            //获取DATASET数据        
            string[] sourceKind = new string[2];
            // The kinds are read from the query control at position 5, cast to RefControl; the
            // lookup is by position, not by name. An empty value falls back to quantity, amount
            // and count.
            if (((RefControl)e.QueryControls[5]).ControlValue == "")
            { sourceKind = "数量,金额,单数".Split(','); }
            else
            { sourceKind = ((RefControl)e.QueryControls[5]).ControlValue.Split(','); }

            //显式赋列值
            DataRow dr1 = null;
            // For each name every kind adds a row named "name(kind)". With 5 item columns, 2
            // visible user fields, 3 reasons and 3 kinds, that makes 30 rows.
            for (int i = 0; i < objArray.Count; i++)
            {
                for (int j = 0; j < sourceKind.Length; j++)
                {
                    // An empty kind ends the inner loop for that name, so a value such as "数量,,金额"
                    // yields only the quantity column.
                    if (string.IsNullOrEmpty(sourceKind[j]))
                    {
                        break;
                    }
                    dr1 = objTable.NewRow();
                    dr1["Caption"] = objArray2[i].ToString() + "(" + sourceKind[j].ToString() + ")";
                    dr1["MappingName"] = objArray[i].ToString() + "(" + sourceKind[j].ToString() + ")";
                    if (sourceKind[j].Equals("金额"))
                    {
                        dr1["Format"] = "M";
                    }
                    if (sourceKind[j].Equals("数量"))
                    {
                        dr1["Format"] = "Q";
                    }
                    if (sourceKind[j].Equals("单数"))
                    {
                        dr1["Format"] = "#0";
                    }
                    dr1["Width"] = "120";
                    dr1["Align"] = "2";
                    dr1["AllowSort"] = "1";
                    dr1["AllowTotal"] = "0";
                    dr1["Hidden"] = "0";
                    dr1["AllowColLock"] = "1";
                    dr1["ColLockState"] = "0";
                    dr1["AllowRowSummary"] = "1";
                    dr1["ShowSummary"] = "1";
                    dr1["ShowSummaryType"] = "1";
                    dr1["AllowFilter"] = "1";


                    objTable.Rows.Add(dr1);



                }
            }
            return objTable;
        }


        /// <summary>
        /// Defines the 14 string columns used by ItemFreeColumn and ItemBackColumn. Their names are
        /// the same attribute names written on grid Field elements, so a row carries the same
        /// settings as an XML column.
        /// </summary>
        private DataTable CreateTable()
        {
            DataTable dt = new DataTable();
            DataColumn dc = new DataColumn();
            dc.ColumnName = "MappingName";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "Caption";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "Format";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "Width";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "Align";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "AllowSort";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "AllowTotal";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "Hidden";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "AllowColLock";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "ColLockState";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "AllowRowSummary";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "ShowSummary";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "ShowSummaryType";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "AllowFilter";
            dc.DataType = typeof(string);
            dt.Columns.Add(dc);
            return dt;
        }

        /// <summary>
        /// 动态改变报表的选项
        /// </summary>
        /// <param name="objDoc">查询json脚本xml模板</param>
        /// <param name="location">选项种类（平面，品项用户定义，端点用户定义）</param>
        /// <returns></returns>
        private XmlDocument ReportGridItemCDef(XmlDocument objDoc, string location)
        {
            // Inserts the user-defined item fields as grid columns before the column whose
            // MappingName equals location. When no name matches, the last column is used as the
            // anchor, and an empty grid returns the template unchanged.
            XmlNode grid = objDoc.SelectSingleNode("//Data/ReportGrid");
            if (grid == null)
            {
                return objDoc;
            }
            XmlNode field = null;
            XmlNode node = null;
            string name = "";
            DataTable ItemCDef = ItemUserDefDataTable();
            DataTable UDefhidden = ItemUDefIsHiddenListDataTable();
            for (int i = 0; i < grid.ChildNodes.Count; i++)
            {
                node = grid.ChildNodes[i];
                name = node.Attributes["MappingName"].Value;
                if (name.ToLower().Equals(location.ToLower()))
                {
                    break;
                }
            }
            if (node == null)
            {
                return objDoc;
            }

            string fchrFieldCaption = "";
            string UDefisHidden = "";
            // The report caption on //Data decides the field count. Only captions containing one
            // of the eight listed titles get fields 1 to 36; for every other report length stays 0
            // and nothing is inserted.
            string title = objDoc.SelectSingleNode("//Data").Attributes["Caption"].Value;
            int length = 0;
            if (title.Contains("店存余额表") || title.Contains("商品盘盈盘亏表") || title.Contains("商品盘点盈亏预查") || title.Contains("盘点复核") || title.Contains("商品可用量查询") || title.Contains("零售单及退货单汇总") || title.Contains("零售单及退货单明细") || title.Contains("营业员业绩查询表"))
            {
                length = 36;
            }

            for (int i = 1; i <= length; i++)
            {
                UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fchrItemCDef" + i.ToString());
                if (!UDefisHidden.Equals("True"))
                {
                    field = objDoc.CreateNode(XmlNodeType.Element, "Field", "");
                    fchrFieldCaption = GetItemCDefCaption(ItemCDef, "fchrItemCDef" + i.ToString());
                    ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption);
                    ((XmlElement)field).SetAttribute("MappingName", "fchrItemCDef" + i.ToString());
                    // Fields 13, 14 and 29 to 36 get format "U", fields 15 and 16 get "D", and the
                    // rest get no format. Fields 11 to 14 are right-aligned (Align 2) and all
                    // others left-aligned.
                    if (i == 13 || i == 14 || i == 29 || i == 30 || i == 31 || i == 32 || i == 33 || i == 34 || i == 35 || i == 36)
                    {
                        ((XmlElement)field).SetAttribute("Format", "U");
                    }
                    else if (i == 15 || i == 16)//NC只有日期定义
                    {
                        ((XmlElement)field).SetAttribute("Format", "D");
                    }
                    else
                    {
                        ((XmlElement)field).SetAttribute("Format", "");
                    }
                    ((XmlElement)field).SetAttribute("Width", "100");
                    if (i == 11 || i == 12 || i == 13 || i == 14)//原单号右对齐显示
                    {
                        ((XmlElement)field).SetAttribute("Align", "2");
                    }
                    else
                    {
                        ((XmlElement)field).SetAttribute("Align", "0");
                    }
                    ((XmlElement)field).SetAttribute("AllowSort", "0");
                    ((XmlElement)field).SetAttribute("AllowTotal", "0");
                    ((XmlElement)field).SetAttribute("Hidden", "False");
                    ((XmlElement)field).SetAttribute("AllowColLock", "1");
                    ((XmlElement)field).SetAttribute("ColLockState", "0");
                    ((XmlElement)field).SetAttribute("AllowRowSummary", "0");
                    ((XmlElement)field).SetAttribute("ShowSummary", "0");
                    ((XmlElement)field).SetAttribute("ShowSummaryType", "1");
                    ((XmlElement)field).SetAttribute("AllowFilter", "1");
                    // When the query config has a fbitShowDetail cell, each inserted column gets a
                    // Hidden rule "not contain 1" on that cell. This pairs with SetDetailStatus,
                    // which disables the ItemCDef filters when the detail checkbox is off.
                    XmlNode Where = objDoc.SelectSingleNode("//Data/QueryConfig/Cell[@Name='fbitShowDetail']");
                    if (Where != null)
                    {
                        try
                        {
                            //只有品牌合计表不能添加这个WHERE条件
                            XmlNode field1 = objDoc.CreateNode(XmlNodeType.Element, "Hidden", "");
                            ((XmlElement)field1).SetAttribute("Type", "QUERY");
                            ((XmlElement)field1).SetAttribute("Field", "fbitShowDetail");
                            ((XmlElement)field1).SetAttribute("Operator", "not contain");
                            ((XmlElement)field1).SetAttribute("Value", "1");
                            field.AppendChild(field1);
                        }
                        catch (Exception)
                        {
                        }
                    }
                    // All fields are inserted before the same anchor node, so they appear in
                    // ascending field order just ahead of it.
                    grid.InsertBefore(field, node);
                }
            }
            return objDoc;
        }

        /// <summary>
        /// Looks up a field's caption by its database name. When the field is missing or its
        /// caption is blank, the name itself is returned; for example an unknown "fchrItemCDef7"
        /// shows as "fchrItemCDef7".
        /// </summary>
        private string GetItemCDefCaption(DataTable objTable, string fieldName)
        {
            string ret = "";
            DataView dv = objTable.DefaultView;
            // The filter is set on the table's DefaultView, which every call on the same table
            // shares. Each call overwrites the filter before use, and ToTable copies out the
            // matching rows.
            dv.RowFilter = string.Format("fchrDicDbName='{0}'", fieldName);
            DataTable vTable = dv.ToTable();
            if (vTable.Rows.Count < 1)
            {
                return fieldName;
            }
            ret = Tools.GetStringColumnValue(vTable.Rows[0]["fchrItem"]);
            if (ret.Equals(""))
            {
                ret = fieldName;
            }
            return ret;
        }

        /// <summary>
        /// Returns the Hidden column as text. A missing field or a blank value gives "True", so
        /// callers that test for "True" treat any unknown field as hidden.
        /// </summary>
        private string GetItemCDefIsHidden(DataTable objTable, string fieldName)
        {
            string ret = "";
            DataView dv = objTable.DefaultView;
            dv.RowFilter = string.Format("fchrDicDbName='{0}'", fieldName);
            DataTable vTable = dv.ToTable();
            if (vTable.Rows.Count < 1)
            {
                return "True";
            }
            ret = Tools.GetStringColumnValue(vTable.Rows[0]["Hidden"]);
            if (ret.Equals(""))
            {
                ret = "True";
            }
            return ret;
        }
        private DataTable ItemUDefIsHiddenListDataTable()
        {
            StringBuilder strSQL = new StringBuilder();
            // The CASE turns fbitInputList into text: 1 or 'True' gives 'False' (shown), and 0 and
            // everything else gives 'True' (hidden). Only used fields of the 商品 class are read.
            strSQL.Append(" select fchrDicDbName,(CASE WHEN fbitInputList=1 THEN 'False' WHEN fbitInputList=0 THEN 'True' ");
            strSQL.Append(" WHEN fbitInputList='True' THEN 'False' WHEN fbitUsed='False' THEN 	'True'	ELSE 'True' END ) as Hidden  ");
            strSQL.Append("  FROM RMUserDefBase WHERE fbitUsed=1 and fchrClass = '商品' ");

            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
            DataTable dt = new DataTable();
            // A missing result set gives an empty table instead of null.
            if (ds != null && ds.Tables.Count > 0)
            {
                dt = ds.Tables[0];
            }
            return dt;
        }

        private DataTable ItemUDefIsHiddenWhereDataTable()
        {
            StringBuilder strSQL = new StringBuilder();
            // Same mapping as the list version but on fbitInputWhere, and header (单据头) fields are
            // included as well. This lets the header UH fields used in ReportGridItemCDefWhere
            // find their where-visibility.
            strSQL.Append(" select fchrDicDbName,(CASE WHEN fbitInputWhere=1 THEN 'False' WHEN fbitInputWhere=0 THEN 'True' ");
            strSQL.Append(" WHEN fbitInputWhere='True' THEN 'False' WHEN fbitUsed='False' THEN 	'True'	ELSE 'True' END ) as Hidden  ");
            strSQL.Append("  FROM RMUserDefBase WHERE fbitUsed=1 and (fchrClass = '商品' or fchrClass='单据头') ");

            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
            DataTable dt = new DataTable();
            if (ds != null && ds.Tables.Count > 0)
            {
                dt = ds.Tables[0];
            }
            return dt;
        }

        private DataTable ItemUserDefDataTable()
        {
            // Captions for both item and header fields, with no fbitUsed filter, so an unused
            // field still has a caption if it is asked for.
            string strSQL = "SELECT  distinct fchrDicDbName, fchrItem FROM RMUserDefBase WHERE fchrClass = '商品' or fchrClass='单据头'";
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL);
            DataTable dt = new DataTable();
            if (ds != null && ds.Tables.Count > 0)
            {
                dt = ds.Tables[0];
            }
            return dt;
        }
        /// <summary>
        /// 动态改变报表的选项
        /// </summary>
        /// <param name="objDoc">查询json脚本xml模板</param>
        /// <param name="location">选项种类（平面，品项用户定义，端点用户定义）</param>
        /// <returns></returns>
        private XmlDocument ReportGridItemCDefWhere(XmlDocument objDoc, string location)
        {
            // Inserts query cells before the QueryConfig cell whose Name equals location. When no
            // name matches, the last cell is used as the anchor. User-defined item fields are
            // inserted first, then, if //Data has UseRMUserDef="1", the header UH fields.
            XmlNode config = objDoc.SelectSingleNode("//Data/QueryConfig");
            if (config == null)
            {
                return objDoc;
            }
            XmlNode field = null;
            XmlNode vchile = null;

            XmlNode vchile1;
            XmlNode node = null;
            string name = "";
            for (int i = 0; i < config.ChildNodes.Count; i++)
            {
                node = config.ChildNodes[i];
                name = node.Attributes["Name"].Value;
                if (name.ToLower().Equals(location.ToLower()))
                {
                    break;
                }
            }
            DataTable ItemCDef = ItemUserDefDataTable();
            DataTable UDefhidden = ItemUDefIsHiddenWhereDataTable();
            string fchrFieldCaption = "";
            if (node == null)
            {
                return objDoc;
            }
            string UDefisHidden = "";
            //品项代码
            string title = objDoc.SelectSingleNode("//Data").Attributes["Caption"].Value;
            int length = 0;
            // The same eight report titles as ReportGridItemCDef unlock item fields 1 to 36; other
            // reports skip straight to the header fields.
            if (title.Contains("店存余额表") || title.Contains("商品盘盈盘亏表") || title.Contains("商品盘点盈亏预查") || title.Contains("盘点复核") || title.Contains("商品可用量查询") || title.Contains("零售单及退货单汇总") || title.Contains("零售单及退货单明细") || title.Contains("营业员业绩查询表"))
            {
                length = 36;
            }
            for (int i = 1; i <= length; i++)
            {
                UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fchrItemCDef" + i.ToString());
                if (!UDefisHidden.Equals("True"))
                {

                    //用户定义
                    field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
                    fchrFieldCaption = GetItemCDefCaption(ItemCDef, "fchrItemCDef" + i.ToString());
                    ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption);
                    ((XmlElement)field).SetAttribute("Name", "fchrItemCDef" + i.ToString());
                    ((XmlElement)field).SetAttribute("ControlType", "6");
                    ((XmlElement)field).SetAttribute("LMark", "''");
                    ((XmlElement)field).SetAttribute("RMark", "''");
                    ((XmlElement)field).SetAttribute("Operator", "=");
                    ((XmlElement)field).SetAttribute("ColSpan", "1");
                    ((XmlElement)field).SetAttribute("Hidden", GetItemCDefIsHidden(UDefhidden, "fchrItemCDef" + i.ToString()));
                    // Fields 13 and 14 get format "U"; fields 15 and 16 get "Date" here, where the
                    // grid uses "D".
                    if (i == 13 || i == 14)
                    {
                        ((XmlElement)field).SetAttribute("Format", "U");
                    }
                    else if (i == 15 || i == 16)//NC只有日期定义
                    {
                        ((XmlElement)field).SetAttribute("Format", "Date");
                    }
                    else
                    {
                        ((XmlElement)field).SetAttribute("Format", "");
                    }
                    // Each item cell is a multi-select reference (ControlType 6) whose picker
                    // template is "Ref_ItemCDef" plus the field number. It allows exclusion and
                    // null selection, and shows a selected panel.
                    vchile = objDoc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    ((XmlElement)vchile).SetAttribute("Type", "查询模板");
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "Template", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "Ref_ItemCDef" + i.ToString());
                    ((XmlElement)vchile1).SetAttribute("Returntype", "ID");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "MultiSelect", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "True");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "PageNumber", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "15");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectFormWidth", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "700");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectFormHeight", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "600");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "AllowExclude", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "True");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "AllowShowNull", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "True");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectedPanelVisible", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "True");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectedPanelHeight", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "150");
                    vchile.AppendChild(vchile1);
                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "ExcludePamameter", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "fchrItemIDByNo");
                    vchile.AppendChild(vchile1);

                    vchile1 = objDoc.CreateNode(XmlNodeType.Element, "IsCustomFilter", "");
                    ((XmlElement)vchile1).SetAttribute("Value", "True");
                    vchile.AppendChild(vchile1);

                    field.AppendChild(vchile);
                    config.InsertBefore(field, node);


                }

            }

            //判断端点用户定义是否启用
            XmlNode rpt = objDoc.SelectSingleNode("//Data");
            // Header fields are added only when //Data carries UseRMUserDef with value exactly
            // "1"; a missing attribute or any other value stops here.
            if (rpt.Attributes["UseRMUserDef"] == null)
            {
                return objDoc;
            }
            string useRMDef = rpt.Attributes["UseRMUserDef"].Value;

            if (useRMDef != "1")
            {
                return objDoc;
            }

            // Header fields 1 to 16 are split by number. 4 and 6 are dates, 5 and 15 integers, and
            // 7 and 16 decimals, each shown as a lower/upper pair of cells; the rest are text
            // fields named fchrUH plus the number.
            for (int i = 1; i <= 16; i++)
            {
                // The pattern '%UH1' matches only names ending in "UH1", so fchrUH1 is found but
                // not fchrUH11. The data-source query runs for every number, even though only the
                // text fields use its result.
                string strSQL = "select fintDataSource from rmuserdefbase where fchrDicDbName like '%UH" + i.ToString() + "'";
                object refType = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);

                if (i == 5 || i == 15 || i == 7 || i == 16 || i == 4 || i == 6)
                {
                    string name1 = "";
                    string format1 = "";
                    if (i == 7 || i == 16)
                    {
                        name1 = "flotUH" + i.ToString();
                        format1 = "double";
                        UDefisHidden = GetItemCDefIsHidden(UDefhidden, "flotUH" + i.ToString());
                    }
                    else if (i == 5 || i == 15)
                    {
                        name1 = "fintUH" + i.ToString();
                        format1 = "int";
                        UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fintUH" + i.ToString());
                    }
                    else
                    {
                        name1 = "fdtmUH" + i.ToString();
                        format1 = "yyyy-MM-dd";
                        UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fdtmUH" + i.ToString());
                    }
                    if (UDefisHidden.Equals("True"))
                    {
                        continue;
                    }
                    // Date ranges use ControlType 3 with an unchecked checkbox. Their defaults are
                    // 1900-1-1 for the lower bound and 2999-1-1 for the upper, so an unticked
                    // range does not narrow the query.
                    if (i == 4 || i == 6)
                    {
                        field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
                        fchrFieldCaption = GetItemCDefCaption(ItemCDef, name1);
                        ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption + "下限");
                        ((XmlElement)field).SetAttribute("Name", name1 + "Start");
                        ((XmlElement)field).SetAttribute("ControlType", "3");
                        ((XmlElement)field).SetAttribute("LMark", "''");
                        ((XmlElement)field).SetAttribute("RMark", "''");
                        ((XmlElement)field).SetAttribute("Operator", "=");
                        ((XmlElement)field).SetAttribute("Format", format1);
                        ((XmlElement)field).SetAttribute("ShowCheckBox", "true");
                        ((XmlElement)field).SetAttribute("Checked", "False");
                        ((XmlElement)field).SetAttribute("ControlValue", "1900-1-1");
                        config.InsertBefore(field, node);
                        field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
                        fchrFieldCaption = GetItemCDefCaption(ItemCDef, name1);
                        ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption + "上限");
                        ((XmlElement)field).SetAttribute("Name", name1 + "End");
                        ((XmlElement)field).SetAttribute("ControlType", "3");
                        ((XmlElement)field).SetAttribute("LMark", "''");
                        ((XmlElement)field).SetAttribute("RMark", "''");
                        ((XmlElement)field).SetAttribute("Operator", "=");
                        ((XmlElement)field).SetAttribute("Format", format1);
                        ((XmlElement)field).SetAttribute("ShowCheckBox", "true");
                        ((XmlElement)field).SetAttribute("Checked", "False");
                        ((XmlElement)field).SetAttribute("ControlValue", "2999-1-1");
                        config.InsertBefore(field, node);
                    }
                    else
                    {
                        field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
                        fchrFieldCaption = GetItemCDefCaption(ItemCDef, name1);
                        ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption + "下限");
                        ((XmlElement)field).SetAttribute("Name", name1 + "Start");
                        ((XmlElement)field).SetAttribute("ControlType", "1");
                        ((XmlElement)field).SetAttribute("LMark", "''");
                        ((XmlElement)field).SetAttribute("RMark", "''");
                        ((XmlElement)field).SetAttribute("Operator", "=");
                        ((XmlElement)field).SetAttribute("Format", format1);
                        config.InsertBefore(field, node);
                        field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
                        fchrFieldCaption = GetItemCDefCaption(ItemCDef, name1);
                        ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption + "上限");
                        ((XmlElement)field).SetAttribute("Name", name1 + "End");
                        ((XmlElement)field).SetAttribute("ControlType", "1");
                        ((XmlElement)field).SetAttribute("LMark", "''");
                        ((XmlElement)field).SetAttribute("RMark", "''");
                        ((XmlElement)field).SetAttribute("Operator", "=");
                        ((XmlElement)field).SetAttribute("Format", format1);
                        config.InsertBefore(field, node);
                    }
                    continue;
                }

                UDefisHidden = GetItemCDefIsHidden(UDefhidden, "fchrUH" + i.ToString());
                if (!UDefisHidden.Equals("True"))
                {
                    field = objDoc.CreateNode(XmlNodeType.Element, "Cell", "");
                    fchrFieldCaption = GetItemCDefCaption(ItemCDef, "fchrUH" + i.ToString());
                    ((XmlElement)field).SetAttribute("Caption", fchrFieldCaption);
                    ((XmlElement)field).SetAttribute("Name", "fchrUH" + i.ToString());
                    // A data source of "0" gives a plain quoted text box. Any other value,
                    // including no row, gives a reference-style cell without quote marks.
                    if (refType != null && refType.ToString() == "0")//普通模式
                    {
                        ((XmlElement)field).SetAttribute("ControlType", "1");
                        ((XmlElement)field).SetAttribute("LMark", "''");
                        ((XmlElement)field).SetAttribute("RMark", "''");
                    }
                    else
                    {
                        ((XmlElement)field).SetAttribute("ControlType", "6");
                        ((XmlElement)field).SetAttribute("ColSpan", "1");
                        ((XmlElement)field).SetAttribute("LMark", "");
                        ((XmlElement)field).SetAttribute("RMark", "");
                    }

                    ((XmlElement)field).SetAttribute("Operator", "=");
                    ((XmlElement)field).SetAttribute("Format", "");
                    // Picker parameters are attached only for data source "1". Unlike the item
                    // cells, exclusion and custom filtering are turned off.
                    if (refType != null && refType.ToString() == "1")//参照模式
                    {
                        vchile = objDoc.CreateNode(XmlNodeType.Element, "InitParams", "");
                        ((XmlElement)vchile).SetAttribute("Type", "查询模板");
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "Template", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "Ref_UH" + i.ToString());
                        ((XmlElement)vchile1).SetAttribute("Returntype", "ID");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "MultiSelect", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "True");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "PageNumber", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "15");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectFormWidth", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "700");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectFormHeight", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "600");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "AllowExclude", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "false");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "AllowShowNull", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "True");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectedPanelVisible", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "True");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "SelectedPanelHeight", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "150");
                        vchile.AppendChild(vchile1);
                        vchile1 = objDoc.CreateNode(XmlNodeType.Element, "IsCustomFilter", "");
                        ((XmlElement)vchile1).SetAttribute("Value", "false");
                        vchile.AppendChild(vchile1);

                        field.AppendChild(vchile);
                    }

                    config.InsertBefore(field, node);
                }
            }
            return objDoc;
        }
        #endregion

        #region //动态改变查询品牌平面搜索
        /// <summary>
        /// BI建立jsson的时候，数据处理
        /// </summary>
        /// <param name="dom"></param>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForReportItem(XmlDocument dom)
        {
            // Adjusts item user-defined columns in a report grid. Each column whose Desc starts
            // with fchrItemCDef takes its caption, visibility, filterability and width from the
            // used 商品 definition, and columns that are undefined or not shown in lists are
            // removed.
            if (dom == null)
            {
                return dom;
            }
            XmlNode grid = dom.SelectSingleNode("//ReportGrid");

            XmlNode field = null;
            string depict = "";
            XmlNode field1 = dom.SelectSingleNode("Root"); //平面
            //显式赋列值
            List<XmlNode> removeNodelist = new List<XmlNode>();

            // Removals are only collected during the scan. Removing a child inside the index loop
            // would shift the following siblings and skip one.
            for (int i = 0; i < grid.ChildNodes.Count; i++)
            {
                field = grid.ChildNodes[i];
                if (field.Attributes["Desc"] == null)
                {
                    continue;
                }
                if (field.Attributes["Desc"].Value == null)
                {
                    continue;
                }
                
                depict =field.Attributes["Desc"].Value;

                if (depict.StartsWith("fchrItemCDef"))
                {
                    string strSQL = string.Format("SELECT distinct * FROM RMUserDefBase WHERE fchrClass = '商品' AND fbitUsed = 1 AND fchrDicDbName='{0}'", depict);
                    DataTable dtUserDef = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                    if (dtUserDef == null || dtUserDef.Rows.Count == 0)
                    {
                        removeNodelist.Add(field);
                        continue;
                    }
                    //设置用户自定义的列

                    field.Attributes["Caption"].Value = dtUserDef.Rows[0]["fchrItem"].ToString();

                    // A list flag of "True" shows the column, and "False" removes it below. Any
                    // other value, such as a database null that reads as an empty string, hides
                    // the column (Hidden "1") but keeps it in the grid.
                    field.Attributes["Hidden"].Value = (dtUserDef.Rows[0]["fbitInputList"].ToString() == "True" ? "0" : "1");
                    if (dtUserDef.Rows[0]["fbitInputList"].ToString() == "False") removeNodelist.Add(field);
                    field.Attributes["AllowFilter"].Value = (dtUserDef.Rows[0]["fbitInputWhere"].ToString() == "True" ? "1" : "0");
                    // Width is the defined length plus 100, with a null length counted as 0. For
                    // example a length of 20 gives "120".
                    field.Attributes["Width"].Value = Convert.ToString(Convert.ToInt32(dtUserDef.Rows[0]["fintLength"] is DBNull ? 0 : dtUserDef.Rows[0]["fintLength"]) + 100);
                }
            }
            if (removeNodelist.Count > 0)
            {
                for (int i = 0; i < removeNodelist.Count; i++)
                {
                    grid.RemoveChild(removeNodelist[i]);
                }
            }
            return dom;
        }

        /// <summary>
        /// BI参照模板处理
        /// </summary>
        /// <param name="dom"></param>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForRefItemCDef(XmlDocument dom)
        {
            // For a reference template, every column of //Grid takes its caption from the 商品
            // definition named in its Desc. The Root element's caption becomes that caption plus
            // "查询", so it ends up reflecting the last column.
            if (dom == null)
            {
                return dom;
            }
            XmlNode grid = dom.SelectSingleNode("//Grid");

            XmlNode field = null;
            StringBuilder builder = new StringBuilder("SELECT  distinct   fchrItem as [Value] FROM RMUserDefBase WHERE fchrClass = '商品' AND fchrDicDbName=");
            string depict = "";
            string caption = "";
            XmlNode field1 = dom.SelectSingleNode("Root"); //平面

            for (int i = 0; i < grid.ChildNodes.Count; i++)
            {
                field = grid.ChildNodes[i];
                depict = field.Attributes["Desc"].Value;
                string strSQL = builder.ToString() + string.Format("'{0}'", depict);
                // The caption query filters only by class and field name, not by fbitUsed, so
                // unused definitions still name their column.
                caption = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL).ToString();
                field.Attributes["Caption"].Value = caption;
                field1.Attributes["Caption"].Value = caption + "查询";
            }
            return dom;
        }

        /// <summary>
        /// Same per-column update as DocumentTemplateForReportItem for a reference grid, except
        /// that nothing is removed: undefined columns are skipped and keep their template settings.
        /// Numeric definitions also get a number format.
        /// </summary>
        public XmlDocument DocumentTemplateForRefItem(XmlDocument dom)
        {
            if (dom == null)
            {
                return dom;
            }
            XmlNode grid = dom.SelectSingleNode("//Grid");

            XmlNode field = null;
            string depict = "";
            XmlNode field1 = dom.SelectSingleNode("Root"); //平面
            for (int i = 0; i < grid.ChildNodes.Count; i++)
            {
                field = grid.ChildNodes[i];
                depict = field.Attributes["Desc"].Value;
                if (depict.StartsWith("fchrItemCDef"))
                {
                    string strSQL = string.Format("SELECT distinct * FROM RMUserDefBase WHERE fchrClass = '商品' AND fbitUsed = 1 AND fchrDicDbName='{0}'", depict);
                    DataTable dtUserDef = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
                    if (dtUserDef == null || dtUserDef.Rows.Count == 0)
                    {
                        continue;
                    }
                    //设置用户自定义的列
                    //.fchrItem  别名
                    field.Attributes["Caption"].Value = dtUserDef.Rows[0]["fchrItem"].ToString();
                    field.Attributes["Hidden"].Value = (dtUserDef.Rows[0]["fbitInputList"].ToString() == "True" ? "0" : "1");
                    field.Attributes["AllowFilter"].Value = (dtUserDef.Rows[0]["fbitInputWhere"].ToString() == "True" ? "1" : "0");
                    field.Attributes["Width"].Value = Convert.ToString(Convert.ToInt32(dtUserDef.Rows[0]["fintLength"] is DBNull ? 0 : dtUserDef.Rows[0]["fintLength"]) + 100);
                    // Only definitions whose type is 数字 get a format, taken from DecimalToFormat.
                    if (dtUserDef.Rows[0]["fchrType"].ToString() == "数字")
                    {
                        field.Attributes["Format"].Value = DecimalToFormat(dtUserDef.Rows[0]["ftinDecimalDigits"].ToString());
                    }
                }
            }
            return dom;
        }
        /// <summary>
        /// decimal to format
        /// </summary>
        /// <param name="decimalDigits"></param>
        /// <returns></returns>
        private string DecimalToFormat(string decimalDigits)
        {
            // Returns the system quantity format from SysPara.FormatQuantity, so every numeric
            // user-defined column gets that same format whatever its decimal digits.
            return SysPara.FormatQuantity();
        }
        #endregion

        /// <summary>
        /// Opens the document behind the clicked report row. The key column, data source name and
        /// template name come from attributes of the report's config node, and the key is read from
        /// the first table of the data source.
        /// </summary>
        public void OpenReceipt(object sender, ReportEventArgs e)
        {
            try
            {
                // A negative row index means no row is selected, so nothing is opened.
                int rowIndex = e.CurrentRowInex;
                if (rowIndex < 0)
                {
                    return;
                }
                DataSet dataSource = e.DataSource;
                if (dataSource == null)
                {
                    return;
                }
                if (dataSource.Tables.Count < 1)
                {
                    return;
                }
                string primaryKeyName = Tools.GetStringAttribute(e.ConfigNode, "PrimaryKeyName");
                string dataSourceName = Tools.GetStringAttribute(e.ConfigNode, "DataSourceName");
                string templateName = Tools.GetStringAttribute(e.ConfigNode, "TemplateName");

                // An index past the row count or a key column missing from the table throws here.
                // The catch below logs the message, and no document is opened.
                string vouchID = dataSource.Tables[0].Rows[rowIndex][primaryKeyName].ToString();

                AppContext.MainWindow.OpenReceipt(vouchID, dataSourceName, templateName);

            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }

        }

        #region 库存、实存BI查询和参照只显示自营系统数据的商品
        /// <summary>
        /// 品项档案参照 库存
        /// </summary>
        /// <param name="dom">动态的查询模板</param>
        /// <param name="queryData">模板传递过来的查询数据</param>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForItemStocksQuerying(XmlDocument dom, XmlElement queryData)
        {
            try
            {
                // Only the NC5X back system needs this translation; for any other back system the
                // template is returned at once.
                if (Tools.GetStringSysPara("BackSystem") != "NC5X")
                {
                    return dom;
                }
                XmlDocument doc = queryData.OwnerDocument;

                // Only the query data's adjacent-store filter is rewritten; dom is returned
                // unchanged in every case.
                XmlNode fchrAdjacentStoreID = doc.SelectSingleNode("data/Filter/MyFilter[@Field='fchrAdjacentStoreID']");
                if (fchrAdjacentStoreID != null)   //库存查询
                {
                    string fchrAdjacentStoreIDCtrlValue = fchrAdjacentStoreID.Attributes["Value"].Value;
                    // The filter value is treated as comma-separated store IDs, and each ID is
                    // checked on its own.
                    string[] fchrAdjacentStoreIDs = fchrAdjacentStoreIDCtrlValue.Split(',');
                    string oldBasicBeanValue = fchrAdjacentStoreIDCtrlValue;

                    foreach (string adjacentStoreIDTemp in fchrAdjacentStoreIDs)
                    {
                        // A store qualifies when its account is not one of the accounts in
                        // storeDefine and its type is 仓库. Only qualifying IDs are translated.
                        string strSql = string.Format("SELECT fchrStoreType FROM AdjacentStore WHERE fchrStoreID='{0}' AND fchrAccountID NOT IN (SELECT fchrAccountID FROM storeDefine)",
                                                                      adjacentStoreIDTemp);

                        object fchrStoreTypeObj = SqlAccess.ExecuteScalar(SysPara.ConnectionString,
                                                                                                  CommandType.Text,
                                                                                                  strSql);

                        if (fchrStoreTypeObj != null && Tools.GetStringColumnValue(fchrStoreTypeObj) == "仓库")
                        {

                            string newBasicBeanValue = BusinessHelper.ConvertStoreID2RMID(adjacentStoreIDTemp);
                            // The ID is replaced inside the running filter text by the value from
                            // BusinessHelper.ConvertStoreID2RMID, so qualifying IDs are translated
                            // in place and all others keep their original value and position.
                            oldBasicBeanValue = oldBasicBeanValue.Replace(adjacentStoreIDTemp, newBasicBeanValue);

                        }
                    }
                    fchrAdjacentStoreID.Attributes["Value"].Value = oldBasicBeanValue;

                }
                return dom;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return dom;
            }
        }

        #endregion

        #region EC报表方法

        /// <summary>
        ///  EC订单页面加载的方法
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ECOrderReportApplyLoaded(object sender, ReportEventArgs e)
        {
            // The change handler is subscribed, and the state combo is enabled only when the range
            // value is "0".
            ExComboBox fbitVouchRange = e.QueryControls["fbitVouchRange"] as ExComboBox;
            fbitVouchRange.ValueChanged += new EventHandler(cmbVouchRange_ValueChanged);
            string strVouchRange = fbitVouchRange.ControlValue;


            ExComboBox fbitVouchState = e.QueryControls["fbitVouchState"] as ExComboBox;
            // On load the state combo is only enabled or disabled; its value is not cleared here,
            // unlike in the change handler.
            fbitVouchState.Enabled = (strVouchRange == "0");
        }

        /// <summary>
        /// 订单范围（0.正常订单 1.异常订单 2.全部订单）改变时，是否可选择订单状态
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void cmbVouchRange_ValueChanged(object sender, EventArgs e)
        {
            ExComboBox fbitVouchRange = sender as ExComboBox;
            string strVouchRange = fbitVouchRange.ControlValue;

            // The state combo is found by name among the range combo parent's controls. If it is
            // not there, the change does nothing.
            ExComboBox fbitVouchState = HandleEventHelper.GetControlByName("fbitVouchState", fbitVouchRange.Parent) as ExComboBox;
            if (fbitVouchState != null)
            {
                fbitVouchState.Enabled = (strVouchRange == "0");
                // A disabled state combo is also cleared, so a state chosen under range "0" is not
                // sent with another range.
                if (!fbitVouchState.Enabled) fbitVouchState.ControlValue = "";
            }
        }
        #endregion
    }
}

/*
 * Pushes sales that were recorded while the store was offline to online services, and can report a
 * changed store address to a remote server. One instance reads its settings once, and Start runs a
 * one-minute timer. Each tick claims pending gathering vouchers inside a local transaction by
 * moving ftinOffLine from 2 to 4, then sends gift-token and stored-card data as XML. It marks
 * vouchers 3 when a call succeeds and rolls back, restoring 2, on the failure paths. A second
 * transaction does the same for change numbers. Separately, timer_Elapsed writes a new store
 * address to StoreDefine and starts a background thread that reports it remotely.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Timers;
using System.Xml;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Compression;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.DataExchange.Front
{
    /// <summary>
    /// 作为服务程序启动
    /// </summary>
    public class FrontInformationSender
    {
        /// <summary>
        /// Holds the one shared instance that the Instance property creates on first use.
        /// </summary>
        static FrontInformationSender _instance = null;

        /// <summary>
        /// Only stopped in Stop; the address check in timer_Elapsed is the handler meant for this
        /// timer.
        /// </summary>
        System.Timers.Timer timer;
        /// <summary>
        /// Background thread that runs UpdateRMServerStoreNetStyle. At most one is kept, because
        /// timer_Elapsed aborts the previous thread before it replaces this field.
        /// </summary>
        System.Threading.Thread workingThread;

        /// <summary>
        /// Last address known for the store. It starts from the StoreIpAddress setting and is
        /// replaced only after UpdateStoreNetStyle has written a new value to the database.
        /// </summary>
        string IPAddress;
        /// <summary>
        /// Passed by ref to Tools.IsConnectedToInternet, so that call can change it before
        /// UpdateStoreNetStyle and the remote report read it.
        /// </summary>
        int netStyle;
        string backDBName;
        bool supportOnLine;
        /// <summary>
        /// When zero or negative, Start returns early. By then the gift-token timer is already
        /// running.
        /// </summary>
        int timeInterval;
        /// <summary>
        /// Drives timerForGiftToken_Elapsed once a minute. The handler turns it off while it works
        /// and back on afterwards.
        /// </summary>
        System.Timers.Timer timerForGiftToken;
        /// <summary>
        /// Builds the instance, and so reads the settings, on the first read of this property;
        /// later reads return the same object.
        /// </summary>
        public static FrontInformationSender Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new FrontInformationSender();
                }
                return _instance;
            }
        }

        /// <summary>
        /// Settings are read once here, so later changes to these SysPara values are not seen.
        /// StoreId and AccountId are read again on each tick instead.
        /// </summary>
        private FrontInformationSender()
        {
            this.supportOnLine = SysPara.GetBoolean("SupportOnLine");
            this.timeInterval = SysPara.GetInteger("IntervalTime");
            this.IPAddress = SysPara.GetString("StoreIpAddress");

            this.netStyle = SysPara.GetInteger("NetStyle");
            this.backDBName = SysPara.GetString("BackDBName");
        }

        /// <summary>
        /// The gift-token timer is created and started before the interval check, so offline
        /// uploads run even when IntervalTime is zero or less.
        /// </summary>
        public void Start()
        {
            this.timerForGiftToken = new System.Timers.Timer();
            this.timerForGiftToken.Elapsed += new ElapsedEventHandler(timerForGiftToken_Elapsed);
            // 60000 milliseconds, so the upload handler fires about once a minute.
            this.timerForGiftToken.Interval = 60000;
            this.timerForGiftToken.Start();

            if (this.timeInterval <= 0)
            {
                return;
            }

            // The result is only traced; no further work depends on it here.
            bool b = SysPara.IsLocalDatabase();
            Tracer.WriteLine(b.ToString());
            if (b)
            {
                Tracer.WriteLine(this.supportOnLine.ToString());
            }
        }

        /// <summary>
        /// Ends the address-check timer first so no new worker is started, then aborts any worker
        /// still running.
        /// </summary>
        public void Stop()
        {
            if (this.timer != null)
            {
                this.timer.Stop();
            }
            this.Abort();
        }

        /// <summary>
        /// Exceptions thrown by Thread.Abort are swallowed, so Stop always returns normally.
        /// </summary>
        public void Abort()
        {
            try
            {
                if (this.workingThread != null)
                {
                    this.workingThread.Abort();
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Checks the store's current address, and if it differs from IPAddress, saves it locally
        /// and then reports it to the remote server on a background thread.
        /// </summary>
        void timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            string newIpAddress = null;
            // With SupportOnLine false, the tick does nothing at all.
            if (this.supportOnLine)
            {
                bool connected = Tools.IsConnectedToInternet(ref netStyle, ref newIpAddress);
                Tracer.WriteLine("Tools.IsConnectedToInternet: " + connected.ToString());
                // A loopback result is ignored, and IPAddress stays unchanged. The next tick
                // compares again.
                if (newIpAddress == "127.0.0.1")
                {
                    return;
                }

                Tracer.WriteLine(newIpAddress + "|" + this.IPAddress);

                // A database write and a remote report happen only when the address has changed. A
                // failed write leaves IPAddress as it was, so the next tick retries.
                if (newIpAddress != this.IPAddress)
                {
                    // On success UpdateStoreNetStyle has already set IPAddress to the new value,
                    // which the worker thread then sends.
                    bool ok = UpdateStoreNetStyle(newIpAddress);
                    if (ok)
                    {
                        // Stops a report that may still be running for an older address before
                        // starting one for the new address.
                        this.AbortWorkingThread();
                        
                        try
                        {
                            this.workingThread = new System.Threading.Thread(new System.Threading.ThreadStart(UpdateRMServerStoreNetStyle));
                            // Marked as a background thread so it does not keep the process alive
                            // at shutdown.
                            this.workingThread.IsBackground = true;
                            this.workingThread.Start();
                        }
                        catch
                        {
                            this.AbortWorkingThread();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread. In order it does the gift-token and stored-card pass in
        /// one transaction, then the change-number pass in a second transaction, and finally
        /// re-enables the timer.
        /// </summary>
        void timerForGiftToken_Elapsed(object sender, ElapsedEventArgs e)
        {
            Logger.WriteLine("OnLine Start:" + this.timerForGiftToken.Enabled.ToString());
            // Disabling the timer keeps a slow tick from overlapping the next one. Each exit path
            // from here turns it back on.
            this.timerForGiftToken.Enabled = false;
            string strSql = "";
            string fchrGatheringVouchIDs = "";
            string savingGatheringVouchIDs = "";
            string fchrGatheringVouchID = "";
            string rflag = "";
            string ResultMsg = "";

            SqlConnection conn = null;
            IDbTransaction trans = null;

            //礼券处理标识
            bool bIsOnLineGiftSuccess = false;
            //离线提交标识
            bool bIsOffLineSuccess = false;

            try
            {
                //1. 找出未上传的单据记录
                conn = new SqlConnection(SysPara.ConnectionString);
                // The status changes made by the SQL below take place inside this transaction, so
                // a rollback returns the claimed rows from 4 to 2.
                SqlAccess.Open(conn);
                trans = SqlAccess.BeginTransaction(conn);
                #region 注释的SQL语句
                // The script copies the 1000 oldest vouchers with ftinOffLine 2 into a temp table.
                // It then adds vouchers whose ID appears inside a pending stored-card note's
                // fchrgatheringvouchid; CHARINDEX matches substrings, so a note holding 'A,B'
                // matches both A and B. It returns four result sets (vouchers, their details, gift
                // tokens with per-unit amount flotMoney/flotQuantity, and stored-card uses joined
                // to stored-card detail lines with the same settle ID). Finally it claims both
                // tables by setting 4.
                strSql = " --准备数据表每次只提交1000条收款数据\r\n" +
                            "                            /*\r\n" +
                            "                            SELECT TOP 1000 *\r\n" +
                            "                            INTO #TEMPTABLE\r\n" +
                            "                            FROM GatheringVouch WITH(NOLOCK) WHERE (ftinOffLine = 2 \r\n" +
                            "                            --OR fchrGatheringVouchID IN (SELECT SavingCardConsumeNote.fchrGatheringVouchID FROM SavingCardConsumeNote WITH(NOLOCK)\r\n" +
                            "                            -- WHERE SavingCardConsumeNote.ftinOffLine = 2))\r\n" +
                            "                            OR EXISTS(SELECT 1 FROM SavingCardConsumeNote WHERE (CHARINDEX(cast(GatheringVouch.fchrGatheringVouchID as nvarchar(50)),SavingCardConsumeNote.fchrgatheringvouchid,0)>0)\r\n" +
                            "                                        AND SavingCardConsumeNote.ftinOffLine = 2))\r\n" +
                            "\r\n" +
                            "                            --AND ISNULL(fbitApportion,0) = 0\r\n" +
                            "                            ORDER BY fdtmDate ASC;\r\n" +
                            "                            */" +
                            "\r\n" +
                            "                            SELECT TOP 1000 *\r\n" +
                            "                            INTO #TEMPTABLE\r\n" +
                            "                            FROM GatheringVouch WITH(NOLOCK) WHERE  ftinOffLine = 2 ORDER BY fdtmDate ASC;\r\n" +
                            "                            \r\n" +
                            "                            if exists (select 1 from SavingCardConsumeNote where ftinOffLine = 2)\r\n" +
                            "                            begin\t\r\n" +
                            "\t\t\t\t                    insert into #TEMPTABLE\r\n" +
                            "\t\t\t\t                    select *  from GatheringVouch WITH(NOLOCK)  \r\n" +
                            "\t\t\t\t                    WHERE  EXISTS(SELECT 1 FROM SavingCardConsumeNote WHERE (CHARINDEX(cast(GatheringVouch.fchrGatheringVouchID as nvarchar(50)),SavingCardConsumeNote.fchrgatheringvouchid,0)>0) AND SavingCardConsumeNote.ftinOffLine = 2)                                        \r\n" +
                            "\t\t\t\t                    ORDER BY fdtmDate ASC;\t\t\t \r\n" +
                            "                            end\r\n" +
                            "\r\n" +
                            "                            --收款单\r\n" +
                            "                            SELECT fchrGatheringVouchID,fchrRetailVouchID,fdtmDate,fbitNegative,flotGatheringMoney,flotChangeMoney,fbitHaveGiftToken,fbitHaveStoredCard,0 AS fbitApportion--ISNULL(fbitApportion,0) AS fbitApportion\r\n" +
                            "                            FROM #TEMPTABLE \r\n" +
                            "                            ORDER BY fdtmDate ASC;\r\n" +
                            "\r\n" +
                            "                            --收款单子表\r\n" +
                            "                            SELECT fchrGatheringVouchID,fchrGatheringVouchDetailID,fchrSettleID,flotMoney,fbitIsGiftToken,fbitIsStoredCard,flotOverflowMoney\r\n" +
                            "                            FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID IN \r\n" +
                            "                            (SELECT fchrGatheringVouchID FROM #TEMPTABLE);\r\n" +
                            "\r\n" +
                            "                            --礼券号码表\r\n" +
                            "                            SELECT 1 VouchType, ISNULL(GV.fbitNegative,0) AS fbitNegative,CASE WHEN ISNULL(GV.fbitNegative,0) = 0 THEN 'used' ELSE 'unused' END AS fchrType,\r\n" +
                            "                            GV.fdtmDate fdtmDate,GV.fchrMaker,I.fbitSerialNo AS fbitSN,I.fchrItemID,GT.fchrGatheringVouchID AS fchrGatheringVouchID,\r\n" +
                            "                            GT.fchrGatheringVouchDetailID AS fchrGatheringVouchDetailID,GiftTokenTable.fchrGiftTokenCode AS fchrGiftTokenCode ,GV.fchrCode AS fchrGatheringVouchNO,\r\n" +
                            "                            GiftTokenTable.fchrGatheringVouchGiftTokenDetailID,GT.flotMoney,GT.flotQuantity AS flotQuantity,\r\n" +
                            "                            CAST(GT.flotMoney / GT.flotQuantity AS decimal(28,8)) AS flotAmount\r\n" +
                            "                            FROM GatheringVouchGiftTokenDetail GiftTokenTable WITH(NOLOCK)\r\n" +
                            "                            LEFT JOIN GatheringVouchGiftToken GT WITH(NOLOCK) ON GiftTokenTable.fchrGatheringVouchGiftTokenID = GT.fchrGatheringVouchGiftTokenID\r\n" +
                            "                            LEFT JOIN Item I WITH(NOLOCK ) ON GiftTokenTable.fchrItemID = I.fchrItemID\r\n" +
                            "                            INNER JOIN #TEMPTABLE GV ON GT.fchrGatheringVouchID = GV.fchrGatheringVouchID\r\n" +
                            "                            ORDER BY fdtmDate ASC;\r\n" +
                            "\r\n" +
                            "                            --储值卡消费记录表\r\n" +
                            "                            SELECT GV.fchrGatheringVouchID,GVD.fchrGatheringVouchDetailID,SettleID, SavingCardConsumeNote.fdtmDate,GV.fbitNegative,\r\n" +
                            "                            cardcode,ConsumeMoney,ConsumeDisMoney,GV.fchrMaker,SavingCardConsumeNote.fchrGatheringVouchID AS fchrSavingGatheringVouchID \r\n" +
                            "                            FROM SavingCardConsumeNote  WITH(NOLOCK)\r\n" +
                            "\r\n" +
                            "                            INNER JOIN #TEMPTABLE GV ON   (CHARINDEX(cast(GV.fchrGatheringVouchID as nvarchar(50)),SavingCardConsumeNote.fchrgatheringvouchid,0)>0) \r\n" +
                            "\r\n" +
                            "                            INNER JOIN GatheringVouchDetail GVD WITH(NOLOCK) ON (GV.fchrGatheringVouchID = GVD.fchrGatheringVouchID \r\n" +
                            "                            AND GVD.fchrSettleID = SavingCardConsumeNote.SettleID AND ISNULL(GVD.fbitIsStoredCard,0)=1)\r\n" +
                            "                            AND SavingCardConsumeNote.ftinOffLine = 2;\r\n" +
                            "\r\n" +
                            "                            UPDATE GatheringVouch SET ftinOffLine = 4 WHERE  ftinOffLine = 2 --AND ISNULL(fbitApportion,0) = 0 \r\n" +
                            "                            AND fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM #TEMPTABLE);\r\n" +
                            "                            UPDATE SavingCardConsumeNote\r\n" +
                            "                            SET ftinOffLine = 4 \r\n" +
                            "                            FROM  #TEMPTABLE\r\n" +
                            "                            WHERE  SavingCardConsumeNote.ftinOffLine = 2 AND (CHARINDEX(cast(#TEMPTABLE.fchrGatheringVouchID as nvarchar(50)),SavingCardConsumeNote.fchrgatheringvouchid,0)>0)--      fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM #TEMPTABLE);\r\n" +
                            "                            \r\n" +
                            "                            DROP TABLE #TEMPTABLE;";
                #endregion
                // The four result sets come back in the order the script selects them; the naming
                // below depends on that order.
                DataSet BigDs = SqlAccess.ExecuteDataset(trans, CommandType.Text, strSql);
                if (BigDs != null && BigDs.Tables.Count > 0)
                {
                    // Naming the tables by position lets the rest of the code, including the
                    // apportion step, find them by name.
                    BigDs.Tables[0].TableName = "GatheringVouch";//提交时单据数据源表名
                    BigDs.Tables[1].TableName = "GatheringVouchDetail";//提交时单据子表数据源表名
                    BigDs.Tables[2].TableName = "GiftTokenTable";//提交时礼券数据源表名
                    BigDs.Tables[3].TableName = "SavingCardConsumeNote";//提交时储值卡数据源表名
                }
                // With no pending vouchers there is nothing to send, so the claim is rolled back.
                // The timer is re-enabled after the change-number pass.
                if (BigDs.Tables["GatheringVouch"].Rows.Count <= 0)
                {
                    if (trans != null && trans.Connection != null) trans.Rollback();
                }
                else
                {
                    // Without a connection the claim is undone so the rows return to 2 for a later
                    // tick. Returning here also skips the change-number pass; the finally block
                    // still runs.
                    if (!BusinessHelper.IsConnecttion())
                    {
                        Logger.WriteLine("OffLine:" + this.timerForGiftToken.Enabled.ToString());
                        this.timerForGiftToken.Enabled = true;
                        if (trans != null && trans.Connection != null) trans.Rollback();
                        return;
                    }

                    // The apportion step returns its result through this DataSet. The tables read
                    // below come from ds, not from BigDs.
                    DataSet ds = new DataSet();
                    ApportionDealHelper apportionDealHelper = new ApportionDealHelper(trans, BigDs, 1);
                    bIsOffLineSuccess = apportionDealHelper.ApportionCalc(ref ds);
                    // On failure the flag stays false, so after this rollback the finally block
                    // does not commit.
                    if (!bIsOffLineSuccess)
                    {
                        Logger.WriteLine("分摊数据出现错误！");
                        if (trans != null && trans.Connection != null) trans.Rollback();
                    }
                    else if (ds != null && ds.Tables.Count > 0)
                    {
                        StringBuilder xml = new StringBuilder();

                        #region 处理礼券
                        // When the apportion result has no gift-token table, the gift step counts
                        // as passed, and the claim is committed in finally even if no stored-card
                        // rows follow.
                        if (ds.Tables.Contains("GiftTokenTable"))
                        {
                            DataTable dt = ds.Tables["GiftTokenTable"];
                            if (dt != null && dt.Rows.Count > 0)
                            {
                                // Builds one Param element per voucher and detail pair and one SN
                                // child per token row. For example, two tokens on detail D1 and
                                // one on D2 of voucher V1 give two Param elements, the first with
                                // two SN children.
                                XmlDocument doc = new XmlDocument();
                                doc.LoadXml("<Root MethodID='2'></Root>");
                                fchrGatheringVouchID = "";
                                string fchrGatheringVouchDetailID = "";
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    fchrGatheringVouchID = dt.Rows[i]["fchrGatheringVouchID"].ToString();
                                    fchrGatheringVouchDetailID = dt.Rows[i]["fchrGatheringVouchDetailID"].ToString();
                                    // Each row adds a quoted, escaped ID to the IN list, so a
                                    // voucher with three tokens appears three times. Repeats do
                                    // not change the result of an IN filter.
                                    fchrGatheringVouchIDs += fchrGatheringVouchIDs.Length > 0 ? ",'" + EscapeSqlString(fchrGatheringVouchID) + "'" : "'" + EscapeSqlString(fchrGatheringVouchID) + "'";
                                    //提交用XML文件
                                    XmlNode node = doc.DocumentElement.SelectSingleNode(string.Format("Param[@fchrReceiptID='{0}' and @fchrReceiptDetailID='{1}']",
                                        fchrGatheringVouchID, fchrGatheringVouchDetailID));
                                    // The XPath lookup finds an existing Param for this pair, so
                                    // header attributes are written only on the first row of each
                                    // pair.
                                    if (node == null)
                                    {
                                        node = doc.CreateNode(XmlNodeType.Element, "Param", "");

                                        XmlAttribute attribute = doc.CreateAttribute("fchrType");
                                        attribute.Value = dt.Rows[i]["fchrType"].ToString();
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fchrAccountID");
                                        attribute.Value = SysPara.GetString("AccountId");
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fbitNegative");
                                        attribute.Value = Tools.GetIntColumnValue(dt.Rows[i]["fbitNegative"]).ToString();
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fchrStoreDefineID");
                                        attribute.Value = SysPara.GetString("StoreId");
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fdtmdate");
                                        // Reformats the stored date into a fixed 24-hour pattern,
                                        // whatever the local culture's format is.
                                        attribute.Value = Tools.GetDateTime(dt.Rows[i]["fdtmdate"].ToString()).ToString("yyyy-MM-dd HH:mm:ss");
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fchrMaker");
                                        attribute.Value = dt.Rows[i]["fchrMaker"].ToString();
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fchrReceiptID");
                                        attribute.Value = dt.Rows[i]["fchrGatheringVouchID"].ToString();
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("fchrReceiptDetailID");
                                        attribute.Value = dt.Rows[i]["fchrGatheringVouchDetailID"].ToString();
                                        node.Attributes.Append(attribute);

                                        attribute = doc.CreateAttribute("VouchType");
                                        attribute.Value = dt.Rows[i]["VouchType"].ToString();
                                        node.Attributes.Append(attribute);

                                        doc.DocumentElement.AppendChild(node);
                                    }

                                    XmlNode SNNode = doc.CreateNode(XmlNodeType.Element, "SN", "");
                                    XmlAttribute attribute2 = doc.CreateAttribute("fchrItemID");
                                    attribute2.Value = dt.Rows[i]["fchrItemID"].ToString();
                                    SNNode.Attributes.Append(attribute2);

                                    attribute2 = doc.CreateAttribute("fchrSN");
                                    attribute2.Value = dt.Rows[i]["fchrGiftTokenCode"].ToString();
                                    SNNode.Attributes.Append(attribute2);

                                    attribute2 = doc.CreateAttribute("fbitSN");
                                    attribute2.Value = Tools.GetIntColumnValue(dt.Rows[i]["fbitSN"]).ToString();
                                    SNNode.Attributes.Append(attribute2);

                                    attribute2 = doc.CreateAttribute("Rate");
                                    // Rate is always sent as an empty value.
                                    attribute2.Value = "";
                                    SNNode.Attributes.Append(attribute2);

                                    attribute2 = doc.CreateAttribute("Discount");
                                    // flotUseDisAmount and flotUseAmount are not selected by the
                                    // SQL above; they come from the apportion result. The "R"
                                    // format keeps the full double value.
                                    attribute2.Value = Tools.GetDblColumnValue(dt.Rows[i]["flotUseDisAmount"]).ToString("R");
                                    SNNode.Attributes.Append(attribute2);

                                    attribute2 = doc.CreateAttribute("RealAmount");
                                    // Math.Abs makes the amount non-negative, even for returns;
                                    // the sign travels in the Param's fbitNegative attribute.
                                    attribute2.Value = Math.Abs(Tools.GetDblColumnValue(dt.Rows[i]["flotUseAmount"])).ToString("R");
                                    SNNode.Attributes.Append(attribute2);

                                    attribute2 = doc.CreateAttribute("fchrGatheringVouchGiftTokenDetailID");
                                    attribute2.Value = dt.Rows[i]["fchrGatheringVouchGiftTokenDetailID"].ToString();
                                    SNNode.Attributes.Append(attribute2);

                                    node.AppendChild(SNNode);
                                }
                                Logger.WriteLine("离线礼券在线提交信息：" + doc.DocumentElement.OuterXml);
                                // The call reports a result message and a flag by ref; both are
                                // checked below, not just the return value.
                                if (SNOnlineOperator.SetOffLineSNStatus(doc.DocumentElement.OuterXml, ref ResultMsg, ref rflag))
                                {
                                    // Success needs three things together: a true return, an empty
                                    // rflag and a non-empty result message. Anything else goes to
                                    // the rollback branch.
                                    if (string.IsNullOrEmpty(rflag) && ResultMsg != "")
                                    {
                                        if (fchrGatheringVouchIDs.Length > 0)
                                        {
                                            // Only rows still at 4, the ones claimed in this
                                            // transaction, move to 3.
                                            SqlAccess.ExecuteNonQuery(trans, CommandType.Text, "UPDATE GatheringVouch SET ftinOffLine = 3 WHERE fchrGatheringVouchID IN (" + fchrGatheringVouchIDs + ") AND ftinOffLine = 4");
                                        }
                                        doc = new XmlDocument();
                                        doc.LoadXml(ResultMsg);
                                        // The response is read back as XML. For VouchType 1 tokens
                                        // whose item has fbitSerialNo 0, the GTID the service
                                        // returns is stored on the local detail row.
                                        XmlNodeList xnList = doc.DocumentElement.SelectNodes("Param[@VouchType='1']/SN[@fbitSN='0']");
                                        if (xnList != null && xnList.Count > 0)
                                        {
                                            StringBuilder sb = new StringBuilder();
                                            foreach (XmlNode node in xnList)
                                            {
                                                if (node.Attributes["GTID"] != null && node.Attributes["GTID"].Value.Length > 0
                                                    && node.Attributes["fchrGatheringVouchGiftTokenDetailID"] != null && node.Attributes["fchrGatheringVouchGiftTokenDetailID"].Value.Length > 0)
                                                {
                                                    // The IS NULL condition keeps an ID that was already
                                                    // stored from being overwritten. Both values are
                                                    // quote-escaped because they are placed inside SQL
                                                    // literals.
                                                    sb.AppendFormat("UPDATE GatheringVouchGiftTokenDetail SET fchrGiftTokenID = '{0}' WHERE fchrGatheringVouchGiftTokenDetailID = '{1}' AND fchrGiftTokenID IS NULL;",
                                                        EscapeSqlString(node.Attributes["GTID"].Value), EscapeSqlString(node.Attributes["fchrGatheringVouchGiftTokenDetailID"].Value));
                                                }
                                            }
                                            if (sb.ToString().Length > 0)
                                            {
                                                SqlAccess.ExecuteNonQuery(trans, CommandType.Text, sb.ToString());
                                            }
                                        }
                                        // Marks the gift step as done, so the finally block
                                        // commits these updates together with the claim.
                                        bIsOnLineGiftSuccess = true;
                                        doc = null;
                                    }
                                    else
                                    {
                                        Logger.WriteLine("离线卡礼券记录处理失败,返回原因" + rflag + ";返回XML" + ResultMsg);
                                        if (trans != null && trans.Connection != null) trans.Rollback();
                                    }
                                }
                                else
                                {
                                    Logger.WriteLine("离线卡礼券记录处理失败,返回原因" + rflag + ";返回XML" + ResultMsg);
                                    if (trans != null && trans.Connection != null) trans.Rollback();
                                }
                            }
                        }
                        else
                        {
                            bIsOnLineGiftSuccess = true;
                        }
                        #endregion

                        #region 处理储值卡
                        // Clears the accumulators shared with the gift step, so the stored-card IN
                        // lists and the response check hold only this step's values.
                        xml.Remove(0, xml.Length);
                        fchrGatheringVouchIDs = "";
                        savingGatheringVouchIDs = "";
                        rflag = "";
                        ResultMsg = "";
                        if (ds.Tables.Contains("SavingCardConsumeNote"))
                        {
                            // If the table exists but is empty, nothing is sent and the flag keeps
                            // whatever the gift step set.
                            if (ds.Tables["SavingCardConsumeNote"].Rows.Count > 0)
                            {
                                // Sends one data/Filter block per consumption row in a single
                                // request.
                                xml.Append("<Root MethodID='14'>");
                                String storeId = SysPara.GetString("StoreId");
                                String language = SysPara.GetString("UICultureName");
                                DataTable dtSavingCard = ds.Tables["SavingCardConsumeNote"].Copy();
                                foreach (DataRow row in dtSavingCard.Rows)
                                {
                                    xml.Append("<data><Filter>");
                                    // fintType is 3 for a negative voucher and 2 otherwise.
                                    // fbitOffline is always 1.
                                    xml.AppendFormat("<MyFilter Field='fintType' Expression='=' LMark='' Value='{0}' RMark='' />", Tools.GetBoolColumnValue(row["fbitNegative"]) ? 3 : 2);
                                    xml.AppendFormat("<MyFilter Field='fbitOffline' Expression='=' LMark='' Value='{0}' RMark='' />", "1");
                                    xml.AppendFormat("<MyFilter Field='fchrStoreDefineID' Expression='=' LMark='' Value='{0}' RMark='' />", storeId);
                                    xml.AppendFormat("<MyFilter Field='fchrStoredCode' Expression='=' LMark='' Value='{0}' RMark='' />", row["cardcode"].ToString());
                                    xml.AppendFormat("<MyFilter Field='flotAmount' Expression='=' LMark='' Value='{0}' RMark='' />", Tools.GetStringColumnValue(row["ConsumeMoney"]));
                                    xml.AppendFormat("<MyFilter Field='flotDisAmount' Expression='=' LMark='' Value='{0}' RMark='' />", Tools.GetStringColumnValue(row["ConsumeDisMoney"]));
                                    xml.AppendFormat("<MyFilter Field='fchrOperator' Expression='=' LMark='' Value='{0}' RMark='' />", row["fchrMaker"].ToString());
                                    xml.AppendFormat("<MyFilter Field='fchrCustomerName' Expression='=' LMark='' Value='{0}' RMark='' />", "");
                                    xml.AppendFormat("<MyFilter Field='fchrCustomerPhone' Expression='=' LMark='' Value='{0}' RMark='' />", "");
                                    xml.AppendFormat("<MyFilter Field='fdtmBeginDate' Expression='=' LMark='' Value='{0}' RMark='' />", "");
                                    xml.AppendFormat("<MyFilter Field='fdtmEndDate' Expression='=' LMark='' Value='{0}' RMark='' />", "");
                                    xml.AppendFormat("<MyFilter Field='fchrGatheringVouchID' Expression='=' LMark='' Value='{0}' RMark='' />", row["fchrGatheringVouchID"].ToString());
                                    xml.AppendFormat("<MyFilter Field='fchrGatheringVouchDetailID' Expression='=' LMark='' Value='{0}' RMark='' />", row["fchrGatheringVouchDetailID"].ToString());
                                    xml.AppendFormat("<MyFilter Field='fchrMemo' Expression='=' LMark='' Value='{0}' RMark='' />", "");
                                    xml.AppendFormat("<MyFilter Field='Language' Expression='=' LMark='' Value='{0}' RMark='' />", language);
                                    xml.Append("</Filter></data>");

                                    fchrGatheringVouchIDs += fchrGatheringVouchIDs.Length > 0 ? ",'" + EscapeSqlString(row["fchrGatheringVouchID"].ToString()) + "'" : "'" + EscapeSqlString(row["fchrGatheringVouchID"].ToString()) + "'";
                                    savingGatheringVouchIDs += savingGatheringVouchIDs.Length > 0 ? ",'" + EscapeSqlString(row["fchrSavingGatheringVouchID"].ToString()) + "'" : "'" + EscapeSqlString(row["fchrSavingGatheringVouchID"].ToString()) + "'";
                                }
                                xml.Append("</Root>");
                                Logger.WriteLine("离线储值卡在线提交信息：" + xml.ToString());
                                // Here only the return value decides success; rflag and ResultMsg
                                // are logged on failure.
                                if (CardOnLineHelper.SetOffLineCard(xml.ToString(), ref ResultMsg, ref rflag))
                                {
                                    if (fchrGatheringVouchIDs.Length > 0)
                                    {
                                        SqlAccess.ExecuteNonQuery(trans, CommandType.Text, "UPDATE GatheringVouch SET ftinOffLine = 3 WHERE fchrGatheringVouchID IN (" + fchrGatheringVouchIDs + ") AND ftinOffLine = 4");
                                        SqlAccess.ExecuteNonQuery(trans, CommandType.Text, "UPDATE SavingCardConsumeNote SET ftinOffLine = 3 WHERE fchrGatheringVouchID IN (" + savingGatheringVouchIDs + ") AND ftinOffLine = 4");
                                    }
                                    // Sets the commit flag even when the gift step rolled back.
                                    // The trans.Connection guard in finally then decides whether a
                                    // commit is still possible.
                                    bIsOnLineGiftSuccess = true;
                                }
                                else//调用在线处理程序，报错，报错后只回滚
                                {
                                    Logger.WriteLine("离线卡消费记录处理失败,返回原因" + rflag + ";返回XML" + ResultMsg);
                                    // For a SqlTransaction, Connection becomes null once it has
                                    // been committed or rolled back. These guards keep each path
                                    // from ending the transaction twice.
                                    if (trans != null && trans.Connection != null) trans.Rollback();
                                }
                            }
                        }
                        else if (!bIsOnLineGiftSuccess)
                        {
                            bIsOnLineGiftSuccess = false;
                        }
                        #endregion
                    }
                    else
                    {
                        // An empty apportion result commits the claim right away, leaving the rows
                        // at 4 with no online call made. The false flag stops finally from
                        // committing again.
                        bIsOnLineGiftSuccess = false;
                        if (trans != null && trans.Connection != null) trans.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("序列号或储值卡在线处理异常：" + ex);
                // Any exception in the gift or stored-card work undoes the whole claim, returning
                // all rows of this batch to 2.
                if (trans != null && trans.Connection != null) trans.Rollback();
            }
            finally
            {
                Logger.WriteLine("Online CardGift:" + this.timerForGiftToken.Enabled.ToString());
                // Commits only if some online step succeeded and the transaction is still open.
                // Disposing an unfinished SqlTransaction below rolls it back.
                if (bIsOnLineGiftSuccess && trans != null && trans.Connection != null) trans.Commit(); //线上处理成功
                if (trans != null) { trans.Dispose(); trans = null; }
                if (conn != null) SqlAccess.Close(conn);
            }

            Logger.WriteLine("Online CardGiftEnd:" + this.timerForGiftToken.Enabled.ToString());
            //提货卡处理
            {
                // Selects change-number rows whose voucher is still at 2, with no row limit,
                // claims those vouchers by setting 4, and returns the rows. It runs even when the
                // first pass failed, because that pass's exceptions are caught.
                strSql = " --离线的提货券号\r\n" +
                         "                            SELECT  GVCN.* \r\n" +
                         "                            INTO #TEMPTABLE\r\n" +
                         "                            FROM GatheringVouchChangeNo GVCN\r\n" +
                         "                            INNER JOIN GatheringVouch GV WITH(NOLOCK) ON GVCN.fchrGatheringVouchID = GV.fchrGatheringVouchID\r\n" +
                         "                            AND GV.ftinOffLine = 2\r\n" +
                         "                            \r\n" +
                         "                            UPDATE GatheringVouch SET ftinOffLine = 4 WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM #TEMPTABLE) AND ftinOffLine = 2\r\n" +
                         "                            SELECT * FROM #TEMPTABLE\r\n" +
                         "                            DROP TABLE #TEMPTABLE";
                try
                {
                    conn = new SqlConnection(SysPara.ConnectionString);
                    SqlAccess.Open(conn);
                    trans = SqlAccess.BeginTransaction(conn);
                    DataSet dsChange = SqlAccess.ExecuteDataset(trans, CommandType.Text, strSql);
                    // Every path below ends in a commit or a rollback, and the finally block
                    // disposes the transaction and closes the connection.
                    if (dsChange != null && dsChange.Tables.Count > 0)
                    {
                        DataTable dtChange = dsChange.Tables[0];
                        fchrGatheringVouchID = "";
                        for (int i = 0; i < dtChange.Rows.Count; i++)
                        {
                            fchrGatheringVouchID = dtChange.Rows[i]["fchrGatheringVouchID"].ToString();
                            fchrGatheringVouchIDs += fchrGatheringVouchIDs.Length > 0 ? ",'" + EscapeSqlString(fchrGatheringVouchID) + "'" : "'" + EscapeSqlString(fchrGatheringVouchID) + "'";
                        }
                        string Msg = "";
                        // The row count is checked first, so with no rows the service is never
                        // called. The else branch then rolls back, and because Msg is empty,
                        // nothing is logged.
                        if (dtChange.Rows.Count > 0 && ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.Gathering, dtChange, ref Msg))
                        {
                            if (fchrGatheringVouchIDs.Length > 0)
                            {
                                // As in the gift step, only vouchers still at 4 move to 3, and the
                                // status change is committed in this second transaction.
                                SqlAccess.ExecuteNonQuery(trans, CommandType.Text, "UPDATE GatheringVouch SET ftinOffLine = 3 WHERE fchrGatheringVouchID IN (" + fchrGatheringVouchIDs + ") AND ftinOffLine = 4");
                            }
                            if (trans != null && trans.Connection != null) trans.Commit();
                        }
                        else  //调用在线处理程序，报错，报错后只回滚
                        {
                            if (trans != null && trans.Connection != null) trans.Rollback();
                            if (!string.IsNullOrEmpty(Msg))
                            {
                                Logger.WriteLine("提货券离线变在线处理错误：" + Msg);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("提货券在线处理异常：" + ex);
                    if (trans != null && trans.Connection != null) trans.Rollback();
                }
                finally
                {
                    if (trans != null) { trans.Dispose(); trans = null; }
                    if (conn != null) SqlAccess.Close(conn);
                }
                this.timerForGiftToken.Enabled = true;
                Logger.WriteLine("OnLine End:" + this.timerForGiftToken.Enabled.ToString());
            }
        }

        /// <summary>
        /// Aborts the worker only while it is still running; any exception from Thread.Abort is
        /// ignored.
        /// </summary>
        private void AbortWorkingThread()
        {
            if (this.workingThread != null && this.workingThread.IsAlive)
            {
                try
                {
                    this.workingThread.Abort();
                }
                catch
                {

                }
            }
        }

        /// <summary>
        /// Writes the new address and net style to this store's StoreDefine row through the SysConn
        /// connection string, not SysPara.ConnectionString. It returns true and updates IPAddress
        /// on success, and logs and returns false on any exception.
        /// </summary>
        private bool UpdateStoreNetStyle(string newIpAddress)
        {
            string strSql = "UPDATE StoreDefine SET fchrIpAddress='{0}',fintNetStyle={1} WHERE fchrStoreDefineID='{2}'";

            // The address and store ID go inside quoted literals and are escaped. netStyle is an
            // int and is formatted directly.
            strSql = string.Format(strSql, EscapeSqlString(newIpAddress), netStyle, EscapeSqlString(Tools.GetStringSysPara("StoreId")));

            Tracer.WriteLine(strSql);

            SqlConnection conn = null;
            try
            {
                conn = new SqlConnection(Tools.GetStringSysPara("SysConn"));

                SqlAccess.ExecuteNonQuery(conn, CommandType.Text, strSql);
                this.IPAddress = newIpAddress;
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return false;
            }
            finally
            {
                // Closes the connection only if it is not already closed.
                if (conn != null && conn.State != ConnectionState.Closed)
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Runs on the background worker. It sends backDBName as AppID together with the address
        /// saved by UpdateStoreNetStyle, and any failure is only logged, so the thread simply ends.
        /// </summary>
        private void UpdateRMServerStoreNetStyle()
        {
            string dataContent = "<Data AppID='{0}' IpAddress='{1}' NetStyle='{2}' StoreDefineID='{3}'/>";

            string requestMsg = string.Format(dataContent, this.backDBName, this.IPAddress, this.netStyle, Tools.GetStringSysPara("StoreId"));

            AppConfig config = AppConfig.Instance;
            Agent agent = new Agent();
            agent.RemoteHost = config.RemoteServer;
            agent.RegKey = config.RegKey;
            agent.UICultureName = config.UICultureName;
            // Proxy settings are copied only when network credentials are enabled; otherwise the
            // Agent keeps its defaults.
            if (config.NetworkCredentialEnabled)
            {
                agent.EnableProxy = config.NetworkCredentialEnabled;
                agent.ProxyDomain = config.NetworkCredentialDomain;
                agent.ProxyUser = config.NetworkCredentialUserName;
                agent.ProxyPwd = config.NetworkCredentialPassword;
            }
            try
            {
                Tracer.WriteLine("RemoteHost:" + agent.RemoteHost);
                Tracer.WriteLine("UserId:" + config.UserId);
                Tracer.WriteLine(requestMsg);

                agent.SetStoreInternetInfo(config.UserId, false, false, requestMsg);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a SQL string literal, for example
        /// a'b becomes a''b. Null is returned as null.
        /// </summary>
        private static string EscapeSqlString(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}

/*
 * Turns rows imported from an Excel template, passed in as XML, into Row elements for a promotion
 * document body, in one of two modes. BackXml takes item codes with up to ten free-item values and
 * a promotion price. BackXml_ZH takes a team number plus item code with quantity, fixed price and
 * proportion. Each mode reads every Row, gathers item codes into IN lists of at most 900, queries
 * the Item table once per batch and builds XML from the results. Instance Hashtables carry sheet
 * details from parsing to XML building, then name the codes that were never found; the beginrow
 * field numbers output rows across batches.
 */
using System;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using UFIDA.U8.DRP.Lib.Base.ComPlus;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Collections;

namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{


    /// <summary>
    /// Registered for COM under a fixed ProgId and GUID, and TransactionOption.NotSupported keeps
    /// its calls outside any COM+ transaction. Per-call state lives in instance fields, so calls on
    /// one instance share the Hashtables, errorValue, defaultID and beginrow. BackXml and
    /// BackXml_ZH clear parts of that state only at the end of a successful run.
    /// </summary>
    [ProgId("U8RM_PromtionNet.PromotionByExcel")]
    [GuidAttribute("6C528C06-113C-4B3F-2569-9E77FECB3B38")]
    [ComVisible(true)]
    [Transaction(TransactionOption.NotSupported)]
    public class PromotionByExcel : UFIDA.U8.DRP.Lib.Base.ComPlus.U8DRP_ComPlusBase, IPromotionByExcel
    {
        //根据excel模板XML数据拼接 可以插入表体的XML 数据
        public string BackXml(string userinfo, String innerxml, ref string error)
        {
            XmlDocument xmldoc = new XmlDocument();
            XmlDocument userdoc = new XmlDocument();
            error = "";
            // userinfo is parsed before the try block, so malformed login XML throws to the caller
            // instead of coming back through error.
            userdoc.LoadXml(userinfo);
            // OrgID on the login root becomes the account filter for every query in this run.
            // GetAttribute returns an empty string for a missing attribute, and execSqlwhere then
            // leaves out its account condition, while the two preload queries below still compare
            // fchrAccountID to that empty string.
            defaultID = userdoc.DocumentElement.GetAttribute("OrgID");
            string sqlwhere = "";
            try
            {
                // A parse failure here is caught below, so the caller gets an empty result with
                // the parser's message in error.
                xmldoc.LoadXml(innerxml); // 将要解析的xml文档字符装入xml解析器，如果是xml文件可以使用load方法


                #region 各个部门支持。 3个，各个部门分割开。
                // Preloads every user-defined value of the account together with the fintOrder of
                // its definition item. GetListInfo falls back to this table when an item has no
                // item-specific analysis rows, and it matches fchrValueName with the free-item
                // slot number as fintOrder. Single quotes in the account ID are doubled before it
                // goes into the literal.
                sqlwhere = "select UV.fchrValueID,UV.fchrValueName,U.fintOrder  from  UserDefValues UV with (nolock) inner join UserDef U on U.fchrDefItemID = UV.fchrDefItemID and U.fchrAccountID = UV.fchrAccountID" +
                           " where UV.fchrAccountID='" + defaultID.Replace("'", "''") + "'";

                DBHelp sqloperator = new DBHelp();
                // One DBHelp is created per call and shared by both preload queries and every
                // batch query; CloseConection is called on it at the end of a successful run. Only
                // the first table of each returned DataSet is used.
                DataSet dts = sqloperator.ExecBackDataSet(sqlwhere, userinfo);
                DataTable dt = dts.Tables[0];


                //如果存在物料分析项那么再取值
                sqlwhere = "select IAA.fchrItemID ,UV.fchrValueID,UV.fchrValueName,U.fintOrder  from  ItemAllotAnalysis IAA with (nolock) inner join UserDef U on U.fchrDefItemID = IAA.fchrDefItemID and U.fchrAccountID = IAA.fchrAccountID" +
                            " inner join UserDefValues UV on UV.fchrValueID = IAA.fchrValueID and UV.fchrAccountID = IAA.fchrAccountID" +
                            " where UV.fchrAccountID='" + defaultID.Replace("'", "''") + "'";
                // Preloads the values tied to individual items through ItemAllotAnalysis, carrying
                // fchrItemID. GetListInfo checks a free-item value against these rows first, so an
                // item with its own rows is limited to its own allowed values.
                dts = sqloperator.ExecBackDataSet(sqlwhere, userinfo);
                DataTable dtItem = dts.Tables[0];

                // Parsing, batched Item queries and Row building all happen inside this call. It
                // also fills strInfo and removes every code a query returns, so it has to run
                // before GetErrorInfo reads strInfo.
                sqlwhere = AnalyesDoucumt(xmldoc, userinfo, sqloperator, dt, dtItem);

                // GetErrorInfo names the codes still left in strInfo, that is sheet codes no Item
                // query returned. errorValue then adds one line per free-item value that had no
                // match.
                String strInputName = "<Error>" + GetErrorInfo() + errorValue + "</Error>";
                // Result shape: <SubCond><Data>rows</Data><Error>text</Error></SubCond>; the Error
                // element is present even when its text is empty.
                sqlwhere = "<SubCond>" + sqlwhere + strInputName + "</SubCond>";

                // dts here is the DataSet of the second preload, the one dtItem came from;
                // clearing all three drops their rows once the XML is built.
                if (dt != null)
                {
                    dt.Clear();
                }

                if (dtItem != null)
                {
                    dtItem.Clear();
                }

                if (dts != null)
                {
                    dts.Clear();
                }

                // strInfo is emptied so that a later call on this instance does not see codes left
                // from this one. The error text has already been built from it above.
                strInfo.Clear();

                sqloperator.CloseConection();
                #endregion
            }
            catch (Exception e)
            {
                // Any exception inside the try, from XML parsing or from a query, ends with an
                // empty result and the message in error. The cleanup steps above are not reached
                // on this path.
                error = e.Message;
                return "";
            }
            return sqlwhere;
        }

        /// <summary>
        /// 分析XML 返回SQL语句.
        /// </summary>
        /// <param name="docmt"></param>
        /// <param name="userinfo"></param>
        /// <returns></returns>
        public String AnalyesDoucumt(XmlDocument docmt, String userinfo, DBHelp sqloperator, DataTable dt, DataTable dtItem)
        {
            // Both the Row list and the beginrow attribute are read from this root element.
            XmlElement xmle = docmt.DocumentElement; //得到xml的根节点
            // //Row selects Row elements at any depth of the document in document order, not only
            // children of the root.
            XmlNodeList nodeList = xmle.SelectNodes("//Row");
            // beginrow on the root sets the RowNO given to the first output row.
            string beginRows = xmle.GetAttribute("beginrow");
            if (!String.IsNullOrEmpty(beginRows))
            {
                try
                {
                    // A value Convert.ToInt32 rejects is swallowed, leaving beginrow at what it
                    // held before, 1 on a new instance.
                    beginrow = Convert.ToInt32(beginRows);
                }
                catch
                {
                }
            }
            string fchrItemCode = "";
            string fchrfree1 = "";
            string fchrfree2 = "";
            string fchrfree3 = "";
            string fchrfree4 = "";
            string fchrfree5 = "";
            string fchrfree6 = "";
            string fchrfree7 = "";
            string fchrfree8 = "";
            string fchrfree9 = "";
            string fchrfree10 = "";
            // sqlwhere builds a quoted IN list batch by batch, for example ('A01','A02').
            string sqlwhere = "";
            // Each batch's Row XML is appended to this string and the closing </Data> is added on
            // return.
            string str_RetInnerXML = "<Data>";

            // aa is the 1-based position of the current Row among all Rows and num the number of
            // the current batch; a batch is full when aa reaches 900*num.
            int aa = 1;
            int num = 1;
            int count = nodeList.Count;

            foreach (XmlElement xmlRow in nodeList)
            {

                // Only the first Row opens the list here; later batches are reopened after each
                // flush below.
                if (aa == 1)
                {
                    sqlwhere = "('";
                }

                fchrItemCode = xmlRow.GetAttribute("fchrItemCode");

                // Rows without fchrItemCode add nothing to the IN list or to strInfo, but still
                // advance aa and so still count toward the batch size.
                if (!string.IsNullOrEmpty(fchrItemCode))
                {
                    // The closing quote and parenthesis go on the 900th code of a batch or on the
                    // last Row. Trace with three Rows A, B, C: ('A',' then ('A','B',' then
                    // ('A','B','C').
                    if (aa == 900 * num || aa == count)
                    {
                        sqlwhere = sqlwhere + fchrItemCode.Replace("'", "''") + "')";
                    }
                    else
                    {
                        sqlwhere = sqlwhere + fchrItemCode.Replace("'", "''") + "','";
                    }

                    // One ItemInfo per sheet row carries its name, up to ten free-item values,
                    // special flag and promotion price to GetListInfo.
                    ItemInfo item = new ItemInfo();

                    // Empty attributes are not copied, so the property keeps whatever ItemInfo
                    // starts it with.
                    if (!string.IsNullOrEmpty(xmlRow.GetAttribute("fchrItemName")))
                    {
                        item.FchrItemName = xmlRow.GetAttribute("fchrItemName");
                    }

                    fchrfree1 = xmlRow.GetAttribute("fchrfree1");
                    if (!string.IsNullOrEmpty(fchrfree1))
                    {
                        item.Fchrfree1 = fchrfree1;
                    }

                    fchrfree2 = xmlRow.GetAttribute("fchrfree2");
                    if (!string.IsNullOrEmpty(fchrfree2))
                    {
                        item.Fchrfree2 = fchrfree2;
                    }
                    fchrfree3 = xmlRow.GetAttribute("fchrfree3");
                    if (!string.IsNullOrEmpty(fchrfree3))
                    {
                        item.Fchrfree3 = fchrfree3;
                    }
                    fchrfree4 = xmlRow.GetAttribute("fchrfree4");
                    if (!string.IsNullOrEmpty(fchrfree4))
                    {
                        item.Fchrfree4 = fchrfree4;
                    }
                    fchrfree5 = xmlRow.GetAttribute("fchrfree5");
                    if (!string.IsNullOrEmpty(fchrfree5))
                    {
                        item.Fchrfree5 = fchrfree5;
                    }
                    fchrfree6 = xmlRow.GetAttribute("fchrfree6");
                    if (!string.IsNullOrEmpty(fchrfree6))
                    {
                        item.Fchrfree6 = fchrfree6;
                    }

                    fchrfree7 = xmlRow.GetAttribute("fchrfree7");
                    if (!string.IsNullOrEmpty(fchrfree7))
                    {
                        item.Fchrfree7 = fchrfree7;
                    }

                    fchrfree8 = xmlRow.GetAttribute("fchrfree8");
                    if (!string.IsNullOrEmpty(fchrfree8))
                    {
                        item.Fchrfree8 = fchrfree8;
                    }

                    fchrfree9 = xmlRow.GetAttribute("fchrfree9");
                    if (!string.IsNullOrEmpty(fchrfree9))
                    {
                        item.Fchrfree9 = fchrfree9;
                    }

                    fchrfree10 = xmlRow.GetAttribute("fchrfree10");
                    if (!string.IsNullOrEmpty(fchrfree10))
                    {
                        item.Fchrfree10 = fchrfree10;
                    }

                    // These two are copied even when empty. GetListInfo writes flotPromotionPrice
                    // into every Row, but ftinSpecial only when it is non-empty.
                    item.FtinSpecial = xmlRow.GetAttribute("ftinSpecial");
                    item.FlotPromotionPrice = xmlRow.GetAttribute("flotPromotionPrice");


                    //解决重复物料行明细混在一起的情况
                    if (!strInfo.Contains(fchrItemCode.ToLower()))
                    {
                        // strInfo is keyed by the lower-cased code, so codes that differ only in
                        // case share one list. Each repeated sheet row appends its own ItemInfo
                        // instead of replacing the first.
                        List<ItemInfo> items = new List<ItemInfo>();
                        items.Add(item);
                        strInfo.Add(fchrItemCode.ToLower(), items);
                    }
                    else
                    {
                        // The list is held by reference, so Add alone updates the stored list; the
                        // reassignment below stores the same object again.
                        List<ItemInfo> items = (List<ItemInfo>)strInfo[fchrItemCode.ToLower()];
                        items.Add(item);
                        strInfo[fchrItemCode.ToLower()] = items;
                    }
                }
                // A full batch is sent here only while Rows remain; when the 900th code is also
                // the last Row, the flush after the loop sends it. With 2000 Rows, batches go out
                // at aa 900 and 1800, and the last 200 codes after the loop.
                if (aa == 900 * num && aa < count)
                {

                    if (sqlwhere != "")
                    {
                        // Within a batch, Rows come out in the order the Item query returns items,
                        // and for each item in the order its sheet rows were read.
                        str_RetInnerXML = str_RetInnerXML + execSqlwhere(sqlwhere, sqloperator, userinfo, dt, dtItem);
                    }

                    num = num + 1;

                    // Reopens the list for the next batch; the next code is appended after this
                    // prefix.
                    sqlwhere = "('";
                }

                aa = aa + 1;
            }

            // Sends the last, partly filled batch. With no Row elements at all sqlwhere stays
            // empty, no query runs and the result is <Data></Data>.
            if (sqlwhere != "")
            {
                str_RetInnerXML = str_RetInnerXML + execSqlwhere(sqlwhere, sqloperator, userinfo, dt, dtItem);
            }

            return str_RetInnerXML + "</Data>";
        }

        /// <summary>
        /// 执行SQL语句
        /// </summary>
        /// <param name="sqlwhere"></param>
        /// <returns></returns>
        public String execSqlwhere(string sqlwhere, DBHelp sqloperator, string userinfo, DataTable dt, DataTable dtItem)
        {
            // An empty list means no Row opened a batch, so no query is built.
            if (sqlwhere == "")
            {
                return "";
            }
            // fbitFree1 to fbitFree10 say which free-item slots the item uses; GetListInfo treats
            // a slot as in use only when its value prints as true, ignoring case.
            string sqlins = " select I.fchrItemID,I.fchrItemCode,I.fchrItemName,I.fchrUnit,IT.fchrItemType,IT.fchrItemTypeName, I.fbitFree1,I.fbitFree2,I.fbitFree3,I.fbitFree4," +
   " I.fbitFree5,I.fbitFree6,I.fbitFree7,I.fbitFree8,I.fbitFree9,I.fbitFree10,";

            sqlins = sqlins + " I.fchrSpec From  Item I with (nolock)inner join ItemType IT on IT.fchrItemTypeID = I.fchrItemTypeID and IT.fchrAccountID = I.fchrAccountID" +
" where 1=1 ";

            // sqlwhere already carries its own parentheses and quotes, for example ('A01','A02').
            sqlins = sqlins + " and I.fchrItemCode in " + sqlwhere;

            // Without an OrgID the query is not limited to one account.
            if (defaultID != "")
            {
                sqlins = sqlins + " and I.fchrAccountID ='" + defaultID.Replace("'", "''") + "'";
            }

            // The returned Row XML covers only the items this batch's query found.
            DataSet dts = sqloperator.ExecBackDataSet(sqlins, userinfo);

            return GetListInfo(dts, dt, dtItem);
        }


        /// <summary>
        /// Scans the given analysis rows for the first whose fchrValueName equals fchrValueName
        /// ignoring case and whose fintOrder equals the slot number, and returns its fchrValueID,
        /// or an empty string when none matches. Example: slot 2 with value Red matches a row (Red,
        /// 2) but not (Red, 1). Callers pass only non-empty values.
        /// </summary>
        public string GetAnalyName(DataRow[] drs, string fchrValueName, int order)
        {
            string name = "";

            foreach (DataRow item in drs)
            {
                //加入顺序这个条件，这样数据的匹配更准确。
                if (item["fchrValueName"] != null && item["fchrValueName"].ToString().ToLower() == fchrValueName.ToLower() && item["fintOrder"].ToString() == order.ToString())
                {
                    // The first match wins; later rows with the same name and order are not looked
                    // at.
                    name = item["fchrValueID"].ToString();
                    break;
                }
            }

            return name;
        }

        /// <summary>
        /// 根据得到的物料基本信息组合新的XML 返回待插入到单据XML数据.
        /// </summary>
        /// <param name="ds"></param>
        /// <returns></returns>
        public string GetListInfo(DataSet ds, DataTable dt, DataTable dtItem)
        {
            // Each row of the first table is one item this batch found in the Item table.
            DataTable dttt = ds.Tables[0];

            string retData = "";

            #region  物料基本信息XML
            if (dttt != null)
            {
                string fchrItemID = "";
                string fchrItemCode = "";
                string fchrItemName = "";

                object fbitFree1 = "";
                object fbitFree2 = "";
                object fbitFree3 = "";
                object fbitFree4 = "";
                object fbitFree5 = "";
                object fbitFree6 = "";
                object fbitFree7 = "";
                object fbitFree8 = "";
                object fbitFree9 = "";
                object fbitFree10 = "";

                string where = "";




                // row holds the result of the account-wide fallback lookup and rows the current
                // item's own analysis rows.
                DataRow[] row = null;
                DataRow[] rows = null;
                string row_begin = "";
                string retrec = "";




                #region 根据主币定义自定义项值或参照值


                // For each found item, one output Row is written per sheet row stored in strInfo
                // under that item's code, so repeated sheet rows for one item give several Rows
                // with the same item columns.
                for (int i = 0; i < dttt.Rows.Count; i++)
                {
                    #region clear
                    fchrItemID = "";
                    fchrItemCode = "";
                    fchrItemName = "";

                    fbitFree1 = "";
                    fbitFree2 = "";
                    fbitFree3 = "";
                    fbitFree4 = "";
                    fbitFree5 = "";
                    fbitFree6 = "";
                    fbitFree7 = "";
                    fbitFree8 = "";
                    fbitFree9 = "";
                    fbitFree10 = "";
                    #endregion
                    fchrItemID = dttt.Rows[i]["fchrItemID"].ToString();
                    fchrItemCode = dttt.Rows[i]["fchrItemCode"].ToString();

                    fchrItemName = dttt.Rows[i]["fchrItemName"].ToString();
                    row_begin = "";

                    // An ID without a brace is upper-cased and wrapped, so abc-1 becomes {ABC-1};
                    // an ID that already holds a brace keeps its case.
                    if (fchrItemID.IndexOf("{") < 0)
                    {
                        fchrItemID = "{" + fchrItemID.ToUpper() + "}";
                    }
                    // The item columns are built once per found item and shared by all of its
                    // output Rows.
                    row_begin = row_begin + "<fchrItemID Value='" + fchrItemID + "' />";
                    row_begin = row_begin + "<fchrItemCode Value='" + fchrItemCode + "' />";
                    row_begin = row_begin + "<fchrItemName Value='" + fchrItemName + "' />";

                    // The DataRow indexer returns DBNull rather than null for a NULL column, so
                    // these checks pass and a NULL column writes an empty Value.
                    if (dttt.Rows[i]["fchrUnit"] != null)
                    {
                        row_begin = row_begin + "<fchrItemUnit Value='" + dttt.Rows[i]["fchrUnit"].ToString() + "' />";
                    }

                    if (dttt.Rows[i]["fchrItemType"] != null)
                    {
                        row_begin = row_begin + "<fchrItemTypeCode Value='" + dttt.Rows[i]["fchrItemType"].ToString() + "' />";
                    }

                    if (dttt.Rows[i]["fchrItemTypeName"] != null)
                    {
                        row_begin = row_begin + "<fchrItemTypeName Value='" + dttt.Rows[i]["fchrItemTypeName"].ToString() + "' />";
                    }

                    // Read as objects and compared later through ToString, so a NULL flag prints
                    // as empty and counts as not in use.
                    fbitFree1 = dttt.Rows[i]["fbitfree1"];
                    fbitFree2 = dttt.Rows[i]["fbitfree2"];
                    fbitFree3 = dttt.Rows[i]["fbitfree3"];
                    fbitFree4 = dttt.Rows[i]["fbitfree4"];
                    fbitFree5 = dttt.Rows[i]["fbitfree5"];
                    fbitFree6 = dttt.Rows[i]["fbitfree6"];
                    fbitFree7 = dttt.Rows[i]["fbitfree7"];
                    fbitFree8 = dttt.Rows[i]["fbitfree8"];
                    fbitFree9 = dttt.Rows[i]["fbitfree9"];
                    fbitFree10 = dttt.Rows[i]["fbitfree10"];

                    //解决Key:Value 部分多余的数据
                    List<ItemInfo> items = new List<ItemInfo>();
                    // Hashtable returns null for a missing key; the lookup uses the lower-cased
                    // code from the database, matching how AnalyesDoucumt stored it. A found item
                    // the sheet never named leaves items empty and writes no Row.
                    if ((List<ItemInfo>)strInfo[fchrItemCode.ToLower()] != null)
                    {
                        items = (List<ItemInfo>)strInfo[fchrItemCode.ToLower()];
                    }


                    // rows is reassigned for every item whenever dtItem has any rows, and stays
                    // null when dtItem is empty. The filter uses the braced, upper-cased
                    // fchrItemID built above.
                    if (dtItem != null && dtItem.Rows.Count != 0)
                    {
                        where = " fchrItemID='{0}' ";
                        where = string.Format(where, fchrItemID);
                        rows = dtItem.Select(where);
                    }

                    // Each ItemInfo is one sheet row for this item, in sheet order.
                    foreach (ItemInfo info in items)
                    {
                        if (info == null)
                        {
                            continue;
                        }

                        // RowNO comes from beginrow, which grows only when a Row is actually
                        // written.
                        retrec = "";
                        string row_Modify = "<Row RowModify='1' RowNO='" + beginrow.ToString() + "'> ";
                        string str_Body = "";

                        // ftinSpecial is written only when the sheet gave a value.
                        if (!string.IsNullOrEmpty(info.FtinSpecial))
                        {
                            str_Body = str_Body + "<ftinSpecial Value='" + info.FtinSpecial + "' />";
                        }
                        // The promotion price is written as the sheet gave it, even when empty.
                        str_Body = str_Body + "<flotPromotionPrice Value='" + info.FlotPromotionPrice + "' />";

                        #region 如果是自由项
                        // Slot 1 is filled only when the item's fbitFree1 prints as true and the
                        // sheet row gave a value; a value for a slot the item does not use is
                        // dropped with no error.
                        if (fbitFree1 != null && fbitFree1.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree1))
                        {
                            #region 加入顺序的判断
                            // When the item has its own analysis rows, the value must match one of
                            // them for this slot; the account-wide table is not consulted.
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree1, 1);
                                if (retrec == "")
                                {
                                    // A miss adds code, name, slot and value to errorValue, and
                                    // break leaves the loop over this item's sheet rows, so
                                    // neither this Row nor any later sheet row for the same item
                                    // is written.
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项1:" + info.Fchrfree1 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName1 Value='" + info.Fchrfree1 + "' />";

                                // Value IDs get the same brace wrapping as item IDs and are then
                                // upper-cased whether or not they already had braces.
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree1ValueID Value='" + retrec.ToUpper() + "' />";

                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=1";
                                where = string.Format(where, info.Fchrfree1);
                                // Falls back to the account-wide values table, matching name and
                                // fintOrder 1. DataTable.Select compares strings by the table's
                                // CaseSensitive setting, which is false unless set.
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                // An empty or null match list records the same message and ends
                                // the loop over this item's sheet rows, as in the item-specific
                                // branch.
                                if (row == null || row.Length < 1)
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项1:" + info.Fchrfree1 + "不存在。" + "\n";

                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName1 Value='" + info.Fchrfree1 + "' />";

                                // With several matches the first selected row's fchrValueID is
                                // used.
                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree1ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion

                        }

                        // Slot 2 repeats the slot 1 logic with 2 as fintOrder in both the
                        // item-specific and the account-wide lookup.
                        if (fbitFree2 != null && fbitFree2.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree2))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree2, 2);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项2:" + info.Fchrfree2 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName2 Value='" + info.Fchrfree2 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree2ValueID Value='" + retrec.ToUpper() + "' />";

                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=2";
                                where = string.Format(where, info.Fchrfree2);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项2:" + info.Fchrfree2 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName2 Value='" + info.Fchrfree2 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree2ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion
                        }


                        // Slot 3: same two-branch lookup, with 3 as the order.
                        if (fbitFree3 != null && fbitFree3.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree3))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree3, 3);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项3:" + info.Fchrfree3 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName3 Value='" + info.Fchrfree3 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree3ValueID Value='" + retrec.ToUpper() + "' />";

                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=3";
                                where = string.Format(where, info.Fchrfree3);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项3:" + info.Fchrfree3 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName3 Value='" + info.Fchrfree3 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree3ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion

                        }

                        // Slot 4: same two-branch lookup, with 4 as the order.
                        if (fbitFree4 != null && fbitFree4.ToString().ToLower().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree4))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree4, 4);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项4:" + info.Fchrfree4 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName4 Value='" + info.Fchrfree4 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree4ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=4";
                                where = string.Format(where, info.Fchrfree4);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项4:" + info.Fchrfree4 + "不存在。" + "\n";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName4 Value='" + info.Fchrfree4 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree4ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion

                        }

                        // Slot 5: same two-branch lookup, with 5 as the order.
                        if (fbitFree5 != null && fbitFree5.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree5))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree5, 5);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + " (" + fchrItemCode + ")" + fchrItemName + " 自由项5:" + info.Fchrfree5 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName5 Value='" + info.Fchrfree5 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree5ValueID Value='" + retrec.ToUpper() + "' />";

                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=5";
                                where = string.Format(where, info.Fchrfree5);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项5:" + info.Fchrfree5 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName5 Value='" + info.Fchrfree5 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree5ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion

                        }

                        // Slot 6: same two-branch lookup, with 6 as the order.
                        if (fbitFree6 != null && fbitFree6.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree6))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree6, 6);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项6:" + info.Fchrfree6 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName6 Value='" + info.Fchrfree6 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree6ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=6";
                                where = string.Format(where, info.Fchrfree6);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项6:" + info.Fchrfree6 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName6 Value='" + info.Fchrfree6 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree6ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion
                        }



                        // Slot 7: same two-branch lookup, with 7 as the order.
                        if (fbitFree7 != null && fbitFree7.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree7))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree7, 7);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项7:" + info.Fchrfree7 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName7 Value='" + info.Fchrfree7 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree7ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=7";
                                where = string.Format(where, info.Fchrfree7);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项7:" + info.Fchrfree7 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName7 Value='" + info.Fchrfree7 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree7ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion

                        }

                        // Slot 8: same two-branch lookup, with 8 as the order.
                        if (fbitFree8 != null && fbitFree8.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree8))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree8, 8);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项8:" + info.Fchrfree8 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName8 Value='" + info.Fchrfree8 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree8ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=8";
                                where = string.Format(where, info.Fchrfree8);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + " (" + fchrItemCode + ")" + fchrItemName + " 自由项8:" + info.Fchrfree8 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName8 Value='" + info.Fchrfree8 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree8ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion
                        }

                        // Slot 9: same two-branch lookup, with 9 as the order.
                        if (fbitFree9 != null && fbitFree9.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree9))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree9, 9);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + " (" + fchrItemCode + ")" + fchrItemName + " 自由项9:" + info.Fchrfree9 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName9 Value='" + info.Fchrfree9 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree9ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=9";
                                where = string.Format(where, info.Fchrfree9);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + " (" + fchrItemCode + ")" + fchrItemName + " 自由项9:" + info.Fchrfree9 + "不存在。" + "\n";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName9 Value='" + info.Fchrfree9 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree9ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion
                        }

                        // Slot 10: same two-branch lookup, with 10 as the order.
                        if (fbitFree10 != null && fbitFree10.ToString().ToLower() == "true" && !string.IsNullOrEmpty(info.Fchrfree10))
                        {
                            #region 加入顺序的判断
                            if (rows != null && rows.Length > 0)
                            {
                                retrec = GetAnalyName(rows, info.Fchrfree10, 10);
                                if (retrec == "")
                                {
                                    errorValue = errorValue + " (" + fchrItemCode + ")" + fchrItemName + " 自由项10:" + info.Fchrfree10 + "不存在。" + "\n";
                                    str_Body = "";
                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName10 Value='" + info.Fchrfree10 + "' />";

                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree10ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            else
                            {
                                where = " fchrValueName='{0}' and fintOrder=10";
                                where = string.Format(where, info.Fchrfree10);
                                if (dt.Rows.Count > 0)
                                {
                                    row = dt.Select(where);
                                }

                                if (row == null || row.Length < 1)
                                {
                                    str_Body = "";
                                    errorValue = errorValue + "(" + fchrItemCode + ")" + fchrItemName + " 自由项10:" + info.Fchrfree10 + "不存在。" + "\n";

                                    break;
                                }
                                str_Body = str_Body + "<fchrValueName10 Value='" + info.Fchrfree10 + "' />";

                                retrec = row[0]["fchrValueID"].ToString();
                                if (retrec.IndexOf("{") < 0)
                                {
                                    retrec = "{" + retrec + "}";
                                }
                                str_Body = str_Body + "<fchrFree10ValueID Value='" + retrec.ToUpper() + "' />";
                            }
                            #endregion
                        }


                        #endregion

                        // Row layout: <Row RowModify='1' RowNO='n'>, then the item columns,
                        // ftinSpecial, flotPromotionPrice, and a name and ID pair for each filled
                        // free-item slot, then </Row>.
                        retData = retData + row_Modify + row_begin + str_Body + "</Row>";
                        // beginrow is a field, so numbering continues across sheet rows, items and
                        // batches of the same call.
                        beginrow++;
                    } // end 从HasTable中提取实体数据 info 的循环

                    //解决HasTable里面数据错乱的情况
                    if (fchrItemID != "")
                    {
                        // Removing the found code from strInfo is what limits GetErrorInfo to
                        // codes no query returned. The code is removed even when a free-item miss
                        // stopped its Rows, so that item is reported only through errorValue.
                        strInfo.Remove(dttt.Rows[i]["fchrItemCode"].ToString().ToLower());
                    }
                }
                #endregion //end 根据主币定义自定义项值或参照值
            }
            #endregion //end 物料基本信息XML
            // Empty when the batch table had no rows.
            return retData;
        }


        /// <summary>
        /// 根据XML数据拼接 可以插入表体的XML 数据
        /// </summary>
        /// <param name="userinfo">登录信息Xml</param>
        /// <param name="innerxml">DataSet XML</param>
        /// <param name="error"></param>
        /// <returns></returns>
        public String BackXml_ZH(string userinfo, String innerxml, ref string error)
        {
            string retxml = "";
            XmlDocument xmldoc = new XmlDocument();
            XmlDocument userdoc = new XmlDocument();
            error = "";
            userdoc.LoadXml(userinfo);
            // OrgID is read the same way as in BackXml and also goes into each output Row as
            // fchrAccountID.
            defaultID = userdoc.DocumentElement.GetAttribute("OrgID");
            try
            {
                xmldoc.LoadXml(innerxml); // 将要解析的xml文档字符装入xml解析器，如果是xml文件可以使用load方法
                // This mode preloads no value tables; only the Item table is queried, once per
                // batch.
                DBHelp sqloperator = new DBHelp();

                // Fills strDetail_ZH with every sheet detail and strInfo_ZH with every found item,
                // which GetErrorInfo_ZH then compares.
                retxml = AnalyesDoucumt_ZH(xmldoc, userinfo, sqloperator);
                // Same result shape as BackXml:
                // <SubCond><Data>rows</Data><Error>text</Error></SubCond>.
                String strInputName = "<Error>" + GetErrorInfo_ZH() + errorValue + "</Error>";
                retxml = "<SubCond>" + retxml + strInputName + "</SubCond>";
                // The collections are cleared only after the result is built; when an exception
                // occurs they keep this run's entries.
                strInfo.Clear();
                strInfo_ZH.Clear();
                strInfo_ZH_tmp.Clear();
                strDetail_ZH.Clear();
            }
            catch (Exception e)
            {
                // Any exception inside the try ends with an empty result and the message in error.
                error = e.Message;
                return "";
            }
            return retxml;
        }

        /// <summary>
        /// 返回错误信息
        /// </summary>
        /// <returns></returns>
        public String GetErrorInfo_ZH()
        {
            // Reports each team^code entry whose item code is not a key of strInfo_ZH, meaning no
            // batch query returned it. Hashtable keys compare case-sensitively, so the sheet code
            // must match the Item table's spelling exactly. A code used under two team numbers is
            // reported once per team.
            String retV = "";

            //判断哪些物料编号在单据中不存在，即哪些物料编码没有检索到
            foreach (DictionaryEntry objInfo in strDetail_ZH)
            {
                String key = objInfo.Key.ToString();
                // Reads the entry again through its key; this is the same object as objInfo.Value.
                Detail_ZH detail = (Detail_ZH)strDetail_ZH[key];
                String fchrItemCode = detail.FchrItemCode;
                if (!strInfo_ZH.Contains(fchrItemCode))
                {
                    retV = retV + "(" + fchrItemCode + ")" + detail.FchrItemName + "不存在。" + "\n";
                }
            }
            return retV;
        }

        /// <summary>
        /// 返回错误信息
        /// </summary>
        /// <returns></returns>
        public String GetErrorInfo()
        {
            // Everything still in strInfo after GetListInfo removed the found codes is reported,
            // with the key shown lower-cased.
            String retV = "";
            String key = "";
            //判断哪些物料编号在单据中不存在，即哪些物料编码没有检索到
            foreach (DictionaryEntry objInfo in strInfo)
            {
                key = objInfo.Key.ToString();
                List<ItemInfo> item = (List<ItemInfo>)objInfo.Value;
                // The name shown comes from the first sheet row stored for that code.
                retV = retV + "(" + key + ")" + item[0].FchrItemName + "不存在。" + "\n";

            }
            return retV;
        }


        /// <summary>
        /// 分析XML
        /// </summary>
        /// <param name="docmt"></param>
        /// <param name="userinfo"></param>
        /// <returns></returns>
        public String AnalyesDoucumt_ZH(XmlDocument docmt, String userinfo, DBHelp sqloperator)
        {

            // Same 900-code batching as AnalyesDoucumt, but keyed by team number plus item code
            // and with no free items.
            XmlElement xmle = docmt.DocumentElement; //得到xml的根节点
            XmlNodeList nodeList = xmle.SelectNodes("//Row");
            string beginRows = xmle.GetAttribute("beginrow");
            if (!String.IsNullOrEmpty(beginRows))
            {
                try
                {
                    // A value Convert.ToInt32 rejects is swallowed and beginrow keeps its earlier
                    // value.
                    beginrow = Convert.ToInt32(beginRows);
                }
                catch
                {
                }
            }

            string sqlwhere = "";
            string str_RetInnerXML = "<Data>";

            int aa = 1;
            int num = 1;
            int count = nodeList.Count;

            foreach (XmlElement xmlRow in nodeList)
            {
                // details_ZH_tmp holds only the current batch's details, because GetListInfo_ZH
                // reads it; it is emptied here at the start and after each flushed batch.
                if (aa == 1)
                {
                    sqlwhere = "('";
                    details_ZH_tmp.Clear();
                }

                // Team number and code are joined with ^ into the key of strDetail_ZH, e.g. team 3
                // and code A01 give 3^A01.
                String fintTeamNum = xmlRow.GetAttribute("fintTeamNum");
                String fchrItemCode = xmlRow.GetAttribute("fchrItemCode");
                //增加团队号 + 物料编码为key的全局分析
                String keyTmp = fintTeamNum + "^" + fchrItemCode;
                // A row needs both fintTeamNum and fchrItemCode; without either it is left out of
                // the IN list, the details and the error check, but still advances aa.
                if (!string.IsNullOrEmpty(fintTeamNum) && !string.IsNullOrEmpty(fchrItemCode))
                {
                    // Same closing rule as in AnalyesDoucumt: the 900th code of a batch or the
                    // last Row gets the closing parenthesis.
                    if (aa == 900 * num || aa == count)
                    {
                        sqlwhere = sqlwhere + fchrItemCode.Replace("'", "''") + "')";
                    }
                    else
                    {
                        sqlwhere = sqlwhere + fchrItemCode.Replace("'", "''") + "','";
                    }

                    // Each Detail_ZH carries one sheet row's team, code, name, quantity, fixed
                    // price and proportion to GetListInfo_ZH.
                    Detail_ZH detail = new Detail_ZH();
                    detail.FintTeamNum = fintTeamNum;

                    detail.FchrItemCode = fchrItemCode;

                    //fchrItemName
                    String fchrItemName = xmlRow.GetAttribute("fchrItemName");
                    if (!string.IsNullOrEmpty(fchrItemName))
                    {
                        detail.FchrItemName = fchrItemName;
                    }

                    //fintQuantity
                    String fintQuantity = xmlRow.GetAttribute("fintQuantity");
                    if (!string.IsNullOrEmpty(fintQuantity))
                    {
                        detail.FintQuantity = fintQuantity;
                    }

                    //flotFixPrice
                    String flotFixPrice = xmlRow.GetAttribute("flotFixPrice");
                    if (!string.IsNullOrEmpty(flotFixPrice))
                    {
                        detail.FlotFixPrice = flotFixPrice;
                    }

                    //flotProportion
                    String flotProportion = xmlRow.GetAttribute("flotProportion");
                    if (!string.IsNullOrEmpty(flotProportion))
                    {
                        detail.FlotProportion = flotProportion;
                    }

                    //解决重复物料行明细混在一起的情况
                    if (!strDetail_ZH.Contains(keyTmp))
                    {
                        // strDetail_ZH spans the whole sheet and is what GetErrorInfo_ZH walks.
                        strDetail_ZH.Add(keyTmp, detail);
                    }
                    else
                    {
                        // A repeated team^code pair replaces the earlier detail here, while both
                        // rows stay in details_ZH_tmp.
                        strDetail_ZH[keyTmp] = detail;
                    }
                    // Kept in sheet order; GetListInfo_ZH writes output Rows in this order.
                    details_ZH_tmp.Add(detail);
                }


                // A full batch is flushed only while Rows remain; a batch ending on the last Row
                // goes out after the loop.
                if (aa == 900 * num && aa < count)
                {
                    if (sqlwhere != "")
                    {
                        str_RetInnerXML = str_RetInnerXML + execSqlwhere_ZH(sqlwhere, sqloperator, userinfo, docmt);
                    }

                    num = num + 1;

                    sqlwhere = "('";
                    details_ZH_tmp.Clear();//清空tmp集合
                }

                aa = aa + 1;
            }

            // Sends the last batch; with no Row elements nothing is queried and the result is
            // <Data></Data>.
            if (sqlwhere != "")
            {
                str_RetInnerXML = str_RetInnerXML + execSqlwhere_ZH(sqlwhere, sqloperator, userinfo, docmt);
            }

            return str_RetInnerXML + "</Data>";

        }

        /// <summary>
        /// 执行SQL语句
        /// </summary>
        /// <param name="sqlwhere"></param>
        /// <returns></returns>
        public String execSqlwhere_ZH(string sqlwhere, DBHelp sqloperator, string userinfo, XmlDocument docmt)
        {
            if (sqlwhere == "")
            {
                return "";
            }
            // Reads the item's sixteen custom fields in addition to ID, code and name.
            string sqlins = "select I.fchrItemID,I.fchrItemCode,I.fchrItemName,";
            sqlins = sqlins + "I.fchrItemCDef1,I.fchrItemCDef2,I.fchrItemCDef3,I.fchrItemCDef4,I.fchrItemCDef5,";
            sqlins = sqlins + "I.fchrItemCDef6,I.fchrItemCDef7,I.fchrItemCDef8,I.fchrItemCDef9,I.fchrItemCDef10,";
            sqlins = sqlins + "I.fchrItemCDef11,I.fchrItemCDef12,I.fchrItemCDef13,I.fchrItemCDef14,";
            // CONVERT style 120 gives yyyy-mm-dd hh:mi:ss text, and varchar(10) keeps the
            // yyyy-mm-dd part.
            sqlins = sqlins + "Convert(varchar(10),I.fchrItemCDef15,120) as fchrItemCDef15,Convert(varchar(10),I.fchrItemCDef16,120) as fchrItemCDef16 ";
            sqlins = sqlins + "From Item I with(nolock) ";
            // Items with fbitNoUsed set are not returned, so their codes end up reported by
            // GetErrorInfo_ZH.
            sqlins = sqlins + "where I.fbitNoUsed=0 ";
            sqlins = sqlins + " and I.fchrItemCode in " + sqlwhere;
            // Without an OrgID the query is not limited to one account.
            if (defaultID != "")
            {
                sqlins = sqlins + " and I.fchrAccountID='" + defaultID.Replace("'", "''") + "'";
            }

            DataSet dts = sqloperator.ExecBackDataSet(sqlins, userinfo);


            // GetListInfo_ZH uses this result together with the details of the current batch held
            // in details_ZH_tmp.
            return GetListInfo_ZH(dts, docmt);
        }

        /// <summary>
        /// 根据得到的物料基本信息组合新的XML 返回待插入到单据XML数据.
        /// </summary>
        /// <param name="ds"></param>
        /// <returns></returns>
        public String GetListInfo_ZH(DataSet ds, XmlDocument docmt)
        {
            // A first pass caches every found item in strInfo_ZH; a second pass writes one Row per
            // detail of the current batch.
            DataTable dataTable = ds.Tables[0];

            String retdata = "";//保存返回结果的字符串


            if (dataTable != null)
            {
                //从DataTable中取出所需信息，并保存到strInfo_ZH
                #region 将ds中的数据保存到strInfo_ZH
                for (int i = 0; i < dataTable.Rows.Count; i++)
                {
                    ItemInfo_ZH item = new ItemInfo_ZH();
                    String strItemId = dataTable.Rows[i]["fchrItemID"].ToString();
                    // An ID without a brace is upper-cased and wrapped, so abc-1 becomes {ABC-1}.
                    if (strItemId.IndexOf("{") < 0)
                    {
                        strItemId = "{" + strItemId.ToUpper() + "}";
                    }
                    if (!string.IsNullOrEmpty(strItemId))
                    {
                        item.FchrItemID = strItemId;
                    }
                    String strItemCode = dataTable.Rows[i]["fchrItemCode"].ToString();
                    if (!string.IsNullOrEmpty(strItemCode))
                    {
                        item.FchrItemCode = strItemCode;
                    }
                    String strItemName = dataTable.Rows[i]["fchrItemName"].ToString();
                    if (!string.IsNullOrEmpty(strItemName))
                    {
                        item.FchrItemName = strItemName;
                    }
                    // Empty custom fields are not copied, so those properties keep what
                    // ItemInfo_ZH starts them with.
                    String strItemCdef1 = dataTable.Rows[i]["fchrItemCDef1"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef1))
                    {
                        item.FchrItemCDef1 = strItemCdef1;
                    }
                    String strItemCdef2 = dataTable.Rows[i]["fchrItemCDef2"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef2))
                    {
                        item.FchrItemCDef2 = strItemCdef2;
                    }
                    String strItemCdef3 = dataTable.Rows[i]["fchrItemCDef3"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef3))
                    {
                        item.FchrItemCDef3 = strItemCdef3;
                    }
                    String strItemCdef4 = dataTable.Rows[i]["fchrItemCDef4"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef4))
                    {
                        item.FchrItemCDef4 = strItemCdef4;
                    }
                    String strItemCdef5 = dataTable.Rows[i]["fchrItemCDef5"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef5))
                    {
                        item.FchrItemCDef5 = strItemCdef5;
                    }
                    String strItemCdef6 = dataTable.Rows[i]["fchrItemCDef6"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef6))
                    {
                        item.FchrItemCDef6 = strItemCdef6;
                    }
                    String strItemCdef7 = dataTable.Rows[i]["fchrItemCDef7"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef7))
                    {
                        item.FchrItemCDef7 = strItemCdef7;
                    }
                    String strItemCdef8 = dataTable.Rows[i]["fchrItemCDef8"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef8))
                    {
                        item.FchrItemCDef8 = strItemCdef8;
                    }
                    String strItemCdef9 = dataTable.Rows[i]["fchrItemCDef9"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef9))
                    {
                        item.FchrItemCDef9 = strItemCdef9;
                    }
                    String strItemCdef10 = dataTable.Rows[i]["fchrItemCDef10"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef10))
                    {
                        item.FchrItemCDef10 = strItemCdef10;
                    }
                    String strItemCdef11 = dataTable.Rows[i]["fchrItemCDef11"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef11))
                    {
                        item.FchrItemCDef11 = strItemCdef11;
                    }
                    String strItemCdef12 = dataTable.Rows[i]["fchrItemCDef12"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef12))
                    {
                        item.FchrItemCDef12 = strItemCdef12;
                    }
                    String strItemCdef13 = dataTable.Rows[i]["fchrItemCDef13"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef13))
                    {
                        item.FchrItemCDef13 = strItemCdef13;
                    }
                    String strItemCdef14 = dataTable.Rows[i]["fchrItemCDef14"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef14))
                    {
                        item.FchrItemCDef14 = strItemCdef14;
                    }
                    String strItemCdef15 = dataTable.Rows[i]["fchrItemCDef15"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef15))
                    {
                        item.FchrItemCDef15 = strItemCdef15;
                    }
                    String strItemCdef16 = dataTable.Rows[i]["fchrItemCDef16"].ToString();
                    if (!string.IsNullOrEmpty(strItemCdef16))
                    {
                        item.FchrItemCDef16 = strItemCdef16;
                    }

                    //解决重复物料行明细混在一起的情况
                    if (!strInfo_ZH.Contains(strItemCode))
                    {
                        // strInfo_ZH is keyed by the code exactly as the query returned it and
                        // grows across batches, so after the last batch it holds every found code,
                        // which GetErrorInfo_ZH relies on.
                        strInfo_ZH.Add(strItemCode, item);
                    }
                    else
                    {
                        // A code returned again replaces the cached item with the newer row.
                        strInfo_ZH[strItemCode] = item;
                    }
                }
                #endregion
                //使用details_ZH  strInfo_ZH生成返回报文
                if (details_ZH_tmp != null)
                {

                    #region 组织报文
                    // Walks the current batch's details in sheet order, duplicates included.
                    foreach (Detail_ZH detail in details_ZH_tmp)
                    {

                        if (detail != null)
                        {
                            //获取物料编码
                            String fchrItemCode = detail.FchrItemCode;
                            String fintTeamNum = detail.FintTeamNum;
                            // detailTmp is the last sheet row read for this team^code pair, so
                            // duplicate pairs write Rows carrying the same quantity and prices.
                            Detail_ZH detailTmp = ((Detail_ZH)strDetail_ZH[fintTeamNum + "^" + fchrItemCode]);

                            //取出对应的物料
                            ItemInfo_ZH item = (ItemInfo_ZH)strInfo_ZH[fchrItemCode];
                            // A detail whose code no query returned writes no Row and does not
                            // advance beginrow; GetErrorInfo_ZH reports it instead. The lookup is
                            // by exact, case-sensitive code.
                            if (item != null)
                            {
                                String row_begin = "";
                                //增加RowNo述行标志。
                                String row_Modify = "<Row RowModify='1' RowNO='" + beginrow.ToString() + "'>";

                                // Sheet values come from detailTmp, item values from the cached
                                // Item row.
                                row_begin = row_begin + "<fchrItemCode Value='" + fchrItemCode + "'/>";
                                row_begin = row_begin + "<fintTeamNum Value='" + detailTmp.FintTeamNum + "'/>";
                                row_begin = row_begin + "<fintQuantity Value='" + detailTmp.FintQuantity + "'/>";
                                row_begin = row_begin + "<flotFixPrice Value='" + detailTmp.FlotFixPrice + "'/>";
                                row_begin = row_begin + "<flotProportion Value='" + detailTmp.FlotProportion + "'/>";
                                // fbitBalanceProportion is written as 0 in every Row.
                                row_begin = row_begin + "<fbitBalanceProportion Value='0'/>";
                                // fchrAccountID carries the OrgID read from the login XML, empty
                                // when it had none.
                                row_begin = row_begin + "<fchrAccountID Value='" + defaultID + "'/>";
                                row_begin = row_begin + "<fchrItemID Value='" + item.FchrItemID + "'/>";
                                row_begin = row_begin + "<fchrItemName Value='" + item.FchrItemName + "'/>";
                                row_begin = row_begin + "<fchrItemCDef1Name Value='" + item.FchrItemCDef1 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef2Name Value='" + item.FchrItemCDef2 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef3Name Value='" + item.FchrItemCDef3 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef4Name Value='" + item.FchrItemCDef4 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef5Name Value='" + item.FchrItemCDef5 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef6Name Value='" + item.FchrItemCDef6 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef7Name Value='" + item.FchrItemCDef7 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef8Name Value='" + item.FchrItemCDef8 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef9Name Value='" + item.FchrItemCDef9 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef10Name Value='" + item.FchrItemCDef10 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef11Name Value='" + item.FchrItemCDef11 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef12Name Value='" + item.FchrItemCDef12 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef13Name Value='" + item.FchrItemCDef13 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef14Name Value='" + item.FchrItemCDef14 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef15Name Value='" + item.FchrItemCDef15 + "'/>";
                                row_begin = row_begin + "<fchrItemCDef16Name Value='" + item.FchrItemCDef16 + "'/>";


                                // Row layout: <Row RowModify='1' RowNO='n'>, the sheet fields, the
                                // item ID and name, the sixteen custom fields, then </Row>.
                                retdata = retdata + row_Modify + row_begin + "</Row>";
                                // beginrow is a field, so numbering continues across batches of
                                // the same call.
                                beginrow++;

                            }
                        }
                    }
                    #endregion
                }
            }
            // Empty when the batch table had no rows or no detail of the batch matched a found
            // item.
            return retdata;
        }

        //物料缓存
        private Hashtable strInfo = new Hashtable();
        //物料缓存集合
        private Hashtable strInfo_ZH = new Hashtable();
        //物料Tmp
        private Hashtable strInfo_ZH_tmp = new Hashtable();
        //Detail 缓存
        private Hashtable strDetail_ZH = new Hashtable();
        /// <summary>
        /// Holds the sheet details of the current 900-code batch only, filled by AnalyesDoucumt_ZH
        /// and read by GetListInfo_ZH. BackXml_ZH does not clear it; it is emptied when parsing
        /// starts and after each flushed batch, so the last batch's details stay until the next
        /// parse.
        /// </summary>
        private List<Detail_ZH> details_ZH_tmp = new List<Detail_ZH>();
        //自由旬错误信息
        private String errorValue = "";
        //账套
        string defaultID = "";
        //记录开始行数 如果是从excel中保存就从0开始算，如果是从界面保存就从1开始
        int beginrow = 1;
    }
}

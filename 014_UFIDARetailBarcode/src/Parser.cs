/*
 * Turns a scanned barcode string into a DataSet that describes the matching item. It looks up the
 * active barcode rules whose length equals the trimmed input and tries them in order until one
 * parses. DoParse calls ParseBarCodeEx, which loops over the candidate rules and calls
 * ParseItemBarCode. For rule type 0, ParseItemBarCode cuts fixed-position segments out of the
 * barcode with SplitBarCode; for other types it looks the whole barcode up in a collation table.
 * The values found become SQL fragments through BuildBarCodeSql, BuildBarCodeFreeSql and the
 * Check* helpers, are validated against TemplateID, and are run to fill the DTDetail, other and
 * optional DTSerialNo tables. Rule queries use the connection passed in, while the helper lookups
 * and the final fills always go through the lazily opened MyConn, which is built from
 * ConnectString.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Barcode //命名空间
{
    /// <summary>
    /// 参照解析类
    /// </summary>
    public class Parser:IRefParser
     {
        /// <summary>
        /// 初始化Parser类的新实例
        /// </summary>
        public Parser()
        {

         }

        #region  属性
        /// <summary>
        /// 数据源连接字符串
        /// </summary>
        public string ConnectString
        {
            get
            {
                return m_strConnectString;
            }
            set
            {
                // Changing the string after MyConn has already built a connection does not replace
                // that connection; the cached SqlConnection keeps the string it was created with.
                m_strConnectString = value;
            }
        }
		/// <summary>
		/// 模板ID
		/// </summary>
		public string TemplateID
		{
			get
			{
				return m_TemplateID;
			}
			set
			{
				// ParseItemBarCode compares this value with "Ref_BarCodeForSale" and
				// "Ref_ItemForPromotion" to choose how barcode quantity, money and price are
				// accepted, rejected or defaulted.
				m_TemplateID = value;
			}
		}
		/// <summary>
		/// 单据主表Condition
		/// </summary>
		public string ParentCondition
		{
			get
			{
				return m_ParentCondition;
			}
			set
			{
				// BuildBarCodeSql appends this condition to every item query it builds (type 1),
				// after stripping the "Item." and "item." prefixes, so it narrows which item rows
				// reach DTDetail.
				m_ParentCondition = value;
			}
		}
        /// <summary>
        /// 数据库连接对象
        /// </summary>
        public SqlConnection MyConn
        {
            get
            {
                // The connection is created lazily and only once, and only when a connection
                // string is present; an empty ConnectString leaves MyConn null and skips the open
                // step below.
                if (myConn == null && ConnectString != string.Empty)
                {
                    myConn = new SqlConnection(ConnectString);
                }
                // Every read of MyConn reopens a connection that is not open, so a caller that
                // closes it, as DoParse does, gets it reopened on the next query without any
                // further setup.
                if (myConn != null && myConn.State != ConnectionState.Open)
                {
                    SqlAccess.Open(myConn);
                }

                // May return null when no connection string has been set and no connection has
                // been assigned.
                return myConn;
            }
            set 
            {
                // Assigning a connection replaces the cached one, and ConnectString is then no
                // longer consulted; the assigned connection is still opened on the next read if it
                // is closed.
                myConn = value;
            }
        }
        #endregion


        #region 接口实现
        /// <summary>
        /// 解析条码
        /// </summary>
        /// <param name="sInput">条码</param>
        /// <param name="oData">目标数据集</param>
        /// <param name="sError">错误信息返回给调用者</param>
        public bool DoParse(string sInput, out DataSet oData, out string sError)
        {
            bool b = false;
            oData = null;			//不判断，默认返回条码体。
            sError = null;
            // Null or empty input returns false with both oData and sError null, before any
            // database work is done.
            if (sInput == null || sInput.Length <= 0) return b;

            // Passes MyConn as the rule connection, so in this overload the rule lookups, helper
            // lookups and output fills all share the one connection built from ConnectString.
            b = ParseBarCodeEx(MyConn, sInput, out oData, out sError);
            // Reading MyConn here reopens the connection if it is not open, so this test finds it
            // open and closes it; the connection therefore ends every call closed, and the next
            // read of MyConn reopens it.
            if (MyConn != null && MyConn.State != ConnectionState.Closed)
            {
                MyConn.Close();
            }
            return b;
        }

        /// <summary>
        /// 解析条码
        /// </summary>
        /// <param name="oConn">连接对象</param>
        /// <param name="sInput">条码</param>
        /// <param name="oData">目标数据集</param>
        /// <param name="sError">错误信息返回给调用者</param>
        public bool DoParse(SqlConnection oConn, string sInput, out DataSet oData, out string sError)
        {
            bool b = false;
            oData = null;			//不判断，默认返回条码体。
            sError = null;
            if (sInput == null || sInput.Length <= 0) return b;

            // Only the rule queries run on oConn. The relate, item, attribute and output queries
            // inside ParseItemBarCode still go through MyConn, and this overload closes neither
            // connection.
            b = ParseBarCodeEx(oConn, sInput, out oData, out sError);
            return b;
        }
        #endregion


        /// <summary>
        /// 解析条码, 允许返回多个条码
        /// </summary>
        /// <param name="oConn">连接对象</param>
        /// <param name="strInXML">入口参数</param>
        /// <param name="oOutData">DataSet</param>
        /// <param name="strErr">string</param>
        /// <returns>解析条码</returns>
        public bool ParseBarCodeEx(SqlConnection oConn, string strInXML, out DataSet oOutData, out string strErr)
        {
            //执行结果
            oOutData = null;
            strErr = null;
            // strInXML must not be null, because the Trim below runs outside the try block and a
            // null would throw to the caller; both DoParse overloads screen out null and empty
            // input before calling here.
            string sExpression;

            //截取字符串长度
            string strXML = strInXML.Trim();
            //开始解析XML。获取头尾信息用于查询主表
            sExpression = strXML.Length.ToString();
            //条码规则
            string strRuleSql = string.Format("select fintType,fchrRuleID from barCodeRule where fintLen ='{0}' AND fbitUsed='1' Order by ftinSourceType,fintType DESC,ftinBulkCargo DESC", sExpression); ;
            // Rules are chosen only by length. A trimmed input of 13 characters selects every rule
            // with fbitUsed 1 and fintLen '13', ordered by ftinSourceType, then by fintType and
            // ftinBulkCargo descending, and that order decides which rule wins when several could
            // parse the same barcode.
            try
            {
                //得到解析条码的规则
                DataSet objRS = SqlAccess.ExecuteDataset(oConn, CommandType.Text, strRuleSql);

                //判断是否有条码规则
                if ((objRS == null) || (objRS.Tables.Count <= 0) || (objRS.Tables[0].Rows.Count <= 0))
                {
                    //没有找到条码规则
                    strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0001;
                    // No rule of this length exists, so the method fails with the resource message
                    // and oOutData stays null.
                    return false;
                }
                DataTable objTable = objRS.Tables[0];
                // Tries each candidate rule in order and stops at the first that parses. When all
                // of them fail, oOutData and strErr hold whatever the last attempt left, and
                // strErr may be an empty string.
                for (int i = 0; i < objTable.Rows.Count; i++)
                {
                    //解析条码
                    string strID = objTable.Rows[i]["fchrRuleID"].ToString();
                    //条码规则类型
                    int intType = Convert.ToInt32(objTable.Rows[i]["fintType"]);
                    // Passes the untrimmed input; ParseItemBarCode trims it again itself.
                    bool bResult = ParseItemBarCode(intType, strID, oConn, strInXML, out oOutData, out strErr);
                    if (bResult == true)
                    {
                        return true;
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception, including a failed Convert.ToInt32 on fintType, leaves the loop
                // and reports its message, and the remaining rules are not tried.
                strErr = e.Message;
            }
            return false;
        }

        /// <summary>
        /// 解析条码XML
        /// </summary>
        /// <param name="intType">物料编码规则类型，0-标准规则，1-商家规则 </param>
        /// <param name="strID">物料编码规则主键 </param>
        /// <param name="oConn">连接</param>
        /// <param name="strInXML">传入值</param>
        /// <param name="oOutData">传出值</param>
        /// <param name="strErr">错误信息</param>
        public bool ParseItemBarCode(int intType, string strID, SqlConnection oConn, string strInXML, out DataSet oOutData, out string strErr)
        {
            //存放条码规则("物料编码规则") 
            string strRuleSql = "";
            //截取字符串长度
            string strXML = strInXML.Trim();
            //当前登录人无资源数据
            bool bIsHaveMyResourceData = false;
            //条码XML查询
            DataSet objRSRule = new DataSet();
            //错误信息
            strErr = "";
            //返回值
            oOutData = null;


            // Rule type 0 describes fixed-position segments, read from barcoderuledetail rows that
            // give a segment code, a start position, a length and a format. Any other type looks
            // the whole barcode up by exact match in BarCodeRuleCollateDetail, joined to Item,
            // Position and the print settings.
            if (intType == 0)
            {
                strRuleSql = "select fchrItemCode,fintStartPosition,fintLen,fintFormatType from barcoderuledetail where fchrRuleID = '" + SqlEscape(strID) + "'";
            }
            else
            {
                // The collation query returns the stored item, free attributes 1 to 10, batch,
                // date, unit, quantity, money, serial flag, position and the gift-token and
                // stored-card flags for this exact barcode. Only the first row is read later.
                strRuleSql = string.Format("select Item.fbitElecGift,Item.fbitIngredient,PrintTypeToPrinter.fchrPrinterName,PrintType.fchrTemplateName,Item.fchraddcode,Item.fchrItemID,fchrItemCode,fchrUnitName,fchrProduceNO,fdtmProduceDate,fchrFree1,fchrFree2,fchrFree3,fchrFree4,fchrFree5,fchrFree6,fchrFree7,fchrFree8,fchrFree9,fchrFree10, "
               + " flotQuantity, flotMoney, fbitSN, Position.fchrPosID,Position.fchrPosCode,Position.fchrPosName,Item.fbitIsGiftToken,Item.fbitIsStoredCard "
               + " from BarCodeRuleCollateDetail INNER JOIN Item ON Item.fchrItemID=BarCodeRuleCollateDetail.fchrItemID "
               + " LEFT JOIN Position ON Position.fchrPosID=BarCodeRuleCollateDetail.fchrPosID "
               //显示设置增加调拨打印
               + " LEFT JOIN dbo.PrintTypeToPrinter WITH(NOLOCK) ON dbo.PrintTypeToPrinter.fchrPrintTypeID = dbo.Item.fchrPrintTypeID "
               + " LEFT JOIN PrintType WITH(NOLOCK) ON Item.fchrPrintTypeID = PrintType.fchrPrintTypeID "
               + " WHERE BarCodeRuleCollateDetail.fchrRuleID = '{0}' AND BarCodeRuleCollateDetail.fchrBarCodeNO='{1}'", SqlEscape(strID), SqlEscape(strXML));
            }

            // Zero rows means this rule cannot parse the barcode. The method then returns false
            // with the resource message, and ParseBarCodeEx moves on to the next rule.
            try
            {
                //得到条码规则信息
                objRSRule = SqlAccess.ExecuteDataset(oConn, CommandType.Text, strRuleSql);

                //判断是否有条码规则
                if ((objRSRule == null) || (objRSRule.Tables.Count <= 0) || (objRSRule.Tables[0].Rows.Count <= 0))
                {
                    //没有找到条码规则
                    strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0001;
                }
                else
                {
                    //有规则返回真
                    bIsHaveMyResourceData = true;
                }
            }
            catch (Exception e)
            {
                // A query failure leaves bIsHaveMyResourceData false, so the method returns false
                // carrying the exception message.
                strErr = e.Message;
            }
            //返回假找不到可解析的条码XML
            if (!bIsHaveMyResourceData)
            {
                //返回假
                return bIsHaveMyResourceData;
            }
            //表示有符合的解析条码XML规则为下一步通过规则查询准备
            bIsHaveMyResourceData = false;

            // 物料ID
            string strItemCodeResource = null;
            // 物料编码
            string strItemCode = null;
            // 物料查询Sql
            string strReturnXMLOuter = null;
            // 附项1～10的值及其查询Sql
            string strFreeValue1 = null;
            // Each Inner variable holds one SELECT-list column for the extra "other" query built
            // at the end; a null or empty fragment is simply left out of that query.
            string strReturnXMLInner1 = null;
            string strFreeValue2 = null;
            string strReturnXMLInner2 = null;
            string strFreeValue3 = null;
            string strReturnXMLInner3 = null;
            string strFreeValue4 = null;
            string strReturnXMLInner4 = null;
            string strFreeValue5 = null;
            string strReturnXMLInner5 = null;
            string strFreeValue6 = null;
            string strReturnXMLInner6 = null;
            string strFreeValue7 = null;
            string strReturnXMLInner7 = null;
            string strFreeValue8 = null;
            string strReturnXMLInner8 = null;
            string strFreeValue9 = null;
            string strReturnXMLInner9 = null;
            string strFreeValue10 = null;
            string strReturnXMLInner10 = null;
            // strCodeBarVal 批号 
            string strCodeBarVal = null;
            // Batch fragment. The relate loop sets it to an empty string rather than null when the
            // item has no batches, which also keeps it out of the query.
            string strReturnXMLInnerBch = null;
            // 存放条码商品货位字段 
            string strPosID = null;
            string strPosCode = null;
            string strPosName = null;
            // 是否是赠品券，是：true；不是：false
            bool bGiftToken = false;
            // 是否是储值卡，是：true；不是：false
            bool bStoredCard = false;
            // strCodeValidVal 有效期 
            string strCodeValidVal = null;
            // Date fragment, built as a CONVERT expression when the item tracks valid days.
            string strReturnXMLInnerVilid = null;
            // 条码数量参数 
            string strCodeBarCodeQuantity = null;
            // 条码金额参数 
            string strCodeBarCodeMoney = null;
            // strCodePriceValue 单价 
            string strCodePriceValue = null;
            // strCodeQuantityValue 数量 
            string strCodeQuantityValue = null;
            // strCodeMoneyValue 金额 
            string strCodeMoneyValue = null;
            // 条码数量、金额、单价
            double dblBarCodeQuantity = 0;
            double dblBarCodeMoney = 0;
            double dblBarCodePrice = 0;
            // iQuantity 非条码传入的参数数量 
            double iQuantity = 0;
            // iMoney 非条码传入的参数金额 
            double iMoney = 0;
            // bHaveBarCodeQuantity 条码是否存在数量参数，如果是，数量参数为0时解析失败 
            bool bHaveBarCodeQuantity = false;
            // bHaveBarCodeMoney 条码是否存在金额参数，如果是，金额参数为0时解析失败
            bool bHaveBarCodeMoney = false;
            // bHaveBarCodePrice 条码是否存在单价参数，如果是，单价参数为0时解析失败
            bool bHaveBarCodePrice = false;
            // 条码是否存在形成单价参数
            bool bHaveBarCodePriceValue = false;
            // 条码是否输出条码数量
            bool bHaveBarCodeQuantityOut = false;
            // 形成单价的参数
            string strCodeBarCodePriceValue = string.Empty;
            // Price-forming value from segment '110'. It is parsed as a double during extraction
            // and then replaced by the amount rescaled with the money decimals in the relate loop.
            double dblCodeBarCodePriceValue = 0;
            // 是否为组合商品
            bool bIsItemGroup = false;
            // bSNFlag 是否启用序列号属性字段 
            bool bSNFlag = false;
            // 物料条码规则的参数类型
            string strItemCodeType = string.Empty;
            // Scratch target for the Decimal.TryParse checks below; only whether the parse
            // succeeds matters.
            decimal dTemp;
            try
            {
                // For type 0, each detail row names a segment code in fchrItemCode, and that code
                // decides which variable receives the cut text. Codes 1, 21 and 22 give the item
                // by item code, add-code or item barcode; 2 to 9, 16 and 17 give free attributes 1
                // to 10; 11 the batch; 12 the date; 18 the quantity; 103, 104 and 105 the barcode
                // quantity, money and price; 110 the price-forming value.
                if (intType == 0)
                {
                    foreach (DataRow rsTemp in objRSRule.Tables[0].Rows)
                    {
                        // If a rule has several item-code rows, the last one wins. strItemCodeType
                        // records which code matched so that the relate loop can pick the relate
                        // row with the same code.
                        if ("1".Equals(rsTemp["fchrItemCode"].ToString()) || ("21".Equals(rsTemp["fchrItemCode"].ToString()) || "22".Equals(rsTemp["fchrItemCode"].ToString())))
                        {
                            strItemCodeType = rsTemp["fchrItemCode"].ToString();
                            strItemCode = SplitBarCode(strXML, rsTemp);
                            // Resolves the item ID through the column chosen by the code type; an
                            // unknown code returns an empty ID. With an empty ID, CheckItemFree
                            // rejects every attribute, while CheckItemBath and CheckItemValidDay
                            // fall back to looking the item up by strItemCode.
                            strItemCodeResource = GetItemID(strItemCode, rsTemp["fchrItemCode"].ToString());
                        }
                        else if ("2".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // SplitBarCode returns null when the segment runs past the end of the
                            // barcode. A null free value later yields no column, because
                            // BuildBarCodeFreeSql returns null for a null value.
                            strFreeValue1 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("3".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue2 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("4".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue3 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("5".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue4 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("6".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue5 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("7".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue6 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("8".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue7 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("9".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue8 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("16".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue9 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("17".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strFreeValue10 = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("11".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // The batch text is kept exactly as cut; full-width characters are
                            // converted to half-width later in the relate loop.
                            strCodeBarVal = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("10".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            SplitBarCode(strXML, rsTemp);
                        }
                        else if ("14".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            SplitBarCode(strXML, rsTemp);
                        }
                        else if ("15".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            SplitBarCode(strXML, rsTemp);
                        }
                        else if ("12".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // Date segment, already reordered by SplitBarCode into year, month and
                            // day according to fintFormatType.
                            strCodeValidVal = SplitBarCode(strXML, rsTemp);
                        }
                        else if ("13".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            SplitBarCode(strXML, rsTemp);
                        }

                        else if ("18".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            strCodeQuantityValue = SplitBarCode(strXML, rsTemp);
                            // A quantity segment that is not a decimal number rejects this rule at
                            // once. The method returns false with an empty strErr, and the caller
                            // tries the next rule.
                            if (!Decimal.TryParse(strCodeQuantityValue, out dTemp))
                            {
                                return false;
                            }
                        }
                        else if ("101".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            SplitBarCode(strXML, rsTemp);
                        }
                        else if ("103".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // Records that the barcode carries its own quantity. The template
                            // checks below then require that quantity to be non-zero, and it is
                            // echoed as flotBarcodeQuantity when a price-forming value is also
                            // present.
                            bHaveBarCodeQuantityOut = true;
                            bHaveBarCodeQuantity = true;
                            strCodeBarCodeQuantity = SplitBarCode(strXML, rsTemp);
                            if (!Decimal.TryParse(strCodeBarCodeQuantity, out dTemp))
                            {
                                return false;
                            }
                        }
                        else if ("104".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // Records that the barcode carries its own money. In the sale and
                            // promotion templates it must then rescale to a non-zero value;
                            // outside them, any non-zero barcode money rejects the rule.
                            bHaveBarCodeMoney = true;
                            strCodeBarCodeMoney = SplitBarCode(strXML, rsTemp);
                            if (!Decimal.TryParse(strCodeBarCodeMoney, out dTemp))
                            {
                                return false;
                            }
                        }
                        else if ("105".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // Records that the barcode carries its own price, which switches off
                            // the money ÷ quantity calculation further down.
                            bHaveBarCodePrice = true;
                            strCodePriceValue = SplitBarCode(strXML, rsTemp);
                            if (!Decimal.TryParse(strCodePriceValue, out dTemp))
                            {
                                return false;
                            }
                        }
                        else if ("109".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            SplitBarCode(strXML, rsTemp);
                        }
                        else if ("110".Equals(rsTemp["fchrItemCode"].ToString()))
                        {
                            // The price-forming text is parsed as a double straight into
                            // dblCodeBarCodePriceValue, and the relate loop overwrites it with the
                            // rescaled amount when a '110' relate row exists.
                            bHaveBarCodePriceValue = true;
                            strCodeBarCodePriceValue = SplitBarCode(strXML, rsTemp);
                            if (!double.TryParse(strCodeBarCodePriceValue, out dblCodeBarCodePriceValue))
                            {
                                return false;
                            }
                        }
                    }
                }
                else
                {
                    // Collation rules always behave like an item-code rule ('1'), so the relate
                    // row for code '1' builds their item query.
                    strItemCodeType = "1";
                    DataRow rsTemp;
                    // Only the first collation row is used; any further rows for the same rule and
                    // barcode are not read.
                    rsTemp = objRSRule.Tables[0].Rows[0];
                    strItemCodeResource = rsTemp["fchrItemID"].ToString();
                    strItemCode = rsTemp["fchrItemCode"].ToString();
                    // Columns are read as text with ToString, so a database null becomes an empty
                    // string, which later counts as "no value" for free attributes and dates.
                    strFreeValue1 = rsTemp["fchrFree1"].ToString();
                    strFreeValue2 = rsTemp["fchrFree2"].ToString();
                    strFreeValue3 = rsTemp["fchrFree3"].ToString();
                    strFreeValue4 = rsTemp["fchrFree4"].ToString();
                    strFreeValue5 = rsTemp["fchrFree5"].ToString();
                    strFreeValue6 = rsTemp["fchrFree6"].ToString();
                    strFreeValue7 = rsTemp["fchrFree7"].ToString();
                    strFreeValue8 = rsTemp["fchrFree8"].ToString();
                    strFreeValue9 = rsTemp["fchrFree9"].ToString();
                    strFreeValue10 = rsTemp["fchrFree10"].ToString();
                    strCodeBarVal = rsTemp["fchrProduceNO"].ToString();
                    string strCodeBarUnit = rsTemp["fchrUnitName"].ToString();
                    // The produce date is turned into text in the current culture, and SQL Server
                    // casts that text back to datetime when the fragment runs.
                    strCodeValidVal = rsTemp["fdtmProduceDate"].ToString();
                    strCodeQuantityValue = rsTemp["flotQuantity"].ToString();
                    strCodeMoneyValue = rsTemp["flotMoney"].ToString();
                    // Only the collation path can set the serial-number flag, so type-0 rules
                    // never produce a DTSerialNo table.
                    bSNFlag = Tools.GetBoolColumnValue(rsTemp["fbitSN"]);
                    //声明货位编码
                    strPosID = Tools.GetStringColumnValue(rsTemp["fchrPosID"]);
                    strPosCode = Tools.GetStringColumnValue(rsTemp["fchrPosCode"]);
                    strPosName = Tools.GetStringColumnValue(rsTemp["fchrPosName"]);
                    //如果查询出来是null，则初始为false
                    bGiftToken = Tools.GetBoolColumnValue(rsTemp["fbitIsGiftToken"]);
                    bStoredCard = Tools.GetBoolColumnValue(rsTemp["fbitIsStoredCard"]);
                }
                // Reaching this point means every value was extracted without an exception. An
                // exception while cutting, such as a non-numeric fintStartPosition, returns false
                // with its message instead.
                bIsHaveMyResourceData = true;
            }
            catch (Exception e)
            {
                strErr = e.Message;
            }
            if (!bIsHaveMyResourceData)
            {
                return bIsHaveMyResourceData;
            }

            //表示有符合的解析条码XML规则为下一步通过规则查询准备
            bIsHaveMyResourceData = false;
            //存放规则关系("条码规则子表")
            DataSet objRSRelate = null;

            //条码XML规则与查询判断
            strRuleSql = "select * from BarCodeRuleRelate";

            try
            {
                //取物料关系
                objRSRelate = SqlAccess.ExecuteDataset(MyConn, CommandType.Text, strRuleSql);
                // An empty relate table fails the rule with the resource message.
                if ((objRSRelate == null) || (objRSRelate.Tables.Count <= 0) || (objRSRelate.Tables[0].Rows.Count <= 0))
                {
                    //没有找到条码规则
                    strErr = UFIDA_Retail_Barcode.RES_STR_INFO_0001;
                }
                else
                {
                    //有符合的解析条码XML规则为下一步赋值用。
                    bIsHaveMyResourceData = true;
                }
            }
            catch (Exception e)
            {
                strErr = e.Message;
            }
            //返回假找不到可解析的条码XML
            if (!bIsHaveMyResourceData)
            {
                //返回假
                return bIsHaveMyResourceData;
            }
            //表示货品关系规则查询到了为下一步赋值用。
            bIsHaveMyResourceData = false;

            bool IsItemFree = false;
            try
            {
                // JudgeIsItemFree works by reflection. Any failure there is swallowed and leaves
                // IsItemFree false, which makes every CheckItemFree call return false, so no
                // free-attribute column is emitted.
                IsItemFree = JudgeIsItemFree(strItemCodeResource);
            }
            catch
            {
            }


            //视窗变数赋值
            try
            {
                //建立RS
                foreach (DataRow rsTemp in objRSRelate.Tables[0].Rows)
                {
                    //物料条码
                    if (rsTemp["fchrItemCode"].ToString() == strItemCodeType)
                    {
                        // Builds the main DTDetail query from the relate row whose code equals the
                        // item code type, keyed on the cut item code or the collated item code. A
                        // null item code gives a null query, and the exception thrown here turns
                        // into strErr.
                        strReturnXMLOuter = BuildBarCodeSql(rsTemp, strItemCode, 1);
                        if (strReturnXMLOuter == null)
                        {
                            throw new Exception("非法的解析规则");
                        }
                    }
                        //附项1
                    else if ("2".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        // For type 0, the cut text is checked as a code (fchrCode) against the
                        // user-defined data and becomes a subquery built from the relate row. For
                        // collation rules, the stored value is checked as a value (fchrValue) and
                        // emitted directly as a quoted literal. An attribute that fails its check
                        // leaves its fragment null.
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "1", "", strFreeValue1, false))
                            {
                                strReturnXMLInner1 = BuildBarCodeFreeSql(rsTemp, strFreeValue1, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue1) && CheckItemFree(strItemCodeResource, IsItemFree, "", "1", strFreeValue1, "", true))
                            {
                                // Wrapping the literal as a one-row scalar subquery lets it sit in
                                // the SELECT list the same way the type-0 subqueries do.
                                strReturnXMLInner1 = string.Format("(SELECT  DISTINCT  '{0}')AS fchrFree1", SqlEscape(strFreeValue1));
                            }
                        }
                    }
                        //附项2
                    else if ("3".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "2", "", strFreeValue2, false))
                            {
                                strReturnXMLInner2 = BuildBarCodeFreeSql(rsTemp, strFreeValue2, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue2) && CheckItemFree(strItemCodeResource, IsItemFree, "", "2", strFreeValue2, "", true))
                            {
                                strReturnXMLInner2 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree2", SqlEscape(strFreeValue2));
                            }
                        }
                    }
                        //附项3
                    else if ("4".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "3", "", strFreeValue3, false))
                            {
                                strReturnXMLInner3 = BuildBarCodeFreeSql(rsTemp, strFreeValue3, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue3)  && CheckItemFree(strItemCodeResource, IsItemFree, "", "3", strFreeValue3, "", true))
                            {
                                strReturnXMLInner3 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree3", SqlEscape(strFreeValue3));
                            }
                        }
                    }
                        //附项4
                    else if ("5".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "4", "", strFreeValue4, false))
                            {
                                strReturnXMLInner4 = BuildBarCodeFreeSql(rsTemp, strFreeValue4, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue4) && CheckItemFree(strItemCodeResource, IsItemFree, "", "4", strFreeValue4, "", true))
                            {
                                strReturnXMLInner4 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree4", SqlEscape(strFreeValue4));
                            }
                        }
                    }
                        //附项5
                    else if ("6".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "5", "", strFreeValue5, false))
                            {
                                strReturnXMLInner5 = BuildBarCodeFreeSql(rsTemp, strFreeValue5, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue5)  && CheckItemFree(strItemCodeResource, IsItemFree, "", "5", strFreeValue5, "", true))
                            {
                                strReturnXMLInner5 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree5", SqlEscape(strFreeValue5));
                            }
                        }
                    }
                        //附项6
                    else if ("7".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "6", "", strFreeValue6, false))
                            {
                                strReturnXMLInner6 = BuildBarCodeFreeSql(rsTemp, strFreeValue6, 1, strItemCode);
                            }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(strFreeValue6) && CheckItemFree(strItemCodeResource, IsItemFree, "", "6", strFreeValue6, "", true))
                            {
                                strReturnXMLInner6 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree6", SqlEscape(strFreeValue6));
                            }
                        }
                    }
                        //附项7
                    else if ("8".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "7", "", strFreeValue7, false))
                            {
                                strReturnXMLInner7 = BuildBarCodeFreeSql(rsTemp, strFreeValue7, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue7) && CheckItemFree(strItemCodeResource, IsItemFree, "", "7", strFreeValue7, "", true))
                            {
                                strReturnXMLInner7 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree7", SqlEscape(strFreeValue7));
                            }
                        }
                    }
                        //附项8
                    else if ("9".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "8", "", strFreeValue8, false))
                            {
                                strReturnXMLInner8 = BuildBarCodeFreeSql(rsTemp, strFreeValue8, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue8) &&  CheckItemFree(strItemCodeResource, IsItemFree, "", "8", strFreeValue8, "", true))
                            {
                                strReturnXMLInner8 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree8", SqlEscape(strFreeValue8));
                            }
                        }
                    }
                        //附项9
                    else if ("16".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        // Free attributes 9 and 10 use segment codes '16' and '17', because codes
                        // '10' to '15' belong to other segments.
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "9", "", strFreeValue9, false))
                            {
                                strReturnXMLInner9 = BuildBarCodeFreeSql(rsTemp, strFreeValue9, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue9) && CheckItemFree(strItemCodeResource, IsItemFree, "", "9", strFreeValue9, "", true))
                            {
                                strReturnXMLInner9 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree9", SqlEscape(strFreeValue9));
                            }
                        }
                    }
                        //附项10
                    else if ("17".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            if (CheckItemFree(strItemCodeResource, IsItemFree, strItemCode, "10", "", strFreeValue10, false))
                            {
                                strReturnXMLInner10 = BuildBarCodeFreeSql(rsTemp, strFreeValue10, 1, strItemCode);
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(strFreeValue10) && CheckItemFree(strItemCodeResource, IsItemFree, "", "10", strFreeValue10, "", true))
                            {
                                strReturnXMLInner10 = string.Format("(SELECT  DISTINCT  '{0}') AS fchrFree10", SqlEscape(strFreeValue10));
                            }
                        }
                    }
                        //批号
                    else if ("11".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        // 处理大小写
                        if (strCodeBarVal != null && strCodeBarVal != string.Empty)
                        {
                            // Converts full-width characters to half-width before the batch is
                            // checked and emitted, so the emitted batch holds half-width
                            // characters.
                            strCodeBarVal = GetBanJiaoResult(strCodeBarVal);
                        }
                        if (intType == 0)
                        {
                            // The batch is emitted only when the item has batches enabled; an
                            // empty string rather than null marks it as disabled. Type 0 emits
                            // 'value' as the relate row's output field through BuildBarCodeSql
                            // type 3.
                            if (CheckItemBath(strItemCodeResource, strItemCode))
                            {
                                strReturnXMLInnerBch = BuildBarCodeSql(rsTemp, strCodeBarVal, 3);
                            }
                            else
                            {
                                strReturnXMLInnerBch = "";
                            }
                        }
                        else
                        {
                            // Collation rules check by item ID only and always alias the batch as
                            // fchrbatchcode.
                            if (CheckItemBath(strItemCodeResource, ""))
                            {
                                strReturnXMLInnerBch = string.Format("(SELECT  DISTINCT  '{0}') AS fchrbatchcode", SqlEscape(strCodeBarVal));
                            }
                            else
                            {
                                strReturnXMLInnerBch = "";
                            }
                        }
                    }
                        //有效期
                    else if ("12".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            // Same pattern for the date. Type 0 goes through BuildBarCodeSql type
                            // 2, which casts the reordered YYYYMMDD text to a date.
                            if (CheckItemValidDay(strItemCodeResource, strItemCode))
                            {
                                strReturnXMLInnerVilid = BuildBarCodeSql(rsTemp, strCodeValidVal, 2);
                            }
                            else
                            {
                                strReturnXMLInnerVilid = "";
                            }
                        }
                        else
                        {
                            if (CheckItemValidDay(strItemCodeResource, ""))
                            {
                                // An empty stored date leaves the fragment null, so no date column
                                // is emitted even when the item tracks valid days.
                                if (!strCodeValidVal.Equals(string.Empty))
                                {
                                    // CONVERT style 120 cut to nvarchar(10) yields yyyy-mm-dd.
                                    strReturnXMLInnerVilid = string.Format("CONVERT(nvarchar(10),CAST('{0}' as datetime),120) AS fdtmproducedate", SqlEscape(strCodeValidVal));
                                }
                            }
                            else
                            {
                                strReturnXMLInnerVilid = "";
                            }
                        }
                    }
                        //数量
                    else if ("18".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            // ChangeNumberSql moves the decimal point left by the configured
                            // number of quantity decimals; a missing segment gives 0.
                            iQuantity = ChangeNumberSql(rsTemp, strCodeQuantityValue, "Q"); //返回值已处理为实际值
                        }
                        else
                        {
                            // The collated flotQuantity is already a real value, so it is only
                            // parsed, not rescaled.
                            iQuantity = Tools.GetDblColumnValue(strCodeQuantityValue);
                        }
                    }
                        //金额
                    else if ("19".Equals(rsTemp["fchrItemCode"].ToString()))
                    {
                        if (intType == 0)
                        {
                            iMoney = ChangeNumberSql(rsTemp, strCodeMoneyValue, "M"); //返回值已处理为实际值
                        }
                        else
                        {
                            iMoney = Tools.GetDblColumnValue(strCodeMoneyValue);
                        }
                    }
                        //条码数量
                    else if ("103".Equals(rsTemp["fchrItemCode"].ToString()) && intType == 0)
                    {
                        dblBarCodeQuantity = ChangeNumberSql(rsTemp, strCodeBarCodeQuantity, "Q"); //返回值已处理为实际值

                        // Formatting with SysPara.FormatQuantity() and parsing the text back
                        // rounds the value to the precision that format shows.
                        dblBarCodeQuantity = Tools.GetDblColumnValue((dblBarCodeQuantity.ToString(SysPara.FormatQuantity())));
                    }
                        //条码金额
                    else if ("104".Equals(rsTemp["fchrItemCode"].ToString()) && intType == 0)
                    {
                        // Money segments are rescaled by MoneyDecimalDigits, so '1250' with 2
                        // digits gives 12.5, and the result is then rounded to the money format.
                        dblBarCodeMoney = ChangeNumberSql(rsTemp, strCodeBarCodeMoney, "M"); //返回值已处理为实际值

                        dblBarCodeMoney = Tools.GetDblColumnValue(dblBarCodeMoney.ToString(SysPara.FormatMoney()));
                    }
                        //形成单价
                    else if ("110".Equals(rsTemp["fchrItemCode"].ToString()) && intType == 0)
                    {
                        // The price-forming value is rescaled as money, replacing the raw number
                        // parsed during extraction.
                        dblCodeBarCodePriceValue = ChangeNumberSql(rsTemp, strCodeBarCodePriceValue, "M"); //返回值已处理为实际值
                        dblCodeBarCodePriceValue = Tools.GetDblColumnValue(dblCodeBarCodePriceValue.ToString(SysPara.FormatMoney())); //形成单价金额位数
                    }
                        //条码单价
                    else if ("105".Equals(rsTemp["fchrItemCode"].ToString()) && intType == 0)
                    {
                        // Price segments use PriceDecimalDigits and are then rounded to the price
                        // format.
                        dblBarCodePrice = ChangeNumberSql(rsTemp, strCodePriceValue, "P"); //返回值已处理为实际值
                        dblBarCodePrice = Tools.GetDblColumnValue(dblBarCodePrice.ToString(SysPara.FormatPrice()));
                    }

                }
                // The loop finished without an exception. Any exception, including the "invalid
                // rule" one thrown above, returns false with its message.
                bIsHaveMyResourceData = true;
            }

            catch (Exception e)
            {
                strErr = e.Message;
            }
            if (!bIsHaveMyResourceData)
            {
                return bIsHaveMyResourceData;
            }

            //重新表示表示有符合的解析条码XML规则为下一步附值
            bIsHaveMyResourceData = false;
            //创建查询条件辅助对象
            StringBuilder objSQLStringExtendData = new StringBuilder();
            //如果附项不空则加、无后再加
            if (strReturnXMLInner1 != null && "" != strReturnXMLInner1)
            {
                // Fragments are appended in a fixed order, each followed by a comma; the final
                // comma is removed once every column is in.
                objSQLStringExtendData.Append(strReturnXMLInner1 + ",");
            }
            if (strReturnXMLInner2 != null && "" != strReturnXMLInner2)
            {
                objSQLStringExtendData.Append(strReturnXMLInner2 + ",");
            }
            if (strReturnXMLInner3 != null && "" != strReturnXMLInner3)
            {
                objSQLStringExtendData.Append(strReturnXMLInner3 + ",");
            }
            if (strReturnXMLInner4 != null && "" != strReturnXMLInner4)
            {
                objSQLStringExtendData.Append(strReturnXMLInner4 + ",");
            }
            //如果附项不空则加、无后再加
            if (strReturnXMLInner5 != null && "" != strReturnXMLInner5)
            {
                objSQLStringExtendData.Append(strReturnXMLInner5 + ",");
            }
            if (strReturnXMLInner6 != null && "" != strReturnXMLInner6)
            {
                objSQLStringExtendData.Append(strReturnXMLInner6 + ",");
            }
            if (strReturnXMLInner7 != null && "" != strReturnXMLInner7)
            {
                objSQLStringExtendData.Append(strReturnXMLInner7 + ",");
            }
            if (strReturnXMLInner8 != null && "" != strReturnXMLInner8)
            {
                objSQLStringExtendData.Append(strReturnXMLInner8 + ",");
            }
            if (strReturnXMLInner9 != null && "" != strReturnXMLInner9)
            {
                objSQLStringExtendData.Append(strReturnXMLInner9 + ",");
            }
            if (strReturnXMLInner10 != null && "" != strReturnXMLInner10)
            {
                objSQLStringExtendData.Append(strReturnXMLInner10 + ",");
            }
            if (strReturnXMLInnerVilid != null && "" != strReturnXMLInnerVilid)
            {
                objSQLStringExtendData.Append(strReturnXMLInnerVilid + ",");
            }
            if (strReturnXMLInnerBch != null && "" != strReturnXMLInnerBch)
            {
                objSQLStringExtendData.Append(strReturnXMLInnerBch + ",");
            }
            //解析条码的货位参数
            if (!string.IsNullOrEmpty(strPosID))
            {
                // The same position is exposed under three sets of column names. Only collation
                // rules supply a position, so type-0 rules never add these columns.
                objSQLStringExtendData.Append("'" + SqlEscape(strPosID) + "' AS fchrPosID,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosCode) + "' AS fchrPosCode,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosName) + "' AS fchrPosName,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosID) + "' AS 货位ID,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosCode) + "' AS 货位编码,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosName) + "' AS 货位名称,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosID) + "' AS fchrOutPosID,");
                objSQLStringExtendData.Append("'" + SqlEscape(strPosName) + "' AS fchrOutPosName,");
            }
            //增加了礼遇券字段,是否礼遇券由规则设定
            objSQLStringExtendData.Append("'" + bGiftToken + "' AS fbitIsGiftToken,");
            //增加了储值卡字段,是否储值卡由规则设定
            objSQLStringExtendData.Append("'" + bStoredCard + "' AS fbitIsStoredCard,");
            //增加了条码的号码
            objSQLStringExtendData.Append("'" + SqlEscape(strXML) + "' AS fchrBarcodeScanned,");
            //销售单商品促销参数没设置则取规则的数量为默认
            if (m_TemplateID != "Ref_BarCodeForSale" && m_TemplateID != "Ref_ItemForPromotion")
            {
                // Outside the sale and promotion templates, a barcode that carries its own
                // quantity is rejected. Otherwise the quantity defaults to 1 for a type-0 rule
                // with no quantity segment, or takes the cut or stored quantity. Example: a type-0
                // rule with no '18' row leaves iQuantity 0, so flotQuantity becomes 1.
                if (dblBarCodeQuantity != 0)
                {
                    // Each of these template rejections returns false with an empty strErr, so
                    // ParseBarCodeEx quietly tries the next rule.
                    return false;
                }
                else
                {
                    if (iQuantity == 0 && intType == 0)
                    {
                        dblBarCodeQuantity = 1;
                    }
                    else
                    {
                        dblBarCodeQuantity = iQuantity;
                    }
                }
            }
                //条码数量不存在时，传入的数量不存在时
            else if (bHaveBarCodeQuantity)
            {
                // In the sale and promotion templates, a quantity segment that rescales to 0 fails
                // the rule.
                if (dblBarCodeQuantity == 0)
                {
                    return false;
                }
            }
            else
            {
                // Without a barcode quantity, the ordinary quantity is used; it may stay 0, in
                // which case flotQuantity is left out.
                dblBarCodeQuantity = iQuantity;
            }
            if (dblBarCodeQuantity != 0)
            {
                // Numeric columns are written as unquoted literals in the configured format.
                objSQLStringExtendData.Append(dblBarCodeQuantity.ToString(SysPara.FormatQuantity()) + " AS flotQuantity,");
            }

            //销售单商品促销参数没设置则取规则的金额为默认
            if (m_TemplateID != "Ref_BarCodeForSale" && m_TemplateID != "Ref_ItemForPromotion")
            {
                // Outside the two templates, a non-zero barcode money rejects the rule, and money
                // from '19' rows is never carried into flotMoney, because dblBarCodeMoney stays 0
                // on this path.
                if (dblBarCodeMoney != 0)
                {
                    return false;
                }
            }
                //条码金额不存在时，传入的金额不存在时
            else
            {
                if (bHaveBarCodeMoney)
                {
                    if (dblBarCodeMoney == 0)
                    {
                        return false;
                    }
                }
                else
                {
                    // Ordinary money, from segment '19' or the collated flotMoney, is used when no
                    // barcode money segment exists.
                    dblBarCodeMoney = iMoney;
                }
                // A price-forming segment that rescales to 0 rejects the rule.
                if (bHaveBarCodePriceValue && dblCodeBarCodePriceValue == 0)
                {
                    return false;
                }
            }
            //添加条码金额
            if (dblBarCodeMoney != 0)
            {
                objSQLStringExtendData.Append(dblBarCodeMoney.ToString(SysPara.FormatMoney()) + " AS flotMoney,");
            }
            //添加形成单价
            if (bHaveBarCodePriceValue)
            {
                // The price-forming amount goes out as flotBarcodeMoney, and the barcode quantity
                // goes out as flotBarcodeQuantity only when a '103' segment was read.
                objSQLStringExtendData.Append(dblCodeBarCodePriceValue.ToString(SysPara.FormatMoney()) + " AS flotBarcodeMoney,");
                if (bHaveBarCodeQuantityOut)
                {
                    objSQLStringExtendData.Append(dblBarCodeQuantity.ToString(SysPara.FormatQuantity()) + " AS flotBarcodeQuantity,");
                }
            }

            //销售单商品促销参数没设置则单价为默认
            if (m_TemplateID != "Ref_BarCodeForSale" && m_TemplateID != "Ref_ItemForPromotion")
            {
                if (dblBarCodePrice != 0)
                {
                    return false;
                }
            }
                //条码单价不存在时，由金额和数量计算单价
            else if (bHaveBarCodePrice)
            {
                if (dblBarCodePrice == 0)
                {
                    return false;
                }
            }
            else if (dblBarCodeMoney != 0 && dblBarCodeQuantity != 0)
            {
                // With no price segment, the price is money ÷ quantity, and both are non-zero
                // here. Example: money 12.50 and quantity 2.5 give flotPrice 5.00, and the row is
                // flagged as an item group.
                dblBarCodePrice = dblBarCodeMoney / dblBarCodeQuantity;
                bIsItemGroup = true;
            }
            if (dblBarCodePrice != 0)
            {
                objSQLStringExtendData.Append(dblBarCodePrice.ToString(SysPara.FormatPrice()) + " AS flotPrice,");
            }
            // The gift-token, stored-card and barcode columns are always appended above, so the
            // builder is never empty by this point and the "other" query is always built.
            if (objSQLStringExtendData.Length > 0)
            {
                if (bIsItemGroup)
                {
                    // Marks rows whose price came from money ÷ quantity.
                    objSQLStringExtendData.Append("1 AS fbitIsItemGroup,");
                }
                // Removing the trailing comma and prepending "select " gives a one-row query with
                // no FROM, for example select 'False' AS fbitIsGiftToken,'False' AS
                // fbitIsStoredCard,'ABC' AS fchrBarcodeScanned.
                objSQLStringExtendData.Remove(objSQLStringExtendData.Length - 1, 1); //移除最后一个逗号
                objSQLStringExtendData.Insert(0, "select "); //插入SELECT
            }
            // oOutData is set to null at the start of the method and never assigned before this
            // point, so every attempt gets a new DataSet.
            if (oOutData == null)
            {
                oOutData = new DataSet();
            }
            try
            {
                //将数据填充到DataSet
                SqlAccess.FillDataset(myConn, CommandType.Text, strReturnXMLOuter, oOutData, "DTDetail");
                if (objSQLStringExtendData.Length > 0)
                {
                    // The extra columns land in a separate one-row table named "other", next to
                    // the item rows in DTDetail.
                    SqlAccess.FillDataset(myConn, CommandType.Text, objSQLStringExtendData.ToString(), oOutData, "other");
                }
                // Only when the collated item has serial numbers and the IsSerialNO system
                // parameter is on: adds a one-row DTSerialNo table whose serial number is the
                // trimmed barcode itself.
                if (bSNFlag && SysPara.GetBoolean("IsSerialNO"))
                {
                    DataTable dTableSerialNO;
                    DataColumn dcolSerialNOITemp;
                    DataColumn dcolDetailIDTemp;
                    DataColumn dcolInvoiceIDTemp;
                    DataColumn dcolSerialNOTemp;
                    dTableSerialNO = new DataTable("DTSerialNo");
                    dcolSerialNOITemp = new DataColumn("fchrID", typeof(System.Guid));
                    dcolDetailIDTemp = new DataColumn("fchrReceiptID", typeof(System.Guid));
                    dcolInvoiceIDTemp = new DataColumn("fchrReceiptDetailID", typeof(System.Guid));
                    dcolSerialNOTemp = new DataColumn("fchrSN", typeof(string));
                    dTableSerialNO.Columns.Add(dcolSerialNOITemp);
                    dTableSerialNO.Columns.Add(dcolDetailIDTemp);
                    dTableSerialNO.Columns.Add(dcolInvoiceIDTemp);
                    dTableSerialNO.Columns.Add(dcolSerialNOTemp);
                    DataRow drowSerialNOTemp = dTableSerialNO.NewRow();
                    // Each parse creates a new GUID for the row, and the two receipt columns stay
                    // DBNull.
                    drowSerialNOTemp["fchrID"] = System.Guid.NewGuid().ToString("D");
                    drowSerialNOTemp["fchrReceiptID"] = DBNull.Value;
                    drowSerialNOTemp["fchrReceiptDetailID"] = DBNull.Value;
                    drowSerialNOTemp["fchrSN"] = strXML;
                    dTableSerialNO.Rows.Add(drowSerialNOTemp);
                    oOutData.Tables.Add(dTableSerialNO);
                }

                // Success first requires at least one DTDetail row, meaning the item query found
                // the item.
                if (oOutData != null && oOutData.Tables.Contains("DTDetail") && oOutData.Tables["DTDetail"].Rows.Count > 0)
                {
                    //部分开关用数组控制对应条码数据
                    bIsHaveMyResourceData = true;
                }
                if (objSQLStringExtendData.Length > 0)
                {
                    // An "other" result that is missing or empty fails the parse even when
                    // DTDetail has rows.
                    if (!(oOutData.Tables.Contains("other")) || oOutData.Tables["other"].Rows.Count == 0)
                    {
                        bIsHaveMyResourceData = false;
                    }
                    else if (!string.IsNullOrEmpty(strFreeValue1) && !oOutData.Tables["other"].Columns.Contains("fchrFree1") ||
                        !string.IsNullOrEmpty(strFreeValue2) && !oOutData.Tables["other"].Columns.Contains("fchrFree2") ||
                        !string.IsNullOrEmpty(strFreeValue3) && !oOutData.Tables["other"].Columns.Contains("fchrFree3") ||
                        !string.IsNullOrEmpty(strFreeValue4) && !oOutData.Tables["other"].Columns.Contains("fchrFree4") ||
                        !string.IsNullOrEmpty(strFreeValue5) && !oOutData.Tables["other"].Columns.Contains("fchrFree5") ||
                        !string.IsNullOrEmpty(strFreeValue6) && !oOutData.Tables["other"].Columns.Contains("fchrFree6") ||
                        !string.IsNullOrEmpty(strFreeValue7) && !oOutData.Tables["other"].Columns.Contains("fchrFree7") ||
                        !string.IsNullOrEmpty(strFreeValue8) && !oOutData.Tables["other"].Columns.Contains("fchrFree8") ||
                        !string.IsNullOrEmpty(strFreeValue9) && !oOutData.Tables["other"].Columns.Contains("fchrFree9") ||
                        !string.IsNullOrEmpty(strFreeValue10) && !oOutData.Tables["other"].Columns.Contains("fchrFree10"))
                    {
                        // A free value that was read but whose column was not emitted fails the
                        // parse, for example when CheckItemFree rejected it or the relate row had
                        // no where-clause, so a barcode never passes with an attribute dropped.
                        bIsHaveMyResourceData = false;
                    }

                }
            }
            catch (Exception e)
            {
                // A fill error leaves the result false, but any tables filled before the error
                // remain in oOutData.
                strErr = e.Message;
            }
            return bIsHaveMyResourceData;
        }

        private double GetResult(double quantity, int digit)
        {
            // Rounds the quantity to the nearest int, then divides by digit × 10 with integer
            // division before widening to double. Example: 1234.6 and 2 give 1235 / 20 = 61. A
            // digit of 0 throws DivideByZeroException.
            int temp = Convert.ToInt32(quantity);
            double result = temp / (digit * 10);
            return result;

        }

        private int GetDigit(DataSet objRSRule, string strBarCode)
        {
            int result = 0;
            foreach (DataRow rsTemp in objRSRule.Tables[0].Rows)
            {
                // Returns the number cut from the first segment with code '20', or 0 when the rule
                // has none. A segment past the end of the barcode yields null, which
                // Convert.ToInt32 turns into 0, while non-numeric text throws FormatException.
                if ("20".Equals(rsTemp["fchrItemCode"].ToString()))
                {
                    result = Convert.ToInt32(SplitBarCode(strBarCode, rsTemp));
                    break;
                }

            }
            return result;
        }

        /// <summary>
        /// 分割条码，返回商品编码规则得到值
        /// </summary>
        /// <param name="sBarCode">条码信息</param>
        /// <param name="oRule">规则信息</param>
        public string SplitBarCode(string sBarCode, DataRow oRule)
        {
            // Returns null for null or empty input or a missing rule row.
            if (sBarCode == null || oRule == null || sBarCode.Length <= 0) return null;
            // fintStartPosition is 1-based. A start of 0 or less, or a segment that ends past the
            // barcode, returns null. Example: start 3 and length 5 on a 12-character barcode takes
            // Substring(2, 5), characters 3 to 7.
            int iStart = Convert.ToInt32(oRule["fintStartPosition"]) - 1;		//从0开始
            int iEnd = Convert.ToInt32(oRule["fintLen"]);
            if (iStart < 0 || sBarCode.Length < iStart + iEnd) return null;
            // fchrItemCode must hold an integer here, otherwise Convert throws; codes 12 and 13
            // are handled as dates.
            int codeType = Convert.ToInt32(oRule["fchrItemCode"]);
            //日期类参数
            if (codeType == 12 || codeType == 13)
            {
                string temp = sBarCode.Substring(iStart, iEnd);
                int formatType = Convert.ToInt32(oRule["fintFormatType"]);
                //MMDDYY格式
                if (formatType == 2)
                {
                    // Format 2 is month-day-year. A segment shorter than 8 characters is read as
                    // MMDDYY and given "20" as its century, otherwise as MMDDYYYY; both become
                    // YYYYMMDD. A segment under 6 characters makes Substring throw
                    // ArgumentOutOfRangeException.
                    if (iEnd < 8)
                    {
                        temp = "20" + temp.Substring(4, 2) + temp.Substring(0, 2) + temp.Substring(2, 2);
                    }
                    else
                    {
                        temp = temp.Substring(4, 4) + temp.Substring(0, 2) + temp.Substring(2, 2);
                    }

                }
                //DDMMYY格式
                else if (formatType == 3)
                {
                    // Format 3 does the same with the day first: DDMMYY or DDMMYYYY becomes
                    // YYYYMMDD.
                    if (iEnd < 8)
                    {
                        temp = "20" + temp.Substring(4, 2) + temp.Substring(2, 2) + temp.Substring(0, 2);
                    }
                    else
                    {
                        temp = temp.Substring(4, 4) + temp.Substring(2, 2) + temp.Substring(0, 2);
                    }

                }
                // Any other format type returns the date text unchanged, and SQL Server later
                // casts it as it is.
                return temp;
            }
            else
            {
                return sBarCode.Substring(iStart, iEnd);
            }
            
        }

        /// <summary>
        /// 检测批号是否启用
        /// </summary>
        /// <param name="strItemID">商品ID</param>
        /// <param name="strItemCode">商品编码</param>
        /// <returns>bool</returns>
        public bool CheckItemBath(string strItemID, string strItemCode)
        {
            string sql = "";
            try
            {
                // Reads the fbitBatch flag by item ID when one is known, otherwise by item code;
                // with neither, batches count as disabled.
                if (strItemID != "")
                {
                    sql = string.Format("Select fbitBatch  FROM Item WHERE fchrItemId='{0}'", SqlEscape(strItemID));
                }
                else if (strItemCode != "")
                {
                    sql = string.Format("Select fbitBatch  FROM Item WHERE fchrItemCode='{0}'", SqlEscape(strItemCode));
                }
                else
                {
                    return false;
                }

                // No matching Item row gives null and therefore false.
                object objRS = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, sql);

                if (objRS != null)
                {
                    if (Tools.GetBoolColumnValue(objRS.ToString()))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }

                }
                else
                {
                    return false;
                }
            }
            catch (SqlException)
            {
            }

            // Reached only after a SqlException, which counts as batches enabled.
            return true;
        }

        /// <summary>
        /// 检测有效期是否启用
        /// </summary>
        /// <param name="strItemID">商品ID</param>
        /// <param name="strItemCode">商品编码</param>
        /// <returns>bool</returns>
        public bool CheckItemValidDay(string strItemID, string strItemCode)
        {
            string sql = "";
            try
            {
                // Same lookup order and outcomes as CheckItemBath, reading fbitValidDay instead.
                if (strItemID != "")
                {
                    sql = string.Format("Select fbitValidDay  FROM Item WHERE fchrItemId='{0}'", SqlEscape(strItemID));
                }
                else if (strItemCode != "")
                {
                    sql = string.Format("Select fbitValidDay  FROM Item WHERE fchrItemCode='{0}'", SqlEscape(strItemCode));
                }
                else
                {
                    return false;
                }
                object objRS = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, sql);
                if (objRS != null)
                {
                    if (Tools.GetBoolColumnValue(objRS.ToString()))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }

                }
                else
                {
                    return false;
                }

            }
            catch (SqlException)
            {
            }
            // Reached only after a SqlException, which counts as valid days enabled.
            return true;
        }

        /// <summary>
        /// 取得商品ID
        /// </summary>
        public string GetItemID(string strItemCode)
        {
            string strWheCodition = string.Empty;
            string strItemID = string.Empty;
            // An empty code skips the query and returns empty; a missing row or a SqlException
            // also returns empty.
            if (strItemCode != string.Empty)
            {
                strWheCodition = string.Format("Select fchrItemID FROM Item WHERE fchrItemCode='{0}'", SqlEscape(strItemCode));

                try
                {
                    object objItemID = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, strWheCodition);

                    if (objItemID != null)
                    {
                        strItemID = objItemID.ToString();
                    }
                    else
                    {
                        strItemID = string.Empty;
                    }
                }
                catch (SqlException)
                {
                }
            }

            return strItemID;
        }

        /// <summary>
        /// 取得商品ID
        /// </summary>
        public string GetItemID(string strItemCode, string codeType)
        {
            string strWheCodition = string.Empty;
            string strItemID = string.Empty;
            if (strItemCode != string.Empty)
            {
                // The code type chooses which Item column is matched: '1' the item code, '21' the
                // add-code, '22' the item barcode.
                if (codeType == "1")
                {
                    strWheCodition = string.Format("Select fchrItemID FROM Item WHERE fchrItemCode='{0}'", SqlEscape(strItemCode));
                }
                else if (codeType == "21")
                {
                    strWheCodition = string.Format("Select fchrItemID FROM Item WHERE fchrAddCode='{0}'", SqlEscape(strItemCode));
                }
                else if (codeType == "22")
                {
                    strWheCodition = string.Format("Select fchrItemID FROM Item WHERE fchrBarCode='{0}'", SqlEscape(strItemCode));
                }

                try
                {
                    // ExecuteScalar returns the first column of the first row, so when several
                    // items share the value, the database's row order decides which ID comes back.
                    object objItemID = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, strWheCodition);

                    if (objItemID != null)
                    {
                        strItemID = objItemID.ToString();
                    }
                    else
                    {
                        strItemID = string.Empty;
                    }
                }
                catch (SqlException)
                {
                }
            }

            return strItemID;
        }

        private bool JudgeIsItemFree(string strItemID)
        {
            // UFIDA.Retail.InputData uses this assembly (through BarcodeInput), so it is reached by name.
            Type utilityOperate = Type.GetType("UFIDA.Retail.InputData.UtilityOperate, UFIDA.Retail.InputData", true);
            // Calls that type's static JudgeIsItemFree method with the item ID. Type.GetType is
            // told to throw when the type cannot be loaded, and ParseItemBarCode swallows that and
            // treats the item as not attribute-managed.
            if (!(bool)utilityOperate.GetMethod("JudgeIsItemFree").Invoke(null, new object[] { strItemID }))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 检验货品是否属性化管理
        /// 检验是否有否属性
        /// </summary>
        public bool CheckItemFree(string strItemID, bool IsItemFree, string strItemCode,
            string strFreeKey, string strFreeValue, string strFreeCode, bool IsFreeValue)
        {
            int iIndex = 0;
            string sql = "";
            bool bItemIDOrFreeNullOrEmat = false;
            bool IsRelate = false;
            // An empty item ID, or an item that is not attribute-managed, rejects every attribute.
            if (strItemID == string.Empty)
            {
                return false;
            }
            if (!IsItemFree)
            {
                return false;
            }
            object objRS;
            try
            {

                // IsFreeValue chooses between matching strFreeValue against fchrValue (collation
                // rules) and matching strFreeCode against fchrCode (cut segments). strFreeKey is
                // the attribute number inserted into the field name, so '3' gives fchrFree3.
                if (IsFreeValue)
                {
                    sql = string.Format(@"Select Count(*) AS FreeNumber FROM UserDefineDatas WHERE fchrFieldName='fchrFree{0}' AND fchrValue='{1}'", strFreeKey, SqlEscape(strFreeValue));
                }
                else
                {
                    sql = string.Format(@"Select Count(*) AS FreeNumber FROM UserDefineDatas WHERE fchrFieldName='fchrFree{0}' AND fchrCode='{1}'", strFreeKey, SqlEscape(strFreeCode));
                }
                objRS = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, sql);
                if (objRS != null)
                {
                    iIndex = Tools.GetIntColumnValue(objRS.ToString());
                    // The value or code must exist in the user-defined data for that attribute,
                    // otherwise the check fails.
                    if (iIndex == 0)
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (SqlException)
            {
            }
            // A SqlException in the query above is ignored, and checking continues. With
            // BackSystem "DRP860", the item must also have an ItemAllotAnalysis row for this
            // attribute that matches the value or code.
            if (Tools.GetStringSysPara("BackSystem") == "DRP860")
            {
                //查询库存那边属性设置是否有关系关联存在
                try
                {
                    if (IsFreeValue)
                    {
                        sql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='fchrFree{1}' AND fchrValue='{2}'", SqlEscape(strItemID), strFreeKey, SqlEscape(strFreeValue));
                    }
                    else
                    {
                        sql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='fchrFree{1}' AND fchrCode='{2}'", SqlEscape(strItemID), strFreeKey, SqlEscape(strFreeCode));
                    }
                    objRS = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, sql);
                    if (objRS != null)
                    {
                        iIndex = Tools.GetIntColumnValue(objRS.ToString());
                        if (iIndex == 0)
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (SqlException)
                {
                }
                if (bItemIDOrFreeNullOrEmat)
                {
                    return false;
                }
            }
            else
            {
                //查询库存那边属性设置是否有关系关联存在
                if (IsFreeValue)
                {
                    // Other back systems first test whether the item has any ItemAllotAnalysis
                    // rows for this attribute. Only if it has does one of them have to match; an
                    // item with none accepts any value that passed the user-defined data check.
                    sql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='fchrFree{1}' ", SqlEscape(strItemID), strFreeKey);
                }
                else
                {
                    sql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='fchrFree{1}'", SqlEscape(strItemID), strFreeKey);
                }
                try
                {
                    objRS = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, sql);
                    if (objRS != null)
                    {
                        iIndex = Tools.GetIntColumnValue(objRS.ToString());
                        if (iIndex == 0)
                        {
                            IsRelate = false;
                        }
                        else
                        {
                            IsRelate = true;
                        }
                    }
                    else
                    {
                        IsRelate = false;
                    }
                }
                catch (SqlException)
                {
                }
                if (IsRelate)
                {
                    //查询库存那边属性设置是否有关系关联存在
                    try
                    {
                        if (IsFreeValue)
                        {
                            sql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='fchrFree{1}' AND fchrValue='{2}'", SqlEscape(strItemID), strFreeKey, SqlEscape(strFreeValue));
                        }
                        else
                        {
                            sql = string.Format("Select Count(*) AS FreeNumber FROM ItemAllotAnalysis WHERE fchrItemID='{0}' AND fchrFieldName='fchrFree{1}' AND fchrCode='{2}'", SqlEscape(strItemID), strFreeKey, SqlEscape(strFreeCode));
                        }
                        objRS = SqlAccess.ExecuteScalar(MyConn, CommandType.Text, sql);
                        if (objRS != null)
                        {
                            iIndex = Tools.GetIntColumnValue(objRS.ToString());
                            if (iIndex == 0)
                            {
                                return false;
                            }
                        }
                        else
                        {
                            return false;
                        }
                    }
                    catch (SqlException)
                    {
                    }
                }
            }
            // Every check either passed or was skipped because of a swallowed SqlException.
            return true;
        }

        /// <summary>
        /// 建立属性可输出Sql
        /// </summary>
        /// <param name="oRelate">规则信息</param>
        /// <param name="sCondi">条件</param>
        /// <param name="iType">Sql类型  1-选择, 2-日期, 3-数值型</param>
        public string BuildBarCodeFreeSql(DataRow oRelate, string sCondi, int iType, string strItemCode)
        {

            // A null row or a null value returns null, which keeps the attribute's fragment out of
            // the query.
            if (oRelate == null || sCondi == null)
            {
                return null;
            }

            string strReturnXML = "";
            //取得自：sql 关键字所在的位置
            string strOutputFields = oRelate["fchrOutputFields"].ToString().Trim();
            //取得自：sql 关键字所在的位置
            int iIndex = strOutputFields.ToLower().IndexOf(" as ");
            //字段别名
            string strFieldName = "";
            // The alias is taken only when fchrOutputFields is a single field containing " as ".
            // Example: "fchrName as fchrFree2" gives the alias fchrFree2; otherwise the alias
            // stays empty.
            if (iIndex >= 0 && strOutputFields.Trim().IndexOf(",") < 0)
            {
                //取自：sql 关键字之后的字符串(也就是规则关系中的别名)
                strFieldName = strOutputFields.Substring(iIndex + 4);
            }
            // Without a where-clause in the relate row, the result is an empty string and no
            // column is emitted. With one, the result is a scalar subquery over userdefinedatas
            // filtered by the cut code and that clause, aliased with the name found above.
            if (Convert.DBNull != oRelate["fchrWhere"])
            {

                strReturnXML = string.Format("(SELECT  DISTINCT {0} FROM userdefinedatas WHERE  fchrcode ='{1}' and {2} ) AS {3}", oRelate["fchrOutputFields"].ToString(), SqlEscape(sCondi), oRelate["fchrWhere"].ToString(), strFieldName);

            }
            return strReturnXML;
        }

        /// <summary>
        /// 数值转换
        /// </summary>
        private double ChangeNumberSql(DataRow oRelate, string strValue, string strType)
        {
            double dValue = 0;
            int iValue = 0;
            // Empty or null text gives 0.
            if (strValue == "" || strValue == string.Empty || strValue == null)
            {
                return 0;
            }
            switch (strType)
            {
                case "M":
                    // Non-numeric text gives 0; otherwise the value is divided by 10 once for each
                    // MoneyDecimalDigits. Example: '12345' with 2 digits gives 123.45.
                    if (Tools.IsNumeric(strValue))
                    {
                        iValue = Tools.GetIntSysPara("MoneyDecimalDigits");
                        dValue = Tools.GetDblColumnValue(strValue);
                        for (int i = 1; i <= iValue; i++)
                        {
                            dValue = (double)(dValue / 10);
                        }
                    }
                    else
                    {
                        dValue = 0;
                    }
                    break;

                case "P":
                    // Same as money but with PriceDecimalDigits.
                    if (Tools.IsNumeric(strValue))
                    {
                        iValue = Tools.GetIntSysPara("PriceDecimalDigits");
                        dValue = Tools.GetDblColumnValue(strValue);
                        for (int i = 1; i <= iValue; i++)
                        {
                            dValue = (double)(dValue / 10);
                        }
                    }
                    else
                    {
                        dValue = 0;
                    }
                    break;

                case "Q":
                    // Same with QuantityDecimalDigits. Example: '1500' with 3 digits gives 1.5.
                    if (Tools.IsNumeric(strValue))
                    {
                        iValue = Tools.GetIntSysPara("QuantityDecimalDigits");
                        dValue = Tools.GetDblColumnValue(strValue);
                        for (int i = 1; i <= iValue; i++)
                        {
                            dValue = (double)(dValue / 10);
                        }
                    }
                    else
                    {
                        dValue = 0;
                    }
                    break;
            }
            // An unknown type code leaves the value 0.
            return dValue;
        }

        /// <summary>
        /// 建立可输出Sql
        /// </summary>
        /// <param name="oRelate">规则信息</param>
        /// <param name="sCondi">条件</param>
        /// <param name="iType">Sql类型  1-选择, 2-日期, 3-数值型</param>
        public string BuildBarCodeSql(DataRow oRelate, string sCondi, int iType)
        {
            if (oRelate == null || sCondi == null)
            {
                return null;
            }
            string strOutputFields;     //取得自：sql 关键字所在的位置
            int iIndex;
            bool bIsItemGoup;
            string strFieldName = "";
            string strReturnXML = string.Empty;
            switch (iType)
            {
                case 1:
                    //取得自：sql 关键字所在的位置
                    strOutputFields = oRelate["fchrOutputFields"].ToString().Trim();
                    //取得自：sql 关键字所在的位置
                    iIndex = strOutputFields.ToLower().IndexOf(" as ");
                    //sql语句是属性化的语句
                    bIsItemGoup = false;
                    //字段别名
                    strFieldName = "";
                    // A single aliased output field turns the query into a parenthesised scalar
                    // subquery named by that alias; a field list or an unaliased field leaves a
                    // plain query.
                    if (iIndex >= 0 && strOutputFields.Trim().IndexOf(",") < 0)
                    {
                        bIsItemGoup = true;
                        //取自：sql 关键字之后的字符串(也就是规则关系中的别名)
                        strFieldName = strOutputFields.Substring(iIndex + 4);
                    }
                    strReturnXML = string.Empty;
                    //无数据返回空
                    if (Convert.DBNull == oRelate["fchrWhere"])
                    {
                        // Builds select <fields> from <table> where <key field> ='<value>', adding
                        // the relate row's fchrWhere with "and" when it is present. Example:
                        // fields fchrItemID, table Item, key fchrItemCode and value A01 give
                        // select fchrItemID from Item where fchrItemCode ='A01'.
                        strReturnXML = "select " + oRelate["fchrOutputFields"].ToString() + " from " + oRelate["fchrTableName"].ToString() + " where " 
                            + oRelate["fchrTableField"].ToString() + " ='" + SqlEscape(sCondi) + "'";
                    }
                    else
                    {
                        strReturnXML = "select " + oRelate["fchrOutputFields"].ToString() + " from " + oRelate["fchrTableName"].ToString() + " where " 
                            + oRelate["fchrTableField"].ToString() + " ='" + SqlEscape(sCondi) + "' and " + oRelate["fchrWhere"].ToString();
                    }


                    //添加主表过滤条件
                    if (!string.IsNullOrEmpty(ParentCondition))
                    {
                        // Strips the "Item." and "item." prefixes from ParentCondition, so its
                        // columns are unqualified and resolve against the table in the FROM
                        // clause.
                        string condition = ParentCondition.Replace("Item.", "");
                        condition = condition.Replace("item.", "");
                        strReturnXML += " and " + condition;
                    }
                    //返回值轨迹sql拆分拼接
                    return (bIsItemGoup ? "(" : "") + strReturnXML + (bIsItemGoup ? ") as " + strFieldName : "");
                case 2:
                    // Date type: casts the text to datetime and renders it as yyyy-mm-dd under the
                    // relate row's output field.
                    return "CONVERT(nvarchar(10),CAST('" + SqlEscape(sCondi) + "' as datetime),120) as " + oRelate["fchrOutputFields"].ToString();
                case 3:
                    // Literal type: the escaped text becomes a quoted constant column.
                    return "'" + SqlEscape(sCondi) + "' as " + oRelate["fchrOutputFields"].ToString();
                default:
                    // Any other type returns null.
                    return null;
            }
        }

        /// <summary>
        /// 将字符串中全角英文转化为半角
        /// </summary>
        /// <param name="s">传入的字符</param>
        /// <returns>半角字符串</returns>
        private string GetBanJiaoResult(string s)
        {
            //将字符窜转为数组
            char[] inputArr = s.ToCharArray();
            //循环初始条码
            for (int i = 0; i < inputArr.Length; i++)
            {
                //将循环取出的char类型的字符给byte数组赋值
                byte[] byteChar = Encoding.Unicode.GetBytes(inputArr, i, 1);
                // In UTF-16 little-endian, a full-width ASCII form has 0xFF as its high byte.
                // Adding 32 to the low byte and zeroing the high byte maps it to the plain
                // character. Example: full-width A, U+FF21, has bytes 21 FF and becomes 41 00,
                // which is 'A'.
                if ((byteChar.Length == 2) && (byteChar[1] == 255))//判断是否为全角
                {
                    byteChar[0] = (byte)(byteChar[0] + 32);	// "+32,将其转为半角的ASC码
                    byteChar[1] = 0;
                    inputArr[i] = Encoding.Unicode.GetChars(byteChar)[0];		// 将数组改变后赋值给原char
                }
            }
            StringBuilder output = new StringBuilder();
            output.Append(inputArr);
            return output.ToString();
        }

        /// <summary>
        /// 转义Sql字符串常量中的单引号
        /// </summary>
        /// <param name="value">原始值</param>
        /// <returns>可放入单引号内的值</returns>
        private static string SqlEscape(string value)
        {
            // Doubles each single quote, so a'b becomes a''b and can sit inside a '...' literal.
            // Null stays null, and string.Format renders it as an empty literal.
            return value == null ? null : value.Replace("'", "''");
        }


        //成员变量	
        private SqlConnection myConn;
        /// <summary>
        /// With the empty default, MyConn returns null until either ConnectString or MyConn is set.
        /// </summary>
        private string m_strConnectString = string.Empty;   //数据源连接字符串
		/// <summary>
		/// The empty default matches neither sale nor promotion template ID, so ParseItemBarCode
		/// applies the non-sale quantity, money and price rules.
		/// </summary>
		private string m_TemplateID = string.Empty;         //模板ID
		/// <summary>
		/// The empty default adds no extra filter to item queries.
		/// </summary>
		private string m_ParentCondition = string.Empty;          //单据主表Condition
	}
}

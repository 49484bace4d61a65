/*
 * Implements a group of HandleEvent handlers for the retail front end: receipt and bank POS
 * printing driven by attributes of an XML configuration element, free-field checks for a scanned
 * item, closing a main or detail form and pruning grid rows, plus helpers that put control or grid
 * values into arithmetic expressions and evaluate operators and comparisons. Most handlers take
 * the configuration element and the source control, then work on state shared across the class:
 * srcForm, the grid InitFormClass.DGrid whose DataSource is a DataSet, and the main form. Most
 * print handlers read the first row of the grid's tables, query the database through SqlAccess
 * with values passed through EscapeSqlText, and hand a template name and parameters to
 * PrintReceipt.Print. Errors are mostly logged with Logger and shown with RetailMessageBox, while
 * the reflection-based print calls swallow them silently.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.RetailPrint;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    public partial class HandleEvent
    {
        /// <summary>
        /// Rewrites an expression by replacing each control name with that control's current value
        /// in parentheses. It scans character by character; an operator, a parenthesis or the last
        /// character ends a token that started at flag. Tokens that contain other characters, are
        /// empty, or pass Tools.IsNumeric stay as they are; any other token is looked up as a
        /// control in srcForm, and a missing control makes the whole result an empty string.
        /// Example: with control qty holding 2 and control price empty, "qty*price" becomes
        /// "(2)*(0)".
        /// </summary>
        private string CtrlNameToValue(string Expression)
        {
            // exp is the copy being rewritten while Expression stays unchanged, so scan positions
            // keep referring to the original text even after replacements change exp's length.
            string exp = Expression;
            int i = 0;
            // flag is the start of the current token and isContinue is true while inside one; flag
            // only moves at the first non-delimiter character after a delimiter.
            int flag = 0;
            bool isContinue = true;
            char chrTemp = ' ';
            while (i != Expression.Length)
            {
                chrTemp = Expression[i];
                // The end-of-text test lets the last token be taken even when no operator follows
                // it.
                if (chrTemp == '+' || chrTemp == '-' || chrTemp == '*' || chrTemp == '/' || chrTemp == ')' || chrTemp == '(' || (Expression.Length == i + 1))
                {
                    string strTemp;
                    // At the last character the token includes position i; otherwise position i is
                    // the delimiter and is excluded.
                    if (Expression.Length == i + 1)
                    {
                        strTemp = Expression.Substring(flag, i - flag + 1);
                    }
                    else
                    {
                        strTemp = Expression.Substring(flag, i - flag);
                    }
                    // Only tokens made entirely of letters and digits are treated as names;
                    // char.IsLetter also accepts non-Latin letters.
                    bool isVarible = true;
                    for (int j = 0; j < strTemp.Length; j++)
                    {
                        if (!char.IsLetter(strTemp[j]) && !char.IsDigit(strTemp[j]))
                        {
                            isVarible = false;
                            break;
                        }
                    }
                    isContinue = false;
                    // Tokens holding a delimiter or other symbol are skipped; this covers two
                    // delimiters in a row, e.g. in "a*(b)" the '(' yields the token "a*" because
                    // flag has not moved since 0.
                    if (!isVarible || strTemp == "")
                    {
                        i++;
                        continue;
                    }
                    if (UFIDA.Retail.Common.Tools.IsNumeric(strTemp))
                    {
                        i++;
                        continue;
                    }
                    // An unknown name aborts the whole substitution with an empty string rather
                    // than returning a partly substituted expression.
                    Control control = FindControl(strTemp, srcForm);
                    if (control == null)
                    {
                        return "";
                    }
                    // Read through reflection as a property named ControlValue, so any control
                    // type exposing that property can be used.
                    string strTemp1 = control.GetType().InvokeMember("ControlValue", System.Reflection.BindingFlags.GetProperty, null, control, null).ToString();
                    // An empty value counts as zero so the expression still has an operand in that
                    // place.
                    if (strTemp1 == "")
                    {
                        strTemp1 = "0";
                    }
                    // String.Replace substitutes every occurrence of the token text in exp; the
                    // parentheses keep a negative value a single operand, e.g. a-b with b = -3
                    // becomes (a's value)-(-3).
                    exp = exp.Replace(strTemp, "(" + strTemp1 + ")");
                    i++;
                    continue;
                }
                else
                {
                    // First character after a delimiter: record where the new token begins.
                    if (!isContinue)
                    {
                        flag = i;
                        isContinue = true;
                    }
                }
                i++;
            }
            return exp;
        }

        /// <summary>
        /// Same scan as CtrlNameToValue, but each name is a column of the detail table behind
        /// InitFormClass.DGrid and is replaced by that column's value in the row at the grid's
        /// CurrentRowIndex, with no added parentheses. A name that is not a column makes the result
        /// an empty string. Example: with the current row holding 3 in column a and 5 in column b,
        /// "a*b" becomes "3*5".
        /// </summary>
        private string ColNameToValue(string Expression)
        {
            //表达式
            string exp = Expression;     //定义表达式
            //当前扫描位置
            int i = 0;
            //当前变量的起始位置
            int flag = 0;
            //标识当前扫描是否为数字或变量
            bool isContinue = true;
            //当前所扫描指针处的字符
            char chrTemp = ' ';
            //数据集
            DataSet ds = (DataSet)InitFormClass.DGrid.DataSource;
            //数据表
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
            while (i != Expression.Length)
            {
                chrTemp = Expression[i];
                if (chrTemp == '+' || chrTemp == '-' || chrTemp == '*' || chrTemp == '/' || chrTemp == ')' || chrTemp == '(' || (Expression.Length == i + 1))
                {
                    string strTemp;
                    if (Expression.Length == i + 1)  //扫描到最后一位
                    {
                        strTemp = Expression.Substring(flag, i - flag + 1);
                    }
                    else
                    {
                        strTemp = Expression.Substring(flag, i - flag);
                    }
                    bool isVarible = true; //扫描的是否为变量
                    for (int j = 0; j < strTemp.Length; j++)
                    {
                        if (!char.IsLetter(strTemp[j]) && !char.IsDigit(strTemp[j]))
                        {
                            isVarible = false;
                            break;
                        }
                    }
                    isContinue = false;
                    // Tokens with a delimiter inside, such as "a*" after two delimiters in a row,
                    // or an empty token are skipped.
                    if (!isVarible || strTemp == "")
                    {
                        i++;
                        continue;
                    }
                    if (UFIDA.Retail.Common.Tools.IsNumeric(strTemp))
                    {
                        i++;
                        continue;
                    }
                    if (!dt.Columns.Contains(strTemp))
                    {
                        return "";
                    }
                    // CurrentRowIndex is applied directly to dt.Rows; a DBNull value turns into an
                    // empty string here and then into 0 below.
                    string strTemp1 = dt.Rows[InitFormClass.DGrid.CurrentRowIndex][strTemp].ToString();
                    if (strTemp1 == "")
                    {
                        strTemp1 = "0";
                    }
                    // No parentheses are added here, so a negative value is inserted as bare text.
                    exp = exp.Replace(strTemp, strTemp1);
                    i++;
                    continue;
                }
                else
                {
                    if (!isContinue)
                    {
                        flag = i;
                        isContinue = true;
                    }
                }
                i++;
            }
            return exp;
        }
        /// <summary>
        /// 判断变量的运算级别
        /// </summary>
        /// <param name="op1">当前扫描的变量</param>
        /// <param name="op2">栈顶的变量</param>
        /// <returns>1表示当前变量级别低</returns>
        public int IsBig(char op1, char op2)
        {
            string szPriority = "(*/+-) ";
            if ((op1 == '+' && op2 == '-') || (op1 == '-' && op2 == '+'))
            {
                return 0;
            }
            if ((op1 == '*' && op2 == '/') || (op1 == '/' && op2 == '*'))
            {
                return 0;
            }
            if (szPriority.IndexOf(op1) < szPriority.IndexOf(op2))
            {
                return 1;
            }
            else if (szPriority.IndexOf(op1) > szPriority.IndexOf(op2))
            {
                return 0;
            }
            return 0;
        }

        /// <summary>
        /// Returns 1 when the comparison named by op holds between src and target and -1 when it
        /// does not; both "!=" and "&lt;&gt;" test inequality. Operator text not listed reaches
        /// default and returns 1, so it counts as satisfied. Example: Judge(2, 3, "&gt;") breaks
        /// out of the switch and returns -1, while Judge(3, 3, "&gt;=") returns 1. The "=" case
        /// compares the doubles exactly.
        /// </summary>
        private int Judge(double src, double target, string op)
        {
            switch (op)
            {
                case ">":
                    if (src > target) return 1; break;
                case ">=":
                    if (src >= target) return 1; break;
                case "=":
                    if (src == target) return 1; break;
                case "<":
                    if (src < target) return 1; break;
                case "<=":
                    if (src <= target) return 1; break;
                case "!=":
                    if (src != target) return 1; break;
                case "<>":
                    if (src != target) return 1; break;

                default:
                    return 1;
            }
            return -1;
        }

        /// <summary>
        /// Applies one arithmetic operator to two doubles; an unrecognised character yields 0.
        /// Division follows floating-point rules, so dividing by zero gives Infinity or NaN instead
        /// of throwing.
        /// </summary>
        private double Calculate(double src, double target, char op)
        {
            switch (op)
            {
                case '+':
                    return src + target;
                case '-':
                    return src - target;
                case '*':
                    return src * target;
                case '/':
                    return src / target;
                default:
                    return 0;
            }
        }

        public void Print(XmlElement no, Control src)
        {
            try
            {
                // Calls a public parameterless Print method on srcForm through reflection; any
                // failure, including a form type without such a method, is swallowed so the click
                // does nothing.
                if (srcForm != null)
                    srcForm.GetType().InvokeMember("Print", System.Reflection.BindingFlags.InvokeMethod, null, srcForm, null);
            }
            catch
            {
            }
        }

        public void PrintAll(XmlElement no, Control src)
        {
            try
            {
                // Same reflection call as Print, but for a PrintAll method on srcForm; errors are
                // ignored.
                if (srcForm != null)
                    srcForm.GetType().InvokeMember("PrintAll", System.Reflection.BindingFlags.InvokeMethod, null, srcForm, null);
            }
            catch
            {
            }
        }
        /// <summary>
        /// 银行POS小票补打
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void PrintBankPos(XmlElement no, Control src)
        {
            // The first detail row supplies the document ID through the column named by the
            // PrimaryKey attribute. GatheringVouchBankPosDetail maps that ID to a voucher code,
            // and BankPos.Print receives the code with the store and employee codes from the
            // system parameters.
            try
            {
                ExUltraGrid grid = InitFormClass.DGrid;//零售收款单据所在grid
                DataSet ds = (DataSet)grid.DataSource;
                DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
                // With no detail rows there is no key to look up, so the handler warns and stops
                // before any query.
                if (dt.Rows.Count<=0)
                {
                    RetailMessageBox.ShowWarning(InitFormClass.MainForm, UFIDA_Retail_Components.RES_STR_INFO_0033);
                    return;
                }
                DataRow row = dt.Rows[0];
                // A missing PrimaryKey attribute throws NullReferenceException here, which the
                // catch below logs and shows.
                string primaryKey=no.Attributes["PrimaryKey"].Value;
                string retailVouchId=Tools.GetStringColumnValue(row[primaryKey]);
                // EscapeSqlText doubles single quotes so the ID stays inside the quoted literal of
                // this statement.
                string sqlVouchCode = string.Format("SELECT fchrVoucherCode FROM GatheringVouchBankPosDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{0}'", EscapeSqlText(retailVouchId));
                object oFchrVoucherCode = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sqlVouchCode);
                // A null result is treated as no bank POS record for this document and only
                // produces a warning.
                if (oFchrVoucherCode==null)
                {
                    RetailMessageBox.ShowWarning(InitFormClass.MainForm, UFIDA_Retail_Components.RES_STR_INFO_0034);
                    return;
                }

                string sStoreCode=Tools.GetStringSysPara("StoreCode");
                string sEmployeeCode = Tools.GetStringSysPara("EmployeeCode");
                string sErrMsg;
                // Problems reported through sErrMsg are shown as information; exceptions go to the
                // catch below instead.
                BankPos.Print(sStoreCode, sEmployeeCode, oFchrVoucherCode.ToString(), out sErrMsg);
                if (!string.IsNullOrEmpty(sErrMsg))
                {
                     RetailMessageBox.ShowInformation(sErrMsg);
                }
                
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// 联机打印小票方法
        /// 由于在零售收款单保存时联机打印小票，导致收款单保存速度偏慢
        /// 因此将小票打印内容的参数直接传递到联机打印方法入口
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void OnlinePrintPosV2(XmlElement no,Control src)
        {
            try
            {
                // The DataSet behind the grid goes straight to OnlinePrintPos; this catch also
                // receives an XML parse failure from there, since that method loads its
                // XmlDocument outside its own try.
                ExUltraGrid grid = InitFormClass.DGrid;//零售收款单据所在grid
                DataSet ds = (DataSet)grid.DataSource;
                OnlinePrintPos(no, ds);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// 联机打印小票方法
        /// </summary>
        /// <param name="no">印签打印配置节点</param>
        /// <param name="dsDetail">单据表头、表体数据</param>
        public void OnlinePrintPos(XmlElement no, DataSet dsDetail)
        {
            // A printer name must be set in PosPrintName; without one the method warns and returns
            // before reading any data.
            if (Tools.GetStringSysPara("PosPrintName") == string.Empty)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0035);
                return;
            }
            // The element is copied into a standalone XmlDocument and the template attributes are
            // read from its root.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(no.OuterXml);
            try
            {

                // DataTableCollection returns null for a missing table name, which the check below
                // turns into a warning.
                DataTable dt = dsDetail.Tables["DTMain"];  //单据表头
                DataTable dtRetailVouch = null;  //单据表体
                if (dsDetail.Tables.Contains("DTDetail"))
                {//存在表体
                    dtRetailVouch = dsDetail.Tables["DTDetail"];
                }
                // Both the header table DTMain and the body table DTDetail must exist and each
                // must have at least one row.
                if (dt == null || dt.Rows.Count <= 0 || dtRetailVouch == null || dtRetailVouch.Rows.Count <= 0)
                {
                    RetailMessageBox.ShowWarning(InitFormClass.MainForm, UFIDA_Retail_Components.RES_STR_INFO_0033);
                    return;
                }

                Hashtable htParams = new Hashtable();

                // Every header column becomes a parameter keyed by its column name with the value
                // from the first header row; Hashtable.Add throws on a duplicate key, so a header
                // column named VouchDetail would make the next Add fail into the catch.
                foreach (DataColumn column in dt.Columns)
                {
                    htParams.Add(column.ColumnName, dt.Rows[0][column.ColumnName]);
                }
                // The whole body table is passed as a single parameter value rather than row by
                // row.
                htParams.Add(@"VouchDetail", dtRetailVouch);

                // Only PosPrintTemplateName selects the template here; a missing attribute of
                // either name throws NullReferenceException, caught below.
                string printTemplate = doc.DocumentElement.Attributes["PosPrintTemplateName"].Value;
                string commonPrintTemplate = doc.DocumentElement.Attributes["CommonPrintTemplateName"].Value;
                PrintReceipt.Print(printTemplate, htParams);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(ex.Message);
            }
        }
        /// <summary>
        /// 打印小票
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void PrintPosV2(XmlElement no, Control src)
        {
            // Resolves a template name and key values from the configuration element, optional SQL
            // checks and system parameters, then prints through PrintReceipt.Print with a
            // parameter Hashtable. Attributes are read both from this copy's root and from no
            // itself, which carry the same attributes.
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(no.OuterXml);
            try
            {
                ExUltraGrid grid = InitFormClass.DGrid;//零售收款单据所在grid
                DataSet ds = (DataSet)grid.DataSource;
                DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
                // With no detail rows the header table DTMain is used instead; only when both are
                // empty does the handler warn and stop.
                if (dt.Rows.Count <= 0)
                {
                    dt = ds.Tables["DTMain"];
                    if (dt.Rows.Count <= 0)
                    {
                        RetailMessageBox.ShowWarning(InitFormClass.MainForm, UFIDA_Retail_Components.RES_STR_INFO_0033);
                        return;
                    }

                }
                DataRow row = dt.Rows[0];
                // These three attributes are required; a missing one throws NullReferenceException
                // into the outer catch, which logs and shows it.
                string posPrintTempName = doc.DocumentElement.Attributes["PosPrintTemplateName"].Value;
                string commonPrintTempName = doc.DocumentElement.Attributes["CommonPrintTemplateName"].Value;
                string sName = doc.DocumentElement.Attributes["PrimaryKey"].Value;

                // Key 0 is the key sent to the template; key 1 stays empty unless
                // ChangePrimaryKeySQL replaces key 0, in which case key 1 keeps the original.
                string sPrimaryKeyValue0 = string.Empty;
                string sPrimaryKeyValue1 = string.Empty;
                string sRetailDetailCount = string.Empty;
                string sWhereCondition = string.Empty;
                bool bIsOweReceipt = false;

                // Everything in this inner block is optional configuration; any exception here is
                // swallowed and printing continues with the values set so far, skipping the
                // remaining steps of the block.
                try
                {
                    if (no.Attributes["DoWhereCondition"] != null)
                    {
                        // DoWhereCondition names either a system parameter or, failing that, a
                        // control found by name; the control is cast to ExCheckBox, so another
                        // control type throws and the inner catch skips the rest of the block.
                        string sIsReprintName = no.Attributes["DoWhereCondition"].Value;
                        //1.变量名。直接到参数表中取值。
                        bool bIsNotReprint = false;
                        if (SysPara.Contains(sIsReprintName))
                        {
                            bIsNotReprint = !SysPara.GetBoolean(sIsReprintName);
                        }
                        else//2.不是变量名。根据控件的fchrName获取控件。
                        {
                            Control temp = FindControl(sIsReprintName);
                            if (temp != null)
                            {
                                bIsNotReprint = !Tools.GetBoolColumnValue((temp as ExCheckBox).ControlValue);
                            }
                        }

                        //是补打（条件是在零售收款单据选项配置中，未选中“第一次开票自动打印”）
                        if (bIsNotReprint && no.Attributes["WhereCondition"] != null)
                        {
                            // WhereCondition is applied only when the referenced flag is false;
                            // when it is true or neither a parameter nor a control is found,
                            // sWhereCondition stays empty.
                            sWhereCondition = no.Attributes["WhereCondition"].Value;
                        }
                    }

                    // The attribute is spelled PrimaryKeyVaule; when present its fixed value
                    // replaces the key read from the first row.
                    if (doc.DocumentElement.Attributes["PrimaryKeyVaule"] == null)
                    {
                        sPrimaryKeyValue0 = Tools.GetStringColumnValue(row[sName]);
                    }
                    else
                    {
                        sPrimaryKeyValue0 = doc.DocumentElement.Attributes["PrimaryKeyVaule"].Value;
                    }
                    // CheckSQL runs only together with Negative; @PrimaryKey is replaced textually
                    // with the escaped key, so the configured SQL must put its own quotes around
                    // it. A scalar result whose text is exactly "0" shows one of two messages,
                    // chosen by Negative being "1" or anything else, and ends the handler without
                    // printing.
                    if (no.Attributes["CheckSQL"] != null && no.Attributes["Negative"] != null)
                    {
                        //Negative=1时SQL正常执行0时，弹出提醒
                        string sNegative = no.Attributes["Negative"].Value;
                        string sNumSql = no.Attributes["CheckSQL"].Value.Replace("@PrimaryKey", EscapeSqlText(sPrimaryKeyValue0));

                        object oValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sNumSql);
                        if (oValue!=null && oValue.ToString() == "0")
                        {
                            if (sNegative == "1")
                            {
                                RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0036);
                            }
                            else
                            {
                                RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0037);
                            }

                            return; //打印限制,return 
                        }
                    }


                    // OweSQL returning text "2" switches both templates to the owe variants and
                    // sets bIsOweReceipt; any other or null result leaves them as they are. If an
                    // Owe template attribute is missing, the throw happens before bIsOweReceipt is
                    // set and the rest of the block is skipped.
                    if (no.Attributes["OweSQL"] != null)
                    {
                        string sCount = no.Attributes["OweSQL"].Value.Replace("@PrimaryKey", EscapeSqlText(sPrimaryKeyValue0));
                        object oCount = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sCount);
                        if (oCount != null)
                        {
                            sRetailDetailCount = oCount.ToString();
                            if (sRetailDetailCount == "2")
                            {
                                //欠货开票
                                posPrintTempName = doc.DocumentElement.Attributes["OwePosPrintTemplateName"].Value;
                                commonPrintTempName = doc.DocumentElement.Attributes["OweCommonPrintTemplateName"].Value;
                                bIsOweReceipt = true;
                            }
                        }
                    }

                    // Skipped for owe receipts. A non-null result becomes the key sent to the
                    // template and the original key moves to SecondPrimaryKey; e.g. key A mapped
                    // to B sends PrimaryKey B and SecondPrimaryKey A.
                    if (no.Attributes["ChangePrimaryKeySQL"] != null && !bIsOweReceipt)
                    {
                        //把表的主键改为新的主键
                        string sOldPrimaryKeyValueSql = no.Attributes["ChangePrimaryKeySQL"].Value.Replace("@PrimaryKey", EscapeSqlText(sPrimaryKeyValue0));
                        object oChangeValue = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sOldPrimaryKeyValueSql);
                        if (oChangeValue != null)
                        {
                            sPrimaryKeyValue1 = sPrimaryKeyValue0;
                            sPrimaryKeyValue0 = oChangeValue.ToString();
                        }

                    }

                    // For this one template pair the key comes from the fchrCheckSetoutID label on
                    // the main form, overriding any key found above; a missing label throws and is
                    // swallowed.
                    if (posPrintTempName == "LSDCheckSetoutDetail" && commonPrintTempName == "LSDCheckSetoutDetail_C")
                    {
                        sPrimaryKeyValue0 = (HandleEventHelper.FindControl("fchrCheckSetoutID", InitFormClass.MainForm) as ExLabel).ControlValue;
                    }

                    //尝试获取门店充值小票模板
                    if (no.Attributes["PosPrintRechargeTemplateName"] != null
                        && no.Attributes["CommonPrintRechargeTemplateName"] != null)
                    {
                        // The recharge query uses the key as it stands after the steps above, so a
                        // key replaced by ChangePrimaryKeySQL or by the label is the one checked.
                        // ISNULL makes a NULL flag read as false, and a null scalar result is
                        // treated like false.
                        string sqlIsRecharge = string.Format(@"SELECT CAST(ISNULL(fbitRecharge,0) AS BIT) AS fbitRecharge FROM dbo.RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID = '{0}'", EscapeSqlText(sPrimaryKeyValue0));
                        object oIsRecharge = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sqlIsRecharge);
						if (oIsRecharge != null && Convert.ToBoolean(oIsRecharge))
						{
                            posPrintTempName = no.Attributes["PosPrintRechargeTemplateName"].Value;
                            commonPrintTempName = no.Attributes["CommonPrintRechargeTemplateName"].Value;
                        }
                    }
                }
                catch
                {

                }

                // PrinterType "0" picks the POS template and "1" the common template; any other
                // value leaves the name empty and Print is still called with it.
                string sPinterType = Tools.GetStringSysPara("PrinterType");
                string sTemplateName = string.Empty;
                switch (sPinterType)
                {
                    //小票打印
                    case "0":
                        sTemplateName = posPrintTempName;
                        break;
                    //自定义模版打印
                    case "1":
                        sTemplateName = commonPrintTempName;
                        break;
                    default:
                        break;
                }

                // Every key is always added, so WhereCondition and SecondPrimaryKey go through as
                // empty strings when not set.
                Hashtable htParams = new Hashtable();
                htParams.Add(@"PrimaryKey", sPrimaryKeyValue0);
                htParams.Add(@"WhereCondition", sWhereCondition);
                htParams.Add(@"SecondPrimaryKey", sPrimaryKeyValue1);
                htParams.Add(@"SpecialPrinter", "");//由 Framework 读取
                htParams.Add(@"SpecialTemplate", "");//由 Framework 读取
                PrintReceipt.Print(sTemplateName, htParams);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                RetailMessageBox.ShowError(ex.Message);
            }

        }

        /// <summary>
        /// Prints a receipt for the first detail row's fchrretailvouchid with a fixed template
        /// chosen by GetReceiveMethod and PrinterType. Receive method 1 selects an
        /// LSDPrintReceiptWithoutPayment template and 2 an LSDPrintReceipt template, with the _C
        /// suffix when PrinterType is "1". Any other receive method leaves templateName empty and
        /// skips the PosPrintName check, yet still reaches PrintReceipt.Print. Errors are only
        /// logged, not shown.
        /// </summary>
        public void PrintPos(XmlElement no, Control src)
        {
            string sPrimaryKeyValue = "";//取关键字
            bool isNegative = false;//false/收款；true/支出
            ExUltraGrid grid = null;
            DataRow row = null;
            string templateName = "";
            string sPinterType = "";
            try
            {
                grid = InitFormClass.DGrid;
                DataSet ds = (DataSet)grid.DataSource;
                DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
                // An empty detail table ends the handler silently, unlike PrintPosV2, which warns.
                if (dt.Rows.Count <= 0)
                {
                    return;
                }
                row = dt.Rows[0];
                sPrimaryKeyValue = Tools.GetStringColumnValue(row["fchrretailvouchid"]);
                int iReceiveType = GetReceiveMethod();
                sPinterType = Tools.GetStringSysPara("PrinterType");
                switch (iReceiveType)
                {
                    case 1:
                        if (sPinterType == "1")
                        {
                            if (isNegative)
                            {
                                templateName = "LSDBackPrintReceiptWithoutPayment_C";
                            }
                            else
                            {
                                templateName = "LSDPrintReceiptWithoutPayment_C";
                            }
                        }
                        else
                        {
                            if (isNegative)
                            {
                                templateName = "LSDBackPrintReceiptWithoutPayment";
                            }
                            else
                            {
                                templateName = "LSDPrintReceiptWithoutPayment";
                            }
                        }
                        // The printer name is checked after the template is chosen, so a missing
                        // POS printer warns and returns before printing.
                        if (Tools.GetStringSysPara("PosPrintName") == "")
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0035);
                            return;
                        }
                        break;
                    case 2:
                        if (sPinterType == "1")
                        {
                            if (isNegative)
                            {
                                templateName = "LSDBackPrintReceipt_C";
                            }
                            else
                            {
                                templateName = "LSDPrintReceipt_C";
                            }
                        }
                        else
                        {
                            if (isNegative)
                            {
                                templateName = "LSDBackPrintReceipt";
                            }
                            else
                            {
                                templateName = "LSDPrintReceipt";
                            }
                        }
                        if (Tools.GetStringSysPara("PosPrintName") == "")
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0035);
                            return;
                        }
                        break;
                }
                // This overload of PrintReceipt.Print takes the key string directly instead of a
                // parameter Hashtable.
                PrintReceipt.Print(templateName, sPrimaryKeyValue);
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
            }
        }
        public void PrintPreview(XmlElement no, Control src)
        {
            try
            {
                // Reflection call to a PrintPreview method on srcForm; every exception is ignored.
                if (srcForm != null)
                    srcForm.GetType().InvokeMember("PrintPreview", System.Reflection.BindingFlags.InvokeMethod, null, srcForm, null);
            }
            catch (Exception)
            {
            }
        }

        public void PrintSetup(XmlElement no, Control src)
        {
            try
            {
                // Reflection call to a PrintSetup method on srcForm; errors are ignored.
                if (srcForm != null)
                    srcForm.GetType().InvokeMember("PrintSetup", System.Reflection.BindingFlags.InvokeMethod, null, srcForm, null);
            }
            catch
            {
            }
        }
        /// <summary>
        /// The item ID comes from the control named by ItemIDControl; for each flag fbitFree1 to
        /// fbitFree10 set on that item, the control named by the matching FreeNControl attribute is
        /// read. The first empty one sets the quantity control to "0" and ends the handler.
        /// Otherwise the event XML in args is reduced to four nodes and stored in SequeData of the
        /// button NAME381.
        /// </summary>
        public void CheckScanCodeQuantity(XmlElement el, Control src)
        {
            string sItemIDControl = el.GetAttribute("ItemIDControl");
            string sItemIDControlType = el.GetAttribute("ItemIDControlType");

            string sItemid = "";
            string sFreeControl = "";
            string sFreeControlType = "";
            string sFree = "";
            string sflotQuantityControl = el.GetAttribute("flotQuantityControl");
            string sflotQuantityType = el.GetAttribute("flotQuantityType");
            string sflotQuantityBackType = el.GetAttribute("flotQuantityBackType");
            string sValue = "";
            string sTempFreeField = "";
            string sSql = "";
            bool isFree = false;
            Control tempControl = null;
            System.Data.IDataReader dr = null;



            tempControl = FindControl(sItemIDControl, srcForm);
            sItemid = HandleEventHelper.GetControlValues(tempControl, sItemIDControlType);

            // An empty item ID skips the database check and goes straight to the XML step.
            if (sItemid != "")
            {
                sSql = string.Format("SELECT fbitFree1, fbitFree2 , fbitFree3, fbitFree4, fbitFree5, fbitFree6, fbitFree7, fbitFree8, fbitFree9, fbitFree10 "
                                   + " from item Where  fchrItemID='{0}'", EscapeSqlText(sItemid));
                // A separate connection is built from the SysConn parameter for the reader; the
                // reader is closed in the finally block, and a SqlException is swallowed so the
                // XML step still runs.
                SqlConnection conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                try
                {
                    dr = SqlAccess.ExecuteReader(conn, System.Data.CommandType.Text, sSql);
                    if (dr.Read())
                    {
                        // Flags are checked in order 1 to 10 and only the first flagged field with
                        // an empty control matters; e.g. if fbitFree2 is set and the Free2Control
                        // control is empty, the quantity becomes "0" and the handler returns.
                        for (int i = 1; i <= 10; i++)
                        {
                            sTempFreeField = string.Format("fbitFree{0}", i.ToString());
                            isFree = Tools.GetBoolColumnValue(dr[sTempFreeField]);
                            if (isFree)
                            {
                                sFreeControl = el.GetAttribute(string.Format("Free{0}Control", i.ToString()));
                                sFreeControlType = el.GetAttribute(string.Format("Free{0}ControlType", i.ToString()));
                                tempControl = FindControl(sFreeControl, srcForm);
                                sFree = HandleEventHelper.GetControlValues(tempControl, sFreeControlType);
                                //如果必录项为空,则不写入数量
                                if (sFree == "")
                                {
                                    // The target is built as the quantity control name, a dot and
                                    // the type from the flotQuantity attributes.
                                    sValue = string.Format("{0}.{1}", sflotQuantityControl, sflotQuantityType);
                                    AssignValueToDest(sValue, "0", "字符串");
                                    // Returning here also skips the SequeData update below; the
                                    // finally block still closes the reader.
                                    return;
                                }
                            }
                        }
                    }
                }
                catch (SqlException) { }
                finally
                {
                    if (dr != null && !dr.IsClosed) { dr.Close(); }
                }
            }

            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(args.Xml);
                XmlNode node1 = doc.SelectSingleNode("Root/fchrID");
                XmlNode node2 = doc.SelectSingleNode("Root/fchrReceiptID");
                XmlNode node3 = doc.SelectSingleNode("Root/fchrReceiptDetailID");
                XmlNode node4 = doc.SelectSingleNode("Root/fchrSN");
                CommandButton btnTemp = FindControl("NAME381", srcForm) as CommandButton;
                // Only when fchrSN exists is the XML rebuilt with the four nodes in a fixed order;
                // if any of the other three nodes or the button is missing, the null access throws
                // and the catch logs it, leaving SequeData unchanged. Without fchrSN the button
                // gets an empty Root.
                if (node4 != null)
                {
                    string xmlNew = string.Format("<Root>{0}{1}{2}{3}</Root>", node1.OuterXml, node2.OuterXml, node3.OuterXml, node4.OuterXml); //重写
                    btnTemp.SequeData = xmlNew;
                }
                else
                {
                    btnTemp.SequeData = "<Root />"; ;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(Tools.GetExceptionMesssage(ex));
            }
        }

        /// <summary>
        /// Closes the current form, finishing the detail line when the detail form is on the last
        /// grid row, then removes blank rows from the list or main grid. The question is asked only
        /// for frmMain with HasChanged, and answering No cancels the whole close.
        /// </summary>
        public void TempSaveClick(System.Xml.XmlElement el, System.Windows.Forms.Control src)
        {
            bool isEmptyRow = false;

            if (srcForm is frmMain)
            {
                IEditForm editform = srcForm as IEditForm;
                if (editform.HasChanged)
                {
                    string title = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0038, editform.Text);
                    DialogResult result = RetailMessageBox.ShowQuestion(title);
                    if (result == DialogResult.No)
                    {
                        return;
                    }
                }
                (srcForm as frmMain).IsClosing = true;
            }

            // This branch runs only for a frmDetail whose title equals the RES_STR_INFO_0215
            // resource text.
            if (srcForm is frmDetail && srcForm.Text == UFIDA_Retail_Components.RES_STR_INFO_0215)
            {
                DataSet ds1 = (DataSet)InitFormClass.DGrid.DataSource;
                DataTable dt = ds1.Tables[ApplicationConstraints.DetailTableName];
                int index = InitFormClass.DGrid.CurrentRowIndex;
                // The text box found by the name given here must hold a value; an empty one blocks
                // the close with a warning, while a missing control does not.
                ExTextBox retailAccountID = HandleEventHelper.FindControl("存货id", srcForm) as ExTextBox;
                if (retailAccountID != null && retailAccountID.ControlValue.Length == 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0394);
                    return;
                }
                // Runs only when the current row is the last one: with 5 rows and CurrentRowIndex
                // 4, 5 - 4 = 1.
                if (dt.Rows.Count - index == 1)
                {
                    // Order matters: FinishClick, then DialogResult Cancel, then FillFchrItemCDef,
                    // then the fbitFree check, all before the form closes.
                    FinishClick(el, src);
                    srcForm.DialogResult = DialogResult.Cancel;

                    FillFchrItemCDef(dt);
                    if (dt.Columns.Contains("fbitFree"))
                    {
                        // The row at the saved index is removed when its fbitFree value is true.
                        DataRow dr = dt.Rows[index];
                        if (Tools.GetBoolColumnValue(dr["fbitFree"]))
                        {
                            dt.Rows.Remove(dr);
                        }
                    }
                }
            }
            // The form closes on every path that reaches here, including detail forms that are not
            // on the last row.
            srcForm.Close();

            Type t = InitFormClass.MainForm.GetType();
            string name = t.Name;
            // The main form's type name decides which grid is cleaned: for frmList the list's
            // paged grid, otherwise DGrid through FilterEmptyRows.
            if (name == "frmList")
            {
                ExUltraGrid grid = (InitFormClass.ListGrid as ExPageGrid).DataGrid;
                DataSet ds = grid.DataSource as DataSet;
                if (ds != null)
                {
                    DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
                    // Walks backwards so removing a row does not shift rows still to be checked;
                    // isEmptyRow becomes true as soon as a column is non-null, so only rows whose
                    // every column is null are removed.
                    for (int i = dt.Rows.Count - 1; i >= 0; i--)
                    {
                        DataRow dr = dt.Rows[i];
                        isEmptyRow = false;
                        for (int j = 0; j < dt.Columns.Count; j++)
                        {
                            if (!dr.IsNull(j))
                            {
                                isEmptyRow = true;
                                break;
                            }
                        }
                        if (!isEmptyRow)
                        {
                            dt.Rows.Remove(dr);
                        }
                    }
                }
            }
            else
            {
                ExUltraGrid grid = InitFormClass.DGrid;
                FilterEmptyRows(grid);
            }
        }


        /// <summary>
        /// 收款的时候填充字段fchrItemCDef
        /// </summary>
        /// <param name="dt"></param>
        private void FillFchrItemCDef(DataTable dt)
        {
            try
            {
                // Copies the item's fchrItemCDef1 to fchrItemCDef16 values onto the row at
                // Rows.Count - 2, e.g. index 3 in a 5-row table, only for columns the table has,
                // and only when at least one such column and fchritemid exist. Fewer than two
                // rows, a non-GUID fchritemid (new Guid throws FormatException) or a failed query
                // throw, and the exception is only logged.
                bool isExit = false;
                for (int i = 1; i < 17; i++)
                {
                    if (dt.Columns.Contains("fchrItemCDef" + i.ToString()))
                    {
                        isExit = true;
                    }
                }

                if (isExit && dt.Columns.Contains("fchritemid"))
                {
                    string sql = string.Format("select  fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,fchrItemCDef6,fchrItemCDef7,fchrItemCDef8, " +
                                 " fchrItemCDef9,fchrItemCDef10,fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,fchrItemCDef15,fchrItemCDef16 from item where fchrItemID='{0}'",
                                new Guid(dt.Rows[dt.Rows.Count - 2]["fchritemid"].ToString()));
                    DataTable temp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                    if (temp != null && temp.Rows.Count > 0)
                    {//需要进行处理的地方
                        for (int i = 1; i < 17; i++)
                        {
                            if (dt.Columns.Contains("fchrItemCDef" + i.ToString()))
                            {
                                dt.Rows[dt.Rows.Count - 2]["fchrItemCDef" + i.ToString()] = temp.Rows[0]["fchrItemCDef" + i.ToString()].ToString();
                            }
                        }

                    }

                }

            }
            catch (Exception ex)
            {
                Logger.WriteLine(Tools.GetExceptionMesssage(ex));
            }
        }
        /// <summary>
        /// Closes the form without finishing the current detail line: frmMain asks about unsaved
        /// changes, a detail form tagged "Detail" drops the grid rows from the current one onward,
        /// and blank rows are then removed from the list or main grid as in TempSaveClick.
        /// </summary>
        public void QuitClick(XmlElement el, Control src)
        {
            bool isEmptyRow = false;


            if (srcForm is frmMain)
            {
                IEditForm editform = srcForm as IEditForm;
                if (editform.HasChanged)
                {
                    string title = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0038, editform.Text);
                    DialogResult result = RetailMessageBox.ShowQuestion(title);
                    if (result == DialogResult.No)
                    {
                        return;
                    }
                }
                (srcForm as frmMain).IsClosing = true;
            }

            // Unlike TempSaveClick, this branch also requires the form's Tag to be "Detail".
            if (srcForm is frmDetail && srcForm.Text == UFIDA_Retail_Components.RES_STR_INFO_0215 && srcForm.Tag!=null && srcForm.Tag.ToString()=="Detail")
            {
                DataSet ds1 = (DataSet)InitFormClass.DGrid.DataSource;
                DataTable dt = ds1.Tables[ApplicationConstraints.DetailTableName];
                // CurrentRowIndex -1 means there is no current row, and then no rows are removed.
                if (InitFormClass.DGrid.CurrentRowIndex != -1)
                {
                    int index = InitFormClass.DGrid.CurrentRowIndex;
                    // Each row in Deleted state raises the start index by one; e.g. 6 rows,
                    // current index 3 and one deleted row give index 4, so rows 5 and 4 are
                    // removed.
                    foreach (DataRow row in dt.Rows)
                    {
                        if (row.RowState == DataRowState.Deleted)
                        {
                            index++;
                        }
                    }
                    // Removing from the end keeps the lower indexes valid while the loop runs.
                    for (int i = dt.Rows.Count - 1; i >= index; i--)
                    {
                        dt.Rows.Remove(dt.Rows[i]);
                    }
                }
            }
            srcForm.Close();
            Type t = InitFormClass.MainForm.GetType();
            string name = t.Name;
            if (name == "frmList")
            {
                ExUltraGrid grid = (InitFormClass.ListGrid as ExPageGrid).DataGrid;
                DataSet ds = grid.DataSource as DataSet;
                if (ds != null)
                {
                    DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
                    // Same backward removal of rows whose every column is null as in
                    // TempSaveClick.
                    for (int i = dt.Rows.Count - 1; i >= 0; i--)
                    {
                        DataRow dr = dt.Rows[i];
                        isEmptyRow = false;
                        for (int j = 0; j < dt.Columns.Count; j++)
                        {
                            if (!dr.IsNull(j))
                            {
                                isEmptyRow = true;
                                break;
                            }
                        }
                        if (!isEmptyRow)
                        {
                            dt.Rows.Remove(dr);
                        }
                    }
                }
            }
            else
            {
                ExUltraGrid grid = InitFormClass.DGrid;
                FilterEmptyRows(grid);
            }
        }
        /// <summary>
        /// 检查一行是否已经存在
        /// </summary>
        /// <param name="tb">表</param>
        /// <param name="ItemArray">行</param>
        /// <returns></returns>
        private bool IsExits(DataTable tb, object[] ItemArray)
        {
            // Returns true if any row's values match ItemArray by isEquals; every row is checked
            // even after a match.
            bool b = false;
            foreach (DataRow row in tb.Rows)
            {
                if (isEquals(row.ItemArray, ItemArray))
                    b = true;
            }
            return b;
        }
        private bool isEquals(object[] srcArray, object[] dstArray)
        {
            // Compares element by element through ToString, so values of different types with the
            // same text count as equal, e.g. the integer 1 and the string "1"; DBNull's text is
            // empty, so it matches an empty string.
            bool b = true;
            if (srcArray.Length != dstArray.Length)
            {
                b = false;
            }
            for (int i = 0; i < srcArray.Length; i++)
            {
                if (srcArray[i].ToString() != dstArray[i].ToString())
                {
                    b = false;
                }
            }
            return b;
        }

        /// <summary>
        /// 转义SQL字符串常量中的单引号
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            // Adds no surrounding quotes, so callers place the result inside '...' themselves;
            // e.g. a'b becomes a''b, and null stays null.
            return value == null ? null : value.Replace("'", "''");
        }
    }
}

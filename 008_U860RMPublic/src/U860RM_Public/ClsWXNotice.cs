/*
 * Maintains customer notices for a COM+ serviced component: it matches imported receiver rows to
 * member records, and manages scheduled tasks in a shared alert configuration file.
 * ImportReceiverFromExcel reads a connection string from a late-bound login object, queries
 * members whose codes appear in the input XML, and writes Name and ID attributes back onto the
 * matching rows. RM_AddTask_Notice, ExistTaskID and RM_RemoveTask_Notice all load and rewrite the
 * same AlertConfig.xml under the Windows system32 folder, and the add path calls ExistTaskID
 * before it inserts a caller-supplied ID. The private SQL helpers vote on the surrounding
 * transaction with SetComplete or SetAbort, which only acts when a COM+ transaction is present.
 */
#pragma warning disable 102
using EnterpriseServices = System.EnterpriseServices;
using IXMLDOMDocument = MSXML2.IXMLDOMDocument;
using IXMLDOMElement = MSXML2.IXMLDOMElement;
using DOMDocument = MSXML2.DOMDocument;
using IXMLDOMAttribute = MSXML2.IXMLDOMAttribute;
using IXMLDOMDocument2 = MSXML2.IXMLDOMDocument2;
using Connection = ADODB.Connection;
using TransactionOption = System.EnterpriseServices.TransactionOption;
using ClassInterfaceType = System.Runtime.InteropServices.ClassInterfaceType;
using CommandType = System.Data.CommandType;
using IXMLDOMNode = MSXML2.IXMLDOMNode;
using IXMLDOMNodeList = MSXML2.IXMLDOMNodeList;
using Command = ADODB.Command;
using CommandTypeEnum = ADODB.CommandTypeEnum;
using Stream = System.IO.Stream;
using FileStream = System.IO.FileStream;
using FileAccess = System.IO.FileAccess;
using FileMode = System.IO.FileMode;
using StreamReader = System.IO.StreamReader;
using Convert = System.Convert;
using Encoding = System.Text.Encoding;
using SqlConnection = System.Data.SqlClient.SqlConnection;
using DataRow = System.Data.DataRow;
using DataColumn = System.Data.DataColumn;
using StringBuilder = System.Text.StringBuilder;
using StringReader = System.IO.StringReader;
using SqlCommand = System.Data.SqlClient.SqlCommand;
// 接口函数代码--------(begin)

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.EnterpriseServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Text;
using MSXML2;
using System.IO;
using Microsoft.Win32;
using ADODB;
using UFIDA.U8.DRP.Lib.Base;
using UFIDA.U8.DRP.Lib.Base.Common.UData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Microsoft.VisualBasic.Compatibility.VB6;
using static Microsoft.VisualBasic.Conversion;

namespace U860RM_Public.U860RM_Public
{
    [ComClass("A44286A8-539D-4FBC-8889-F9C453B2132B", "5FD8E838-3420-4DFA-9294-FD73CA4DAE39", "A44286A8-539D-4FBC-8889-F9C453B2132B")]
    [ProgId("U860RM_Public.ClsWXNotice"), ClassInterface(ClassInterfaceType.None), Guid("A44286A8-539D-4FBC-8889-F9C453B2132B")]
    [Transaction(TransactionOption.Required)]
    public partial class ClsWXNotice : ServicedComponent, ClsWXNotice._ClsWXNotice
    {


        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Passed as the module name to UDRP_Helpers.RaiseError by ImportReceiverFromExcel.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsWXNotice";
        private const string str_UF_RM_ID = "{BBD2629D-CA8C-4513-A959-2ED1B78AF957}";
        #region 导入少粉活动中的接收人


        /// <summary>
        /// Annotates the input row XML with member data and returns it through StrOutXML; errors
        /// come back through ErrDesc and a RaiseError call. The input is expected to be a Data
        /// element holding Row elements with a col1 member code. The first row is skipped as a
        /// header. Matching rows gain Name and ID attributes, and rows with no match are left
        /// untouched.
        /// </summary>
        public object ImportReceiverFromExcel(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            // Never assigned, so the method always returns null; all results travel through the
            // ref parameters.
            object ImportReceiverFromExcel = default;

            string strErr = "", str_customercode = default;
            // Captures the VB error object up front, so that Err.Description in the catch block
            // reflects the exception recorded by SetProjectError.
            Microsoft.VisualBasic.ErrObject Err = Information.Err();
            SqlConnection ls_sql_connection;
            DataTable rst = new DataTable();
            XmlDocument xmlDOm = new XmlDocument();
            XmlAttribute AttributeNode;
            XmlElement xmlElement1;
            object Info;
            XmlNodeList RowNode;
            string s_ConstrCode, str_IsWx, strWhereAdd = "", strArus_Name, strCustomerID;
            int iCount, i;
            string strSql, ls_ActionID, str_module, s_Method;
            object fieldValue, fieldText;
            try
            {

                // The login component is created by ProgID and called late-bound; getConn_NET
                // returns the connection string and may fill the error slot.
                Info = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                object[] Args = new object[4] { UserInfo, "", "", strErr };
                // Marks arguments 0 and 3 as ref so the late binder copies the updated UserInfo
                // and error text back into Args.
                bool[] CopyBack = new bool[] { true, false, false, true };
                ls_ActionID = Conversions.ToString(NewLateBinding.LateGet(Info, null, "getConn_NET", Args, null, null, CopyBack));
                if (CopyBack[0])
                {
                    UserInfo = Conversions.ToString(Args[0]);
                }

                if (CopyBack[3])
                {
                    strErr = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(Args[3]), typeof(string));
                }
                s_ConstrCode = Conversions.ToString(ls_ActionID);

                ls_sql_connection = UDataProvider.GetConnection(s_ConstrCode);//获得数据库连接信息
                UDataProvider.OpenConnection(ref ls_sql_connection);//打开数据库连接

                if (Operators.CompareString(strErr, "", false) == 0)
                {
                    xmlDOm.LoadXml(Conversions.ToString(StrInXML));
                    // Only the exact value "1" switches the query to members that also have an
                    // active WeChat binding; any other value, including a missing attribute,
                    // queries all members.
                    str_IsWx = xmlDOm.DocumentElement.GetAttribute("IsWX");

                    // Rows are the children of the document's first child node, which the later
                    // XPath expects to be the Data root element.
                    RowNode = xmlDOm.ChildNodes[0].ChildNodes;
                    if (RowNode.Count == 0)
                    {
                        strErr = "无要导入的数据！";
                    }
                    else
                    {
                        // Starts at 2 and reads item iCount-1, so item 0 (the header row) is
                        // skipped; with three rows, items 1 and 2 are read, and with only a header
                        // the IN list stays empty.
                        for (iCount = 2; iCount <= RowNode.Count; iCount++)
                        {
                            if (!string.IsNullOrEmpty(strWhereAdd))
                            {
                                // Doubles each single quote so that a code such as O'Neil becomes
                                // 'O''Neil' inside the IN list; a row without a col1 attribute
                                // throws and lands in the catch block.
                                strWhereAdd = strWhereAdd + ",'" + RowNode.Item(iCount - 1).Attributes["col1"].Value.Replace("'", "''") + "'";
                            }
                            else
                            {
                                strWhereAdd = strWhereAdd + "'" + RowNode.Item(iCount - 1).Attributes["col1"].Value.Replace("'", "''") + "'";
                            }
                        }
                        if (string.IsNullOrEmpty(strWhereAdd))
                        {
                            strErr = "无要导入的数据！";
                        }
                        else
                        {
                            if (Operators.CompareString(str_IsWx, "1", false) == 0)
                            {
                                // The WeChat variant inner-joins VIPConsumerWX and keeps only
                                // bindings with ftinType 0 and ftinState 1, so members without
                                // such a binding are dropped.
                                strSql = "SELECT V.fchrVIPConsumerID,V.fnarconsumercode,V.fnarconsumername FROM vipconsumer V WITH(NOLOCK) ";
                                strSql += "INNER JOIN VIPConsumerWX VW WITH(NOLOCK) ";
                                strSql += "ON VW.fchrVIPConsumerID = V.fchrVIPConsumerID AND ftinType = 0 AND ftinState = 1 ";

                                strSql = strSql + "WHERE V.fnarconsumercode IN (" + strWhereAdd + ")";
                            }
                            else
                            {
                                strSql = "SELECT V.fchrVIPConsumerID,V.fnarconsumercode,V.fnarconsumername FROM vipconsumer V WITH(NOLOCK) ";
                                strSql = strSql + "WHERE V.fnarconsumercode IN (" + strWhereAdd + ")";
                            }
                            // A null table and an empty table lead to the same "no matching
                            // member" message.
                            rst = UDataProvider.GetTable(ls_sql_connection, strSql);
                            if (rst == null)
                            {
                                strErr = "没有与系统匹配的会员！";
                            }
                            else if (rst.Rows.Count == 0)
                            {
                                strErr = "没有与系统匹配的会员！";
                            }
                            else
                            {
                                for (i = 0; i <= rst.Rows.Count - 1; i++)
                                {
                                    // Each column value is passed by reference through
                                    // NullToString and the possibly changed value is written back
                                    // to the row; the returned text is what the method uses.
                                    fieldValue = RuntimeHelpers.GetObjectValue(rst.Rows[i]["fnarconsumercode"]);
                                    fieldText = UDRP_Helpers.NullToString(ref fieldValue);
                                    rst.Rows[i]["fnarconsumercode"] = RuntimeHelpers.GetObjectValue(fieldValue);
                                    str_customercode = fieldText.ToString();

                                    fieldValue = RuntimeHelpers.GetObjectValue(rst.Rows[i]["fchrVIPConsumerID"]);
                                    fieldText = UDRP_Helpers.NullToString(ref fieldValue);
                                    rst.Rows[i]["fchrVIPConsumerID"] = RuntimeHelpers.GetObjectValue(fieldValue);
                                    strCustomerID = fieldText.ToString();

                                    fieldValue = RuntimeHelpers.GetObjectValue(rst.Rows[i]["fnarconsumername"]);
                                    fieldText = UDRP_Helpers.NullToString(ref fieldValue);
                                    rst.Rows[i]["fnarconsumername"] = RuntimeHelpers.GetObjectValue(fieldValue);
                                    strArus_Name = fieldText.ToString();
                                    // Members with an empty ID are skipped and get no attributes.
                                    if (string.IsNullOrEmpty(strCustomerID))
                                        continue;
                                    // SelectSingleNode takes the first Row whose col1 equals the
                                    // code. If the same code appears on several rows, only the
                                    // first is annotated, and a header row with that value would
                                    // be chosen over the data rows.
                                    xmlElement1 =
                                        (XmlElement)xmlDOm.SelectSingleNode(
                                            "/Data/Row[@col1=" + XPathLiteral(str_customercode) + "]");
                                    if (xmlElement1 == null)
                                        continue;

                                    // Creating the attribute anew and setting it replaces any
                                    // existing Name or ID attribute on that row.
                                    AttributeNode = xmlDOm.CreateAttribute("Name");
                                    AttributeNode.Value = strArus_Name;
                                    xmlElement1.SetAttributeNode(AttributeNode);

                                    AttributeNode = xmlDOm.CreateAttribute("ID");
                                    AttributeNode.Value = strCustomerID;
                                    xmlElement1.SetAttributeNode(AttributeNode);
                                }
                                // Set only on this success branch; on any error StrOutXML keeps
                                // the value the caller passed in.
                                StrOutXML = xmlDOm.OuterXml;
                            }
                        }
                    }
                }
                rst = null;
                xmlDOm = null;

                UDataProvider.CloseConnection(ref ls_sql_connection);
                ls_sql_connection = null;

                // Errors found along the normal path are reported only after the connection is
                // closed; ErrDesc is trimmed first.
                if (Operators.CompareString(strErr, "", false) != 0)
                {
                    ErrDesc = Strings.Trim(strErr);
                    str_module = myUnhandledError;
                    s_Method = "ImportReceiverFromExcel Function";
                    UDRP_Helpers.RaiseError(ref str_module, ref s_Method);
                }
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                rst = null;
                xmlDOm = null;
                ls_sql_connection = null;
                // A message already collected in strErr takes priority over the exception text.
                if (Operators.CompareString(Strings.Trim(strErr), "", false) == 0)
                {
                    ErrDesc = Err.Description;
                }
                else
                {
                    ErrDesc = strErr;
                }

                str_module = myUnhandledError;
                s_Method = "ImportReceiverFromExcel Function";
                UDRP_Helpers.RaiseError(ref str_module, ref s_Method);

                ProjectData.ClearProjectError();
            }
            return ImportReceiverFromExcel;
        }


        #endregion
        #region HEX参数加密 解密
        /// <summary>
        /// Turns each character into the hex of its Asc code with no padding, so "AB" becomes
        /// "4142"; a code below 16 yields a single digit.
        /// </summary>
        private string HexEncode(string s)
        {
            string HexEncode;
            short i;
            string ss = "";
            for (i = 1; i <= Strings.Len(s); i = (short)unchecked(i + 1))
            {
                // Strings.Mid is 1-based, so i runs from 1 to Len(s).
                ss = ss + Conversion.Hex(Strings.Asc(Strings.Mid(s, i, 1)));
            }

            HexEncode = ss;
            return HexEncode;
        }

        /// <summary>
        /// Reads the string two hex digits at a time and maps each pair back through Chr; "4142"
        /// gives "A" from "41" and "B" from "42".
        /// </summary>
        private string HexDecode(string s)
        {
            string HexDecode;
            short i;
            string ss = "";
            // The pair count is Len/2 rounded with Math.Round's default to-even rule, so 5 digits
            // give 2 pairs while 7 give 4, the last pair being the single trailing digit.
            for (i = 1; i <= Math.Round(Strings.Len(s) / 2d); i = (short)unchecked(i + 1))
            {
                // The "&H" prefix makes ToInteger parse the pair as hexadecimal.
                ss = ss + Conversions.ToString(Strings.Chr(Conversions.ToInteger("&H" + Strings.Mid(s, checked((short)(i * 2 - 1)), 2))));
            }

            HexDecode = ss;
            return HexDecode;
        }
        #endregion

        /// <summary>
        /// Wraps a value as an XPath 1.0 string literal, which has no escape character. The value
        /// is wrapped in single quotes when it has none and in double quotes when it has no double
        /// quote; otherwise each single quote is split out, so a'b"c becomes concat('a',"'",'b"c').
        /// A null value becomes ''.
        /// </summary>
        private static string XPathLiteral(string value)
        {
            value = value ?? "";
            if (!value.Contains("'"))
                return "'" + value + "'";
            if (!value.Contains("\""))
                return "\"" + value + "\"";
            return "concat('" + value.Replace("'", "',\"'\",'") + "')";
        }

        #region 添加自动任务项
        /// <summary>
        /// 添加任务自动执行列表项，作为自动任务执行。
        /// </summary>
        /// <param name="UserInfo">平台传入的用户信息</param>
        /// <param name="StrInXML">[输入] 任务配置XML。参考：AlertConfigTest.xml</param>
        /// <param name="StrOutXML">[输出] 传出生成的任务节点XML。</param>
        /// <param name="ErrDesc">[输出] 错误描述，如果出错，则此参数返回非空白字符串</param>
        /// <returns>
        /// 成功返回TRUE；失败返回FALSE
        /// </returns>
        public bool RM_AddTask_Notice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {

            // Captures the VB error object so the catch block can read the exception text through
            // Err.Description.
            Microsoft.VisualBasic.ErrObject Err = Information.Err();
            Connection ls_sql_connection = default;
            string s_ConstrCode = default;   //连接字符串
            string searchDir;
            bool TaskExists;
            string strName;
            string strDllName;
            string strExeFunctionName;
            string strOnErrFunctionName;
            string strIsSystem = default;
            string strExecTime;
            DateTime dt;
            string strTaskID;
            object existOutXML;
            DOMDocument domX;
            DOMDocument domInput;
            DOMDocument domUser;
            IXMLDOMElement eleRoot;
            IXMLDOMAttribute attrItem;
            IXMLDOMElement eleElem;
            IXMLDOMElement eleElem2;
            IXMLDOMElement eleElem4;
            IXMLDOMElement eleElem3;
            IXMLDOMElement eleElem1;
            IXMLDOMElement eleInParam;
            object eleParamItem;
            try
            {
                domX = new DOMDocument();
                domInput = new DOMDocument();
                domUser = new DOMDocument();
                // The same system32 AlertConfig.xml is read by ExistTaskID and
                // RM_RemoveTask_Notice, and this method rewrites it.
                searchDir = GetWinPathM.GetWinPath() + @"\system32\AlertConfig.xml";//C:\WINDOWS\system32
                // Synchronous loading makes load return only after the file is parsed, so its
                // result can be checked at once.
                domX.async = false;
                if (!domX.load(searchDir))
                {
                    ErrDesc = "打开任务配置文件错误";
                    return false;
                }
                if (!domInput.loadXML(Conversions.ToString(StrInXML)))
                {
                    ErrDesc = "载入XML错误";
                    return false;
                }

                // TaskName, DllName, ExeFunctionName, OnErrFunctionName and ExecTime are required
                // children of the input root, each with a non-empty Value attribute. A child
                // lacking the Value attribute throws and is reported through the catch block.
                IXMLDOMNode elesess = domInput.documentElement.selectSingleNode("TaskName");
                if (elesess == null)
                {
                    ErrDesc = "任务名称不存在";
                    return false;
                }
                // Each check returns before any connection is opened, so validation failures need
                // no cleanup.
                strName = Conversions.ToString(domInput.documentElement.selectSingleNode("TaskName").attributes.getNamedItem("Value").text);

                if (Operators.CompareString(strName, "", false) == 0)
                {
                    ErrDesc = "任务名称错误";
                    return false;
                }
                if (domInput.documentElement.selectSingleNode("DllName") == null)
                {
                    ErrDesc = "组件名不存在";
                    return false;
                }
                strDllName = Conversions.ToString(domInput.documentElement.selectSingleNode("DllName").attributes.getNamedItem("Value").text);
                if (Operators.CompareString(strDllName, "", false) == 0)
                {
                    ErrDesc = "组件名称错误";
                    return false;
                }
                if (domInput.documentElement.selectSingleNode("ExeFunctionName") == null)
                {
                    ErrDesc = "执行函数名不存在";
                    return false;
                }
                strExeFunctionName = Conversions.ToString(domInput.documentElement.selectSingleNode("ExeFunctionName").attributes.getNamedItem("Value").text);
                if (Operators.CompareString(strExeFunctionName, "", false) == 0)
                {
                    ErrDesc = "执行函数名错误";
                    return false;
                }
                if (domInput.documentElement.selectSingleNode("OnErrFunctionName") == null)
                {
                    ErrDesc = "出错处理函数名不存在";
                    return false;
                }
                strOnErrFunctionName = Conversions.ToString(domInput.documentElement.selectSingleNode("OnErrFunctionName").attributes.getNamedItem("Value").text);
                if (Operators.CompareString(strOnErrFunctionName, "", false) == 0)
                {
                    ErrDesc = "出错处理函数名错误";
                    return false;
                }
                // IsSystem is the only optional setting and defaults to "0".
                if (domInput.documentElement.selectSingleNode("IsSystem") == null)
                {
                    strIsSystem = "0";
                }
                else
                {
                    strIsSystem = Conversions.ToString(domInput.documentElement.selectSingleNode("IsSystem").attributes.getNamedItem("Value").text);
                }
                if (domInput.documentElement.selectSingleNode("ExecTime") == null)
                {
                    ErrDesc = "执行时间不存在";
                    return false;
                }
                strExecTime = Conversions.ToString(domInput.documentElement.selectSingleNode("ExecTime").attributes.getNamedItem("Value").text);
                if (Operators.CompareString(strExecTime, "", false) == 0)
                {
                    ErrDesc = "执行时间未设置";
                    return false;
                }
                // UserInfo must itself be well-formed XML; its root element is later moved into
                // the task entry.
                if (!domUser.loadXML(UserInfo))
                {
                    ErrDesc = "传入的用户信息不正确";
                    return false;
                }
                // The connection is used only to draw a new GUID from the database.
                ls_sql_connection = UDRP_Helpers.GetConn(UserInfo, ref s_ConstrCode);
                // This path returns false without writing ErrDesc.
                if (ls_sql_connection == null && Operators.CompareString(s_ConstrCode, "", false) != 0)
                {
                    return false;
                }
                eleRoot = (IXMLDOMElement)domX.createElement("AlertSchedule");
                attrItem = domX.createAttribute("id");
                if (domInput.documentElement.selectSingleNode("TaskID") == null)
                {
                    // A new ID from the database is used when the input has no TaskID.
                    attrItem.value = RuntimeHelpers.GetObjectValue(UDRP_Helpers.GetGUID(ref ls_sql_connection));
                }
                else
                {
                    strTaskID = Conversions.ToString(domInput.documentElement.selectSingleNode("TaskID").attributes.getNamedItem("Value").text);
                    existOutXML = "";
                    // ExistTaskID reloads the configuration file on its own and reports problems
                    // only through ErrDesc.
                    TaskExists = ExistTaskID("", (string)strTaskID, ref existOutXML, ref ErrDesc);
                    // Any non-empty ErrDesc is read as a lookup failure, so the caller must pass
                    // ErrDesc in empty.
                    if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    {
                        if (ls_sql_connection != null)
                        {
                            ls_sql_connection.Close();
                            ls_sql_connection = null;
                        }
                        return false;
                    }
                    // A caller-supplied ID is accepted only when no AlertSchedule already carries
                    // it; a duplicate is refused with "该任务已存在".
                    if (!TaskExists) //不存在
                    {
                        attrItem.value = strTaskID;
                    }
                    else
                    {
                        ErrDesc = "该任务已存在";
                        if (ls_sql_connection != null)
                        {
                            ls_sql_connection.Close();
                            ls_sql_connection = null;
                        }
                        return false;
                    }
                }
                ls_sql_connection.Close();
                ls_sql_connection = null;
                eleRoot.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("name");
                attrItem.value = strName;
                eleRoot.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("curOperator");
                // The operator name is the "name" attribute on the user XML's root element.
                attrItem.value = RuntimeHelpers.GetObjectValue(domUser.documentElement.getAttribute("name"));
                eleRoot.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("source");
                attrItem.value = "AlertScheduleTask";
                eleRoot.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("state");
                attrItem.value = "启动";
                eleRoot.setAttributeNode(attrItem);
                // mode "once" together with the single Schedule element describes one run at
                // ExecTime.
                attrItem = domX.createAttribute("mode");
                attrItem.value = "once";
                eleRoot.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("isSystem");
                attrItem.value = strIsSystem;
                eleRoot.setAttributeNode(attrItem);
                eleElem = eleRoot;
                eleElem1 = (IXMLDOMElement)domX.createElement("Schedule");
                attrItem = domX.createAttribute("sequence");
                attrItem.value = "1";
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("type");
                attrItem.value = "年";
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("interrupted");
                attrItem.value = "执行";
                eleElem1.setAttributeNode(attrItem);
                // appendChild returns the appended Schedule element, kept in eleElem4 so that Next
                // and Prev are added beneath it rather than beneath the root.
                eleElem4 = (IXMLDOMElement)eleElem.appendChild(eleElem1);
                eleElem1 = domX.createElement("Next");
                // ExecTime is parsed with VB date conversion; text that cannot be parsed throws
                // and ends in the catch block.
                dt = Conversions.ToDate(strExecTime);
                attrItem = domX.createAttribute("year");
                attrItem.value = DateAndTime.Year(dt);
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("month");
                attrItem.value = DateAndTime.Month(dt);
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("day");
                attrItem.value = DateAndTime.Day(dt);
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("hour");
                // The date is formatted as a long time and parsed back, keeping only the time of
                // day; for 14:30 this gives hour 14 and minute 30.
                attrItem.value = DateAndTime.Hour(Conversions.ToDate(Support.Format(dt, "Long Time")));
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("minute");
                attrItem.value = DateAndTime.Minute(Conversions.ToDate(Support.Format(dt, "Long Time")));
                eleElem1.setAttributeNode(attrItem);
                eleElem4.appendChild(eleElem1);
                // Prev is filled with the same values as Next, so both start at the execution
                // time.
                eleElem1 = domX.createElement("Prev");
                attrItem = domX.createAttribute("year");
                attrItem.value = DateAndTime.Year(dt);
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("month");
                attrItem.value = DateAndTime.Month(dt);
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("day");
                attrItem.value = DateAndTime.Day(dt);
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("hour");
                attrItem.value = DateAndTime.Hour(Conversions.ToDate(Support.Format(dt, "Long Time")));
                eleElem1.setAttributeNode(attrItem);
                attrItem = domX.createAttribute("minute");
                attrItem.value = DateAndTime.Minute(Conversions.ToDate(Support.Format(dt, "Long Time")));
                eleElem1.setAttributeNode(attrItem);
                eleElem4.appendChild(eleElem1);
                //--------执行程序
                eleElem1 = domX.createElement("Notify");
                eleElem3 = domX.createElement("Custom");
                attrItem = domX.createAttribute("dllName");
                attrItem.value = strDllName;
                eleElem3.setAttributeNode(attrItem);
                eleElem1.appendChild(eleElem3);
                eleElem.appendChild(eleElem1);
                //----------执行函数
                eleElem2 = domX.createElement("ExeFunction");
                attrItem = domX.createAttribute("name");
                attrItem.value = strExeFunctionName;
                eleElem2.setAttributeNode(attrItem);
                eleInParam = domX.createElement("Params");
                // eleParamItem is typed as object, so its appendChild calls below are made
                // late-bound.
                eleParamItem = domX.createElement("Param");
                // Only the first Param under ExeFunctionName/Params in the input is taken. It is
                // deep-cloned and wrapped in a new Param element, giving
                // ExeFunction/Params/Param/Param in the saved file.
                eleElem4 = (IXMLDOMElement)domInput.documentElement.selectSingleNode("ExeFunctionName/Params/Param");
                // Returning here happens before the save, so the configuration file is left
                // unchanged.
                if (eleElem4 == null)
                {
                    ErrDesc = "执行函数的参数XML不存在";
                    return false;
                }
                NewLateBinding.LateCall(eleParamItem, null, "appendChild", new object[] { eleElem4.cloneNode(true) }, null, null, null, true);
                NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(eleInParam), null, "appendChild", new object[] { RuntimeHelpers.GetObjectValue(eleParamItem) }, null, null, null, true);

                eleElem2.appendChild(eleInParam);
                eleElem3.appendChild(eleElem2);
                //------------出错处理
                eleElem1 = domX.createElement("OnErrFunction");
                attrItem = domX.createAttribute("name");
                attrItem.value = strOnErrFunctionName;
                eleElem1.setAttributeNode(attrItem);
                eleInParam = domX.createElement("Params");
                eleParamItem = domX.createElement("Param");
                // Same deep copy and wrapping for the error-handler parameters, read from
                // OnErrFunctionName/Params/Param.
                eleElem4 = (IXMLDOMElement)domInput.documentElement.selectSingleNode("OnErrFunctionName/Params/Param");
                if (eleElem4 == null)
                {
                    ErrDesc = "出错处理函数的参数XML不存在";
                    return false;
                }
                NewLateBinding.LateCall(eleParamItem, null, "appendChild", new object[] { eleElem4.cloneNode(true) }, null, null, null, true);
                NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(eleInParam), null, "appendChild", new object[] { RuntimeHelpers.GetObjectValue(eleParamItem) }, null, null, null, true);

                eleElem1.appendChild(eleInParam);
                eleElem3.appendChild(eleElem1);
                //'--------------UserInfo
                eleElem1 = domX.createElement("UserInfo");
                // The user XML's root element itself is appended, which moves it out of domUser.
                eleElem1.appendChild(domUser.documentElement);
                eleElem3.appendChild(eleElem1);

                // The entry is added as the last child of the configuration root, and save
                // overwrites the whole file at the same path.
                domX.documentElement.appendChild(eleRoot);
                domX.save(searchDir);
                // Only the new AlertSchedule element is returned, not the whole configuration.
                StrOutXML = eleRoot.xml;
                return true;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                domX = null;
                domInput = null;
                domUser = null;
                // Any exception, including a missing Value attribute or a date that cannot be
                // parsed, is reported through ErrDesc and the method returns false.
                ErrDesc = Err.Description;
                ProjectData.ClearProjectError();
                return false;
            }
        }
        #endregion
        /// <summary>
        /// 判断自动任务ID是否已经存在任务描述文件中。
        /// </summary>
        /// <param name="UserInfo">平台传入的用户信息</param>
        /// <param name="strTaskID">任务ID</param>
        /// <param name="StrOutXML">[输出] 传出。类型：Variant/Object/XML DOM Document</param>
        /// <param name="ErrDesc">[输出] 错误描述，如果出错，则此参数返回非空白字符串</param>
        /// <returns>
        /// 成功：返回TRUE/FALSE。类型：Boolean
        /// </returns>
        public bool ExistTaskID(string UserInfo, string strTaskID, ref object StrOutXML, ref object ErrDesc)
        {

            // false is also the result on every error path; callers tell an error from "not found"
            // by checking ErrDesc.
            bool ExistTaskID = false;

            DOMDocument domX = new DOMDocument();
            DOMDocument domOut = new DOMDocument();
            IXMLDOMElement oNode;

            string searchDir = GetWinPathM.GetWinPath() + @"\system32\AlertConfig.xml";
            // There is no try block here, so exceptions from parsing or selecting propagate to the
            // caller; a missing file is reported before an empty ID.
            if (!domX.load(searchDir))
            {
                ErrDesc = "打开任务配置文件错误";
                return ExistTaskID;
            }

            if (Operators.CompareString(strTaskID, "", false) == 0)
            {
                ErrDesc = "传入参数错误";
                return ExistTaskID;
            }

            // MSXML 3 evaluates selectNodes with XSLPattern by default, so XPath must be chosen
            // explicitly for the expression below.
            domX.setProperty("SelectionLanguage", "XPath");
            // Only AlertSchedule elements directly under the AlertConfig root are searched; the
            // null test on the first match decides the answer.
            oNode = (IXMLDOMElement)domX.selectNodes("/AlertConfig/AlertSchedule[@id=" + XPathLiteral(strTaskID) + "]")[0];
            if (oNode == null) //不存在
            {
                ExistTaskID = false;
            }
            else //存在
            {
                ExistTaskID = true;
            }
            return ExistTaskID;
        }
        #region 删除某个自动任务
        /// <summary>
        /// 从任务配置文件中删除指定的自动任务项。
        /// </summary>
        /// <param name="UserInfo">平台传入的用户信息</param>
        /// <param name="StrInXML">[输入] 删除命令XML，根节点带command="Delete"及taskID属性。</param>
        /// <param name="StrOutXML">[输出] 未使用。</param>
        /// <param name="ErrDesc">[输出] 错误描述，如果出错，则此参数返回非空白字符串</param>
        /// <returns>
        /// 成功返回TRUE；失败返回FALSE
        /// </returns>
        public object RM_RemoveTask_Notice(string UserInfo, string StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            // Captures the VB error object so the catch block can report the exception text.
            Microsoft.VisualBasic.ErrObject Err = Information.Err();
            DOMDocument doc1;
            IXMLDOMElement oNode;
            DOMDocument domInput;

            try
            {
                doc1 = new DOMDocument();
                domInput = new DOMDocument();
                string searchDir = GetWinPathM.GetWinPath() + @"\system32\AlertConfig.xml";
                if (!doc1.load(searchDir))
                {
                    ErrDesc = "打开任务配置文件错误";
                    return false;
                }
                if (!domInput.loadXML(StrInXML))
                {
                    ErrDesc = "传入的参数不正确";
                    return false;
                }
                // The root's command attribute must be exactly "Delete", compared
                // case-sensitively; otherwise the method returns false without setting ErrDesc.
                if (Operators.ConditionalCompareObjectNotEqual(domInput.documentElement.getAttribute("command"), "Delete", false))
                {
                    return false;
                }
                string ss = Conversions.ToString(domInput.documentElement.getAttribute("taskID"));
                doc1.setProperty("SelectionLanguage", "XPath");
                // XPath is enabled first so that the attribute predicate built by XPathLiteral is
                // understood.
                oNode = (IXMLDOMElement)doc1.selectNodes("/AlertConfig/AlertSchedule[@id=" + XPathLiteral(ss) + "]")[0];
                // A task ID that is not found still returns true, and the file is saved only when
                // an entry was removed.
                if (oNode != null)
                {
                    // removeChild on the document element works because the XPath only matches
                    // direct children of the AlertConfig root.
                    doc1.documentElement.removeChild(oNode);
                    doc1.save(searchDir);
                }
                return true;

            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                ErrDesc = Err.Description;
                ProjectData.ClearProjectError();
                return false;
            }
        }
        #endregion
        // <summary>
        // 发送微信消息任务的出错处理，不做任何处理
        // </summary>
        // <param name="UserInfo">用户登录信息</param>
        // <param name="ErrDesc">[输出] 错误描述，如果出错，则此参数返回非空白字符串</param>
        // <returns>返回空值</returns>
        public object RM_SendWXMessage_OnErrProc(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc)
        {
            // Ignores all arguments and always returns null, leaving StrOutXML and ErrDesc
            // unchanged.
            object RM_SendWXMessage_OnErrProc = default;

            return RM_SendWXMessage_OnErrProc;
        }

        #region 更新微信通知最后“修改”/“发布”时间
        // <summary>
        // 更新微信通知最后“修改”/“发布”时间
        // </summary>
        // <param name="conn">数据库连接</param>
        // <param name="LastPublishTime">最后发布时间</param>
        // <param name="LastModifyTime">最后修改时间</param>
        // <param name="TaskID">最后执行的自动任务ID</param>
        // <param name="StrWhere">更新条件</param>
        // <param name="strErr">错误描述，如果出错，则此参数返回非空白字符串</param>
        //  <returns>如果成功返回True，否则返回False</returns> 
        private bool UpdateNoticeInfo(Connection conn, string LastPublishTime, string LastModifyTime, string TaskID, string StrWhere, ref object strErr)
        {

            Microsoft.VisualBasic.ErrObject Err = Information.Err();
            Command com;
            string ls_sql;
            try
            {
                // The three values and StrWhere are inserted into the SQL exactly as given, so
                // callers must pass finished SQL expressions, such as quoted strings or NULL, and
                // a complete condition.
                ls_sql = "UPDATE dbo.Notices SET fdtmLastPublishTime=" + LastPublishTime + ",fdtmLastModifyTime=" + LastModifyTime + ",fchrTaskID=" + TaskID + " WHERE " + StrWhere;
                com = new Command();
                com.let_ActiveConnection(conn);
                com.CommandType = CommandTypeEnum.adCmdText;
                com.CommandText = ls_sql;
                com.Execute(out _, Type.Missing, -1);
                com = null;
                // Votes to commit the surrounding COM+ transaction; the failure path votes to
                // abort instead.
                SetComplete();
                return true;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                com = null;
                // The message carries the database error text after a fixed Chinese prefix and a
                // line break.
                strErr = "内部错误：更新客户通知的最后修改时间及自动任务ID失败！" + "\r\n" + "详细信息：" + Err.Description;
                SetAbort();
                ProjectData.ClearProjectError();
                return false;
            }
        }
        #endregion


        #region 删除某个微信通知公共
        // <summary>
        // 删除某个微信通知
        // </summary>
        // <param name="conn">数据库连接</param>
        // <param name="ID">通知ID</param>
        // <param name="StrWhere">附加删除条件</param>
        // <param name="strErr">[输出] 错误描述，如果出错，则此参数返回非空白字符串</param>
        // <returns>如果成功返回True，否则返回False</returns>
        private bool DeleteNotice_Record(Connection conn, string ID, string StrWhere, ref string strErr)
        {

            Microsoft.VisualBasic.ErrObject Err = Information.Err();
            Command com;
            try
            {
                // The ID is quoted with its single quotes doubled; a null ID becomes '' and
                // matches only notices whose ID is an empty string.
                string sql = "DELETE FROM Notices WHERE fchrNoticeID='" + (ID ?? "").Replace("'", "''") + "'";
                // StrWhere is appended with AND only when it is not blank after trimming, and it
                // is used verbatim.
                if (Operators.CompareString(Strings.Trim(StrWhere), "", false) != 0)
                {
                    sql = sql + " AND " + StrWhere;
                }
                com = new Command();
                com.let_ActiveConnection(conn);
                com.CommandType = CommandTypeEnum.adCmdText;
                com.CommandText = sql;
                com.Execute(out _, Type.Missing, -1);
                com = null;
                SetComplete();
                return true;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                com = null;
                strErr = "内部错误：数据删除失败！" + "\r\n" + "详细信息：" + Err.Description;
                // The abort vote makes the surrounding COM+ transaction roll back rather than
                // commit.
                SetAbort();
                ProjectData.ClearProjectError();
                return false;
            }

        }
        #endregion
        #region 公共部分
        // BEGIN: 不要删除或修改下列AutoTaskItem覆盖的方法

        // <summary>
        // 如果C#类被设置为池中的对象则会被调用。
        // </summary>		
        protected override void Activate()
        {
        }

        // <summary>
        // 如果C#类被设置为池中的对象则会被调用。
        // </summary>
        // <returns> 如果类应被池化则返回“真”，否则返回“假” </returns>
        // <remarks>返回“假”将使的池中的此对象被释放，如果返回“真”则在池中保留</remarks>
        protected override bool CanBePooled()
        {
            // Left at the default false, so a pooled instance is released after deactivation
            // instead of being kept in the pool.
            bool CanBePooled = default;
            return CanBePooled;
        }

        // <summary>
        // 如果C#类被设置为池中的对象则会被调用。
        // </summary>
        protected override void Deactivate()
        {
        }
        // END: 不要删除或修改上述AutoTaskItem覆盖的方法


        // <summary>
        // 在数据库环境下时设置事务状态为 'aborting'
        // </summary>
        private void SetAbort()
        {
            // Votes only when the call runs inside a COM+ transaction; the class attribute
            // requires one, so calls through COM+ normally have it.
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }

        // <summary>
        // 在数据库环境下设置事务状态为'completing'
        // </summary>
        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }
        #endregion
        //接口函数代码--------(end)

        public const string InterfaceId = "5FD8E838-3420-4DFA-9294-FD73CA4DAE39";
        /// <summary>
        /// EventsId and ClassId share the class GUID used in the ComClass and Guid attributes, and
        /// InterfaceId matches the Guid on _ClsWXNotice.
        /// </summary>
        public const string EventsId = "A44286A8-539D-4FBC-8889-F9C453B2132B";
        public const string ClassId = "A44286A8-539D-4FBC-8889-F9C453B2132B";

        /// <summary>
        /// The dispatch interface the class exposes to COM; late-bound callers that cache these
        /// DispIds depend on the numbers staying as they are.
        /// </summary>
        [Guid("5FD8E838-3420-4DFA-9294-FD73CA4DAE39"), ComVisible(true)]
        public interface _ClsWXNotice
        {
            [DispId(1)]
            object ImportReceiverFromExcel(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);
            [DispId(2)]
            object SaveWXNotice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);
            [DispId(3)]
            bool RM_AddTask_Notice(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);
            [DispId(4)]
            bool ExistTaskID(string UserInfo, string strTaskID, ref object StrOutXML, ref object ErrDesc);
            [DispId(5)]
            object RM_RemoveTask_Notice(string UserInfo, string StrInXML, ref object StrOutXML, ref object ErrDesc);
            [DispId(6)]
            object RM_SendWXMessage(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);
            [DispId(7)]
            object RM_SendWXMessage_OnErrProc(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);
            [DispId(8)]
            object DeleteNotice(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);
            [DispId(9)]
            object DownLoadWxMaterial(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

        }
    }
}

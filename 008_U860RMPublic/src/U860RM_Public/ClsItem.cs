/*
 * Exposes COM+ transactional operations that save an item record and return stored file data as
 * bytes. SaveItem gets a connection string from a late-bound login object and passes the input XML
 * to a late-bound save object. It then reads the item id from the returned XML to stamp the item's
 * last-modify time, and votes to commit; on failure it votes to abort. Download and GetFile follow
 * one pattern: parse the request XML, get the connection string the same way, query one row,
 * decode a Base64 column into arrData, and describe the file name and extension in OutXML.
 */
using System;
using System.Linq;
using System.EnterpriseServices;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using MSXML2;
using ADODB;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace U860RM_Public.U860RM_Public
{
    [ComClass("3AEE06DF-9771-44BF-A6EE-85FE94EB1955", "372DE352-9AC5-4E6C-AAEE-E1FC1CF38B34", "3AEE06DF-9771-44BF-A6EE-85FE94EB1955"), Transaction(TransactionOption.Required), Guid("3AEE06DF-9771-44BF-A6EE-85FE94EB1955"), ProgId("U860RM_Public.ClsItem"), ClassInterface(ClassInterfaceType.None)]
    public partial class ClsItem : ServicedComponent, ClsItem._ClsItem
    {
        /// <summary>
        /// ClassId and EventsId carry the same value as the class Guid attribute, and InterfaceId
        /// matches the Guid on _ClsItem.
        /// </summary>
        public const string ClassId = "3AEE06DF-9771-44BF-A6EE-85FE94EB1955";
        public const string InterfaceId = "372DE352-9AC5-4E6C-AAEE-E1FC1CF38B34";
        public const string EventsId = "3AEE06DF-9771-44BF-A6EE-85FE94EB1955";

        private const string ErrUnknown = "未知错误";

        /// <summary>
        /// Source label that every handler in this class passes to UDRP_Helpers.RaiseError.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsItem";

        /// <summary>
        /// Returns null, because the SaveItem local is never assigned. Callers learn the outcome
        /// through OutXML, ErrDesc and the transaction vote.
        /// </summary>
        public object SaveItem(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc)
        {
            object SaveItem = default;
            ProjectData.ClearProjectError();
            ClsU8RMPublic myPubClass;
            SqlConnection myConn;
            IXMLDOMNodeList MyNodeList;
            object MyObj, MyLoginInfo;
            DOMDocument myDOMDoc;
            IXMLDOMElement myDOMEle, myDOMEle2;
            string sConnString, fchrItemID;

            try
            {
                // If this ProgID cannot be created, CreateObject throws and control goes to the
                // catch block, which raises the error and aborts.
                MyObj = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_Template.SaveC", ""));

                myDOMDoc = new DOMDocumentClass();
                myConn = new SqlConnection();

                MyLoginInfo = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""));
                {
                    var withBlock = MyLoginInfo;
                    object obj = withBlock;
                    string methodName = "getConn_NET";
                    object[] args = new object[]
                    {
                    UserInfo,
                    "",
                    "",
                    ErrDesc
                    };
                    object[] argsArray = args;
                    // The flags mark arguments 0 and 3 as by-reference, so the callee's updated
                    // UserInfo and ErrDesc are copied back out of args after the call. The two
                    // empty strings go in by value.
                    bool[] argsArrayBackUp = new bool[]
                    {
                    true,
                    false,
                    false,
                    true
                    };
                    object tempCast = NewLateBinding.LateGet(obj, null, methodName, argsArray, null, null, argsArrayBackUp);
                    if (argsArrayBackUp[0])
                        UserInfo = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(args[0]), typeof(string));
                    if (argsArrayBackUp[3])
                        ErrDesc = RuntimeHelpers.GetObjectValue(args[3]);
                    // The return value of getConn_NET is the connection string used for every
                    // database step below.
                    sConnString = Conversions.ToString(tempCast);
                }

                // Replaces the empty SqlConnection created above with one built from that string.
                // The next line opens it by reference.
                myConn = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetConnection(sConnString);

                UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.OpenConnection(ref myConn);

                // Save receives the document's re-serialized xml, not strInXml itself. If loading
                // fails, that property is an empty string.
                myDOMDoc.loadXML(Conversions.ToString(strInXml));

                {
                    var withBlock = MyObj;
                    object obj = withBlock;
                    string methodName = "Save";
                    object[] args = new object[]
                    {
                    UserInfo,
                    myDOMDoc.xml,
                    OutXML,
                    ErrDesc
                    };
                    object[] argsArray = args;
                    // Arguments 0, 2 and 3 are by-reference, so the updated UserInfo, OutXML and
                    // ErrDesc are copied back. The document text at index 1 is passed one way
                    // only.
                    bool[] argsArrayBackUp = new bool[]
                    {
                    true,
                    false,
                    true,
                    true
                    };
                    NewLateBinding.LateCall(obj, null, methodName, argsArray, null, null, argsArrayBackUp, true);
                    if (argsArrayBackUp[0])
                        UserInfo = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(args[0]), typeof(string));
                    if (argsArrayBackUp[2])
                        OutXML = RuntimeHelpers.GetObjectValue(args[2]);
                    if (argsArrayBackUp[3])
                        ErrDesc = RuntimeHelpers.GetObjectValue(args[3]);
                }

                // The same DOM object parses OutXML. If parsing fails, ErrDesc gets a fixed
                // message and control falls through to the abort path after this if.
                if (!myDOMDoc.loadXML(Conversions.ToString(OutXML)))
                    ErrDesc = "获取保存后的传出数据错误！";
                else
                {
                    // The saved row is expected at Data/Head/Row. Comm.getNodeValue takes its
                    // arguments by reference, so they are boxed into temporaries and the element
                    // is copied back afterwards.
                    myDOMEle = (IXMLDOMElement)myDOMDoc.selectSingleNode("Data/Head/Row");

                    object tempCast = myDOMEle;
                    object tempCast2 = "fchrItemID";
                    object tempCast3 = Comm.getNodeValue(ref tempCast, ref tempCast2);
                    myDOMEle = (IXMLDOMElement)tempCast;
                    fchrItemID = Conversions.ToString(tempCast3);

                    myPubClass = new ClsU8RMPublic();
                    // Stamps fdtmLastModifyDate on the Item row whose fchrItemID matches, using
                    // the already-open connection. Any message from the update lands in ErrDesc.
                    myPubClass.UpdateLastModifyTime(myConn, "Item", "fdtmLastModifyDate", "", "fchrItemID", fchrItemID, "", ref ErrDesc);

                    // The connection is closed after the timestamp update that needs it and before
                    // the commit vote.
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.CloseConnection(ref myConn);

                    myDOMDoc = null;
                    MyObj = null;
                    myDOMEle = null;

                    // Votes to commit the COM+ transaction; the method then returns null.
                    SetComplete();

                    return SaveItem;
                }

                // Reached only when OutXML did not parse. References are released, an error is
                // raised with the class label and the text "SaveReceipt Function", and the
                // transaction is voted to abort.
                myConn = null;
                myDOMDoc = null;
                MyObj = null;
                MyNodeList = null;
                myDOMEle = null;
                myDOMEle2 = null;

                string methodName2 = myUnhandledError;
                string tempCast4 = "SaveReceipt Function";
                UDRP_Helpers.RaiseError(ref methodName2, ref tempCast4);

                SetAbort();
            }
            catch (Exception exc)
            {
                // Catches exceptions from object creation, the connection, the late-bound calls
                // and the XML handling. The error is recorded in the VB project error state,
                // raised with the same labels as the parse-failure path, and the transaction is
                // aborted.
                ProjectData.SetProjectError(exc);

                myConn = null;
                myDOMDoc = null;
                MyObj = null;
                MyNodeList = null;
                myDOMEle = null;
                myDOMEle2 = null;

                string methodName2 = myUnhandledError;
                string tempCast4 = "SaveReceipt Function";
                UDRP_Helpers.RaiseError(ref methodName2, ref tempCast4);

                SetAbort();
                ProjectData.ClearProjectError();
            }

            return SaveItem;
        }

        /// <summary>
        /// Returns the stored image of one item. The root element of InXML carries an fchrItemID
        /// attribute. arrData receives the decoded bytes of the first matching ItemImage row, and
        /// OutXML receives a Data element with the file name and extension. Returns false when no
        /// row matches and null in every other case.
        /// </summary>
        public object Download(object UserInfo, object InXML, [Optional, DefaultParameterValue("")] ref object OutXML, [Optional, DefaultParameterValue("")] ref object ErrDesc, [Optional, DefaultParameterValue("")] ref object arrData)
        {
            object Download = default;
            ProjectData.ClearProjectError();

            try
            {
                DOMDocument myDOMDoc = new DOMDocumentClass();

                if (!myDOMDoc.loadXML(Conversions.ToString(InXML)))
                {
                    // Malformed XML returns null with a fixed ErrDesc message, before any
                    // connection work.
                    ErrDesc = "XML格式错误";

                    return Download;
                }

                DataTable dataTable;

                IXMLDOMElement XmlRoot;
                object FileName, Pos, FileType = null, fchrItemID;
                string sConnString, sSql;

                XmlRoot = myDOMDoc.documentElement;
                // Concatenating with an empty string turns a missing attribute, which getAttribute
                // returns as null, into an empty string.
                object tempCast = Operators.ConcatenateObject(XmlRoot.getAttribute("fchrItemID"), "");
                fchrItemID = tempCast;

                object MyLoginInfo = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""));
                {
                    var withBlock = MyLoginInfo;
                    object obj2 = withBlock;
                    string methodName = "getConn_NET";
                    object[] args = new object[]
                    {
                    UserInfo,
                    "",
                    "",
                    ErrDesc
                    };
                    object[] argsArray = args;
                    bool[] argsArrayBackUp = new bool[]
                    {
                    true,
                    false,
                    false,
                    true
                    };
                    object tempCast2 = NewLateBinding.LateGet(obj2, null, methodName, argsArray, null, null, argsArrayBackUp);
                    if (argsArrayBackUp[0])
                        UserInfo = RuntimeHelpers.GetObjectValue(args[0]);
                    if (argsArrayBackUp[3])
                        ErrDesc = RuntimeHelpers.GetObjectValue(args[3]);
                    sConnString = Conversions.ToString(tempCast2);
                }

                // A non-empty ErrDesc means no usable connection string, so the method returns
                // null without querying. This also happens when the caller passed in a non-empty
                // ErrDesc that getConn_NET left unchanged.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    return Download;

                // Single quotes in the id are doubled. For example, id ab'c gives where fchrItemID
                // = 'ab''c'.
                sSql = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject("select * from ItemImage where fchrItemID = '", Conversions.ToString(fchrItemID).Replace("'", "''")), "'"));
                dataTable = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(sConnString, sSql);

                if (dataTable.Rows.Count == 0)
                {
                    Download = false;

                    return Download;
                }

                // Only the first row is used. If fimgItemImage is not valid Base64 text,
                // FromBase64String throws FormatException and control goes to the catch block.
                arrData = Convert.FromBase64String(Conversions.ToString(dataTable.Rows[0]["fimgItemImage"]));

                FileName = dataTable.Rows[0]["fchrFileName"].ToString();

                // InStrRev returns the 1-based position of the last dot, or 0 if there is none.
                // For photo.jpg, Pos is 6 and Mid from 7 yields jpg. For photo, FileType stays
                // null and the attribute is written empty.
                Pos = Strings.InStrRev(Conversions.ToString(FileName), ".", -1, CompareMethod.Binary);

                if (Operators.ConditionalCompareObjectGreater(Pos, 0, false))
                    FileType = Strings.Mid(Conversions.ToString(FileName), Conversions.ToInteger(Operators.AddObject(Pos, 1)));

                // For photo.jpg this produces <Data fchrFileName = 'photo.jpg' FileType='jpg' />.
                OutXML = Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("<Data fchrFileName = '", FileName), "' FileType='"), FileType), "' />");
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);

                // ErrDesc takes the description from the VB Err object set from the exception. The
                // error is then raised with the label Download, and the method returns null.
                ErrDesc = Information.Err().Description;

                string methodName2 = myUnhandledError;
                string tempCast3 = "Download";
                UDRP_Helpers.RaiseError(ref methodName2, ref tempCast3);
                ProjectData.ClearProjectError();
            }

            return Download;
        }

        /// <summary>
        /// General form of Download. The root of InXML names the table (TAB), the id column (FID),
        /// the file-name column (FFN), the Base64 content column (FFB) and the id value (ID), or it
        /// supplies a full query in SQL. Returns false when no row is found and null otherwise.
        /// arrData and OutXML are filled as in Download.
        /// </summary>
        public object GetFile(object UserInfo, object InXML, [Optional, DefaultParameterValue("")] ref object OutXML, [Optional, DefaultParameterValue("")] ref object ErrDesc, [Optional, DefaultParameterValue("")] ref object arrData)
        {
            object GetFile = default;
            ProjectData.ClearProjectError();

            try
            {
                DOMDocument myDOMDoc = new DOMDocumentClass();

                if (!myDOMDoc.loadXML(Conversions.ToString(InXML)))
                {
                    ErrDesc = "XML格式错误";

                    return GetFile;
                }

                DataTable dataTable;

                IXMLDOMElement XmlRoot;
                object FID, FFN, FFB, Pos, FileType = null, ID;
                string sConnString, sSql;

                XmlRoot = myDOMDoc.documentElement;
                // Each attribute goes through the same null-to-empty concatenation. FTB holds the
                // TAB attribute.
                object tempCast = Operators.ConcatenateObject(XmlRoot.getAttribute("FID"), "");
                FID = tempCast;
                object tempCast2 = Operators.ConcatenateObject(XmlRoot.getAttribute("FFN"), "");
                FFN = tempCast2;
                object tempCast3 = Operators.ConcatenateObject(XmlRoot.getAttribute("FFB"), "");
                FFB = tempCast3;
                object tempCast4 = Operators.ConcatenateObject(XmlRoot.getAttribute("TAB"), "");
                object FTB = tempCast4;
                object SQL;
                object tempCast5 = Operators.ConcatenateObject(XmlRoot.getAttribute("SQL"), "");
                SQL = tempCast5;
                object tempCast6 = Operators.ConcatenateObject(XmlRoot.getAttribute("ID"), "");
                ID = tempCast6;

                object MyLoginInfo = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""));
                {
                    object withBlock = MyLoginInfo;
                    object methodName = "getConn_NET";
                    object[] args = new object[]
                    {
                    UserInfo,
                    "",
                    "",
                    ErrDesc
                    };
                    object[] argsArray = args;
                    bool[] argsArrayBackUp = new bool[]
                    {
                    true,
                    false,
                    false,
                    true
                    };
                    object tempCast7 = NewLateBinding.LateGet(withBlock, null, Conversions.ToString(methodName), argsArray, null, null, argsArrayBackUp);
                    if (argsArrayBackUp[0])
                        UserInfo = RuntimeHelpers.GetObjectValue(args[0]);
                    if (argsArrayBackUp[3])
                        ErrDesc = RuntimeHelpers.GetObjectValue(args[3]);
                    sConnString = Conversions.ToString(tempCast7);
                }

                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                    return GetFile;

                // A non-empty SQL attribute is used as written; otherwise the query is built from
                // the other attributes. For example, FFN=fchrFileName, FFB=fimgItemImage,
                // TAB=ItemImage, FID=fchrItemID and ID=A1 give select fchrFileName, fimgItemImage
                // from ItemImage where fchrItemID = 'A1'.
                if (Operators.ConditionalCompareObjectNotEqual(SQL, "", false))
                {
                    sSql = Conversions.ToString(SQL);
                }
                else
                {
                    sSql = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("select ", FFN), ", "), FFB), " from "), FTB), " where "), FID), " = '"), Conversions.ToString(ID).Replace("'", "''")), "'"));
                }

                dataTable = UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.GetTable(sConnString, sSql);

                if (dataTable.Rows.Count == 0)
                {
                    GetFile = false;
                    return GetFile;
                }

                // Columns are read by name through a late-bound Item call on the DataRow. FFB and
                // FFN must therefore name columns in the result even when SQL is supplied; a
                // missing column throws into the catch block.
                arrData = Convert.FromBase64String(Conversions.ToString(NewLateBinding.LateGet(dataTable.Rows[0], null, "Item", new object[] { RuntimeHelpers.GetObjectValue(FFB) }, null, null, null)));

                string FileName = NewLateBinding.LateGet(dataTable.Rows[0], null, "Item", new object[] { RuntimeHelpers.GetObjectValue(FFN) }, null, null, null).ToString();

                Pos = Strings.InStrRev(Conversions.ToString(FileName), ".", -1, CompareMethod.Binary);

                if (Operators.ConditionalCompareObjectGreater(Pos, 0, false))
                    FileType = Strings.Mid(Conversions.ToString(FileName), Conversions.ToInteger(Operators.AddObject(Pos, 1)));

                OutXML = Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject("<Data fchrFileName = '", FileName), "' FileType='"), FileType), "' />");
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);

                ErrDesc = Information.Err().Description;

                string methodName2 = myUnhandledError;
                string tempCast3 = "GetFile";
                UDRP_Helpers.RaiseError(ref methodName2, ref tempCast3);
                ProjectData.ClearProjectError();
            }

            return GetFile;
        }

        protected override void Activate()
        {

        }

        /// <summary>
        /// Returns false, so COM+ does not keep deactivated instances in an object pool.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool CanBePooled = default;
            return CanBePooled;
        }

        protected override void Deactivate()
        {
            
        }

        /// <summary>
        /// The abort vote is cast only inside a COM+ transaction and is skipped otherwise.
        /// </summary>
        void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
                ContextUtil.SetAbort();
        }

        /// <summary>
        /// The commit vote follows the same rule as SetAbort.
        /// </summary>
        void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
                ContextUtil.SetComplete();
        }

        public ClsItem()
        {

        }

        /// <summary>
        /// Dispatch interface through which COM clients call this class. The DispIds fix the member
        /// identifiers that clients bind to, so renumbering them changes what existing callers
        /// invoke.
        /// </summary>
        [Guid("372DE352-9AC5-4E6C-AAEE-E1FC1CF38B34"), ComVisible(true)]
        public interface _ClsItem
        {
            [DispId(1)]
            object SaveItem(string UserInfo, object strInXml, ref object OutXML, ref object ErrDesc);
            [DispId(2)]
            object SetPara(object UserInfo, [Optional, DefaultParameterValue("")] ref object errdesc, [Optional, DefaultParameterValue("")] ref object inXmlData, [Optional, DefaultParameterValue("")] ref object outXmlData);
            [DispId(3)]
            object SetSysPara(object UserInfo, [Optional, DefaultParameterValue("")] ref object errdesc, [Optional, DefaultParameterValue("")] ref object inXmlData, [Optional, DefaultParameterValue("")] ref object outXmlData);
            [DispId(4)]
            object SysStartUp(object UserInfo, [Optional, DefaultParameterValue("")] ref object errdesc, [Optional, DefaultParameterValue("")] ref object inXmlData, [Optional, DefaultParameterValue("")] ref object outXmlData);
            [DispId(5)]
            object SysStartUp_891(object UserInfo, [Optional, DefaultParameterValue("")] ref object errdesc, [Optional, DefaultParameterValue("")] ref object inXmlData, [Optional, DefaultParameterValue("")] ref object outXmlData);
            [DispId(6)]
            object Download(object UserInfo, object InXML, [Optional, DefaultParameterValue("")] ref object OutXML, [Optional, DefaultParameterValue("")] ref object ErrDesc, [Optional, DefaultParameterValue("")] ref object arrData);
            [DispId(7)]
            object GetFile(object UserInfo, object InXML, [Optional, DefaultParameterValue("")] ref object OutXML, [Optional, DefaultParameterValue("")] ref object ErrDesc, [Optional, DefaultParameterValue("")] ref object arrData);
        }
    }
}

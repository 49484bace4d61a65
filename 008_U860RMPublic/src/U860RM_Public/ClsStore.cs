/*
 * Implements a COM+ serviced component that maintains store records and the rows tied to them:
 * duplicate checks on code and name, licence-count checks, default data rights, enable flags,
 * deletion guards and timestamps, plus saving system settings. Every call runs in a required
 * transaction; helpers vote through SetComplete or SetAbort, and those votes are cast only when a
 * COM+ transaction is present. Most private helpers take an open ADO connection, build SQL text
 * with values quoted by SqlValue, run it through an ADODB.Command and report problems through a
 * by-reference error string, not exceptions. SaveSysSetting opens its own SqlConnection from the
 * login object and hands the XML to a late-bound save object, while SaveSysSettingAssociate works
 * on a connection the caller owns.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using MSXML2;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public.U860RM_Public {
    #region U860RM_Public.ClsStore

    [ClassInterface(ClassInterfaceType.None)]

    [ComClass("34153D79-CEB5-42CD-BBC9-7038B125FC62", "3BA15F0F-C54D-4AF7-A9E0-2B40B5F8458F", "34153D79-CEB5-42CD-BBC9-7038B125FC62")]

    [ProgId("U860RM_Public.ClsStore")]

    [System.EnterpriseServices.Transaction(System.EnterpriseServices.TransactionOption.Required)]

    [Guid("34153D79-CEB5-42CD-BBC9-7038B125FC62")]
    public partial class ClsStore : System.EnterpriseServices.ServicedComponent, ClsStore._ClsStore
    {
        /// <summary>
        /// ClassId and EventsId repeat the class Guid given in the attributes above, and
        /// InterfaceId repeats the Guid of _ClsStore; if one changes, the matching attribute must
        /// change with it.
        /// </summary>
        public const string ClassId = "34153D79-CEB5-42CD-BBC9-7038B125FC62";
        public const string InterfaceId = "3BA15F0F-C54D-4AF7-A9E0-2B40B5F8458F";
        public const string EventsId = "34153D79-CEB5-42CD-BBC9-7038B125FC62";
        private const string ErrUnknown = "未知错误";
        /// <summary>
        /// Used as the error source in every RaiseError call in this class, so raised errors name
        /// this component.
        /// </summary>
        private const string myUnhandledError = "U860RM_Public.ClsStore";

        #region 检测授权用户数量是否超过锁规定的客户端个数：VerifyAccredit
        /// <summary>
        /// Returns true only when the licence lookup reports no error and the enabled-store count
        /// is still under the licensed limit. A limit of 0 from ClsDog is treated as 2. For
        /// example, a limit of 5 with 5 enabled stores fails, because VerifyUserNumber needs the
        /// count to be strictly below the limit. OpTye changes only the wording of the refusal
        /// message.
        /// </summary>
        private bool VerifyAccredit(ADODB.Connection Conn, string AccountID, string OpTye, ref string strErr)
        {
            // 声明变量
            bool VerifyAccredit = false;
            int DogNum = 0;
            ClsDog myDog;
            string errSource;
            string errText;

            try
            {

                // 首先检验加密锁是否合法
                DogNum = 0;
                myDog = new ClsDog();
                // GetUserNumber reports a failure through strErr, so the empty-string check below
                // is what separates a valid limit from a failed lookup.
                DogNum = myDog.GetUserNumber(Conn, AccountID, ref strErr);
                if (Strings.Trim(strErr) == "")
                {
                    if (DogNum == 0)
                    {
                        // A limit of 0 becomes 2. With one enabled store the check passes; with
                        // two it fails.
                        DogNum = 2;
                    }

                    VerifyAccredit = this.VerifyUserNumber(Conn, AccountID, DogNum, ref strErr);
                    if (!VerifyAccredit)
                    {
                        // Binary compare, so only the exact text "Add" selects the "cannot add"
                        // message; any other value, including "add", selects the "cannot enable"
                        // message.
                        if (Operators.CompareString(OpTye, "Add", false) == 0)
                        {
                            strErr = "已经达到授权用户数量，不能增加新的门店，请与供应商联系!";
                        }
                        else
                        {
                            strErr = "已经达到授权用户数量，不能启用门店，请与供应商联系!";
                        }
                    }
                    else
                    {
                        // The success path is the only place here that votes commit. It returns
                        // straight away, so the error reporting below never runs for it.
                        this.SetComplete();
                        myDog = null;
                        return true;
                    }
                }


                // Reached when the licence lookup set strErr or the limit is exhausted. strErr
                // keeps the specific message if one is already set, and it is filled from the VB
                // Err object only when still blank.
                myDog = null;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = Information.Err().Description;
                }
                VerifyAccredit = false;
                errSource = myUnhandledError;
                errText = "VerifyAccredit Function";
                UDRP_Helpers.RaiseError(ref errSource, ref errText);

            }
            catch (Exception ex)
            {
                // SetProjectError loads the exception into the VB Err object, which is why
                // Information.Err().Description below yields the exception text; ClearProjectError
                // resets it afterwards.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myDog = null;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = Information.Err().Description;
                }
                VerifyAccredit = false;
                errSource = myUnhandledError;
                errText = "VerifyAccredit Function";
                UDRP_Helpers.RaiseError(ref errSource, ref errText);
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }


            return VerifyAccredit;
        }
        #endregion

        #region 检查重复记录：verifyPK
        /// <summary>
        /// Checks whether another store in the same account already uses the given code or the
        /// given name. Two separate queries are needed so the message can say which field clashes.
        /// An empty ID means a new record, so every row counts; a non-empty ID leaves that store's
        /// own row out, so saving an edit with unchanged values does not report itself as a
        /// duplicate. Returns true only when neither value is taken.
        /// </summary>
        private bool verifyPK(ADODB.Connection Conn, string AccountID, string ID, string Code, string Name, ref string strErr)
        {
            // 声明变量
            bool verifyPK = false;
            string strSQL;
            ADODB.Command myCmd;
            ADODB.Recordset myRs = null;
            bool Code_Exist = false;
            bool Name_Exist = false;
            object RecordsAffected;
            object Parameters;

            try
            {

                myCmd = new ADODB.Command();
                // Binary compare against "", so a null ID goes to the other branch and is quoted
                // as an empty ID by SqlValue.
                if (Operators.CompareString(ID, "", false) == 0)
                {
                    strSQL = "Select top 1 fchrStoreDefineID FROM StoreDefine WITH (NOLOCK) WHERE fchrStoreCode='" + SqlValue(Code) + "'";
                }
                else
                {
                    strSQL = "Select top 1 fchrStoreDefineID FROM StoreDefine WITH (NOLOCK) WHERE fchrStoreDefineID<>'" + SqlValue(ID) + "' AND fchrStoreCode='" + SqlValue(Code) + "'";
                }
                // The account filter is appended after either WHERE form, so both variants are
                // scoped to AccountID.
                strSQL = strSQL + " AND fchrAccountID='" + SqlValue(AccountID) + "'";

                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myRs = myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                // Any returned row means the code is already taken; top 1 is enough because only
                // existence matters.
                if (myRs.EOF)
                {
                    Code_Exist = false;
                }
                else
                {
                    Code_Exist = true;
                }


                if (Operators.CompareString(ID, "", false) == 0)
                {
                    strSQL = "Select top 1 fchrStoreDefineID FROM StoreDefine WITH (NOLOCK) WHERE fchrStoreName='" + SqlValue(Name) + "'";
                }
                else
                {
                    strSQL = "Select top 1 fchrStoreDefineID FROM StoreDefine WITH (NOLOCK) WHERE fchrStoreDefineID<>'" + SqlValue(ID) + "' AND fchrStoreName='" + SqlValue(Name) + "'";
                }
                strSQL = strSQL + " AND fchrAccountID='" + SqlValue(AccountID) + "'";


                // The second query reuses the same command object, so its ActiveConnection is
                // still set from the first query.
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myRs = myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                if (myRs.EOF)
                {
                    Name_Exist = false;
                }
                else
                {
                    Name_Exist = true;
                }

                myCmd = null;
                myRs = null;
                // The four flag combinations each choose an outcome: both taken, code only, name
                // only, or neither. Only the last one returns true. The three duplicate cases fall
                // through to the lines below with strErr already set, so the generic
                // internal-error text is not used for them.
                if (Code_Exist && Name_Exist)
                {
                    verifyPK = false;
                    strErr = "编码和名称重复，请重新输入！";
                }
                else
                {
                    if (Code_Exist && !Name_Exist)
                    {
                        verifyPK = false;
                        strErr = "编码重复，请重新输入！";
                    }
                    else
                    {
                        if (!Code_Exist && Name_Exist)
                        {
                            verifyPK = false;
                            strErr = "名称重复，请重新输入！";
                        }
                        else
                        {
                            if (!Code_Exist && !Name_Exist)
                            {
                                verifyPK = true;
                            }
                            return verifyPK;
                        }
                    }
                }

                myCmd = null;
                myRs = null;


                // For the duplicate cases strErr is already non-empty, so the internal-error text
                // is applied only if a message is somehow still blank.
                verifyPK = false;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断名称是否重复失败！\r\n详细信息：" + Information.Err().Description;
                }

            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                myRs = null;
                verifyPK = false;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断名称是否重复失败！\r\n详细信息：" + Information.Err().Description;
                }
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }


            return verifyPK;
        }
        #endregion

        #region 检验门店数量是否超过授权数量
        /// <summary>
        /// Counts enabled stores (fbitUsed non-zero) in the whole StoreDefine table, with no
        /// account filter, and returns true only when that count is strictly below DogNum. For
        /// example, DogNum 3 with 2 enabled stores returns true, and with 3 it returns false. Casts
        /// no transaction vote. On an exception it returns false and sets strErr only when the
        /// caller left it blank.
        /// </summary>
        private bool VerifyUserNumber(ADODB.Connection Conn, string AccountID, int DogNum, ref string strErr)
        {
            // 声明变量
            bool VerifyUserNumber = false;
            ADODB.Command myCmd;
            int NumberInUse;
            ADODB.Recordset myRs = null;
            string strSQL;
            object RecordsAffected;
            object Parameters;

            //判断是否超过合同约定的数量
            try
            {
                myCmd = new ADODB.Command();
                strSQL = "Select Count(*) FROM StoreDefine WITH (NOLOCK) WHERE fbitUsed<>0";
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myRs = myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                // Count(*) normally returns one row; the EOF case treats a missing row as zero
                // stores in use.
                if (myRs.EOF == true)
                {
                    NumberInUse = 0;
                }
                else
                {
                    NumberInUse = System.Convert.ToInt32(myRs.Fields[0].Value);
                }

                if (NumberInUse >= DogNum)
                {
                    VerifyUserNumber = false;
                }
                else
                {
                    VerifyUserNumber = true;
                }

                myCmd = null;
                myRs = null;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                myRs = null;
                VerifyUserNumber = false;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断门店数量是否超过授权失败！\r\n详细信息：" + Information.Err().Description;
                }
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return VerifyUserNumber;
        }
        #endregion

        #region 增加默认数据权限
        /// <summary>
        /// Grants rights on a new store in one two-statement batch, so both inserts run through a
        /// single Execute. The first statement gives the acting operator a right row. The second
        /// adds one for every operator of the account whose fbitAccount is 1, leaving out the
        /// acting operator so that operator does not get a second row. '001' is the data type these
        /// store rights use, and DeleteRecord removes rows of the same type. Unlike its siblings,
        /// the error parameter here is an object.
        /// </summary>
        private bool AddDefaultDataRightOfStore(ADODB.Connection Conn, string StoreID, string OperatorID, string AccountID, ref object strErr)
        {
            // 增加默认数据权限：AddDefaultDataRightOfStore
            // 声明变量
            bool AddDefaultDataRightOfStore;
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                // 先增加该操作员自己的权限  
                strSQL = "INSERT INTO dbo.DataRight(fchrDataRightID,fchrDataID,fchrOperatorID,fchrDataType)\r\n";
                strSQL = strSQL + "VALUES(NEWID(),'" + SqlValue(StoreID) + "','" + SqlValue(OperatorID) + "','001')\r\n";

                //将所有系统管理员增加给该门店的数据权限
                strSQL = strSQL + "INSERT INTO dbo.DataRight(fchrDataRightID,fchrDataID,fchrOperatorID,fchrDataType)\r\n";
                // NEWID() is evaluated per row, so each inserted right gets its own key.
                strSQL = strSQL + "SELECT NEWID(),'" + SqlValue(StoreID) + "',fchrOperatorID,'001' FROM dbo.Operator WHERE fchrOrgID='" + SqlValue(AccountID) + "' AND fbitAccount=1 AND fchrOperatorID<>'" + SqlValue(OperatorID) + "'";

                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;
                AddDefaultDataRightOfStore = true;
                this.SetComplete();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                AddDefaultDataRightOfStore = false;
                strErr = "内部错误：添加默认门店数据权限失败！\r\n详细信息：" + Information.Err().Description;
                this.SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return AddDefaultDataRightOfStore;
        }
        #endregion

        #region 删除数据
        /// <summary>
        /// Removes the store's '001' data-right rows and then the StoreDefine row, both in one
        /// batch. StrWhere is appended verbatim after the second statement, so it narrows only the
        /// StoreDefine delete; the data-right delete always runs on the ID alone. Votes commit on
        /// success and abort on failure.
        /// </summary>
        private bool DeleteRecord(ADODB.Connection Conn, string ID, string StrWhere, ref string strErr)
        {
            // 声明变量
            bool DeleteRecord;
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                strSQL = "delete from dataright where fchrdatatype = '001' and fchrdataid ='" + SqlValue(ID) + "';DELETE FROM StoreDefine WHERE fchrStoreDefineID='" + SqlValue(ID) + "'";
                // StrWhere must be a complete SQL condition without a leading AND; a blank or
                // whitespace value adds nothing.
                if (Strings.Trim(StrWhere) != "")
                {
                    strSQL = strSQL + " AND " + StrWhere;
                }
                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;
                DeleteRecord = true;
                this.SetComplete();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                DeleteRecord = false;
                strErr = "内部错误：数据删除失败！\r\n详细信息：" + Information.Err().Description;
                this.SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return DeleteRecord;
        }
        #endregion

        #region 设置使用标志
        /// <summary>
        /// Only the exact string "1" enables the store; anything else, including null or "true",
        /// writes 0. Both branches also stamp fdtmLastModifyTime, and the update is limited to the
        /// given account.
        /// </summary>
        private bool SetUseFlag(ADODB.Connection Conn, string AccountID, string StoreID, string UseFlag, ref string strErr)
        {
            // 声明变量
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                if (Operators.CompareString(UseFlag, "1", false) == 0)
                {
                    strSQL = "UPDATE StoreDefine SET fbitUsed = 1, fdtmLastModifyTime = getdate() WHERE fchrAccountID='" + SqlValue(AccountID) + "' AND fchrStoreDefineID='" + SqlValue(StoreID) + "'; ";
                }
                else
                {
                    strSQL = "UPDATE StoreDefine SET fbitUsed = 0, fdtmLastModifyTime = getdate() WHERE fchrAccountID='" + SqlValue(AccountID) + "' AND fchrStoreDefineID='" + SqlValue(StoreID) + "'; ";
                }
                // Also touches the timestamp of every store that lists this store as adjacent, so
                // those store records show a new modification time as well.
                strSQL = strSQL + "\r\nupdate StoreDefine SET fdtmLastModifyTime = getdate() WHERE fchrAccountID='" + SqlValue(AccountID) + "' AND fchrStoreDefineID in (select fchrStoreID from AdjacentStore where fchrAdjacentStoreID = '" + SqlValue(StoreID) + "'); ";


                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;

                this.SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                strErr = "内部错误：设置门店启用标志失败！\r\n详细信息：" + Information.Err().Description;
                this.SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion 

        #region 判断门店是否输出过
        /// <summary>
        /// Returns true when the store has no DistributeData rows (optionally filtered further by
        /// the raw StrWhere condition), which is the case in which the store may be deleted. Any
        /// matching row gives false with a "already distributed" message. Casts no transaction
        /// vote.
        /// </summary>
        private bool IfExported(ADODB.Connection Conn, string ID, string StrWhere, ref string strErr)
        {
            // 声明变量
            bool IfExported;
            string strSQL;
            ADODB.Command myCmd;
            ADODB.Recordset myRs;
            object RecordsAffected;
            object Parameters;

            try
            {
                strSQL = "Select * FROM DistributeData WITH (NOLOCK) WHERE fchrStoreID='" + SqlValue(ID) + "' ";
                if (Strings.Trim(StrWhere) != "")
                {
                    strSQL = strSQL + " AND " + StrWhere;
                }
                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myRs = myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                // Only existence matters, but Select * fetches full rows; the result is used
                // solely through EOF.
                if (!myRs.EOF)
                {
                    IfExported = false;
                    strErr = "门店已经被分配使用，无法删除！";
                }
                else
                {
                    // The "no rows" case returns straight away, so the error handling below
                    // applies only to the "already distributed" case.
                    IfExported = true;
                    myCmd = null;
                    myRs = null;
                    return IfExported;
                }

                myCmd = null;
                myRs = null;


                IfExported = false;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断是否可以删除失败！\r\n详细信息：" + Information.Err().Description;
                }
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                myRs = null;
                IfExported = false;
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：判断是否可以删除失败！\r\n详细信息：" + Information.Err().Description;
                }
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return IfExported;
        }
        #endregion

        #region 设置客户启用标志
        /// <summary>
        /// Writes NewFlag as text into Customer.fbitIsUsed for one customer of the account. No
        /// check is made on its value. Casts no transaction vote of its own; success or failure is
        /// reported only through the return value and strErr.
        /// </summary>
        private bool SetCustomerUseFlag(ADODB.Connection Conn, string AccountID, string CustomerID, string NewFlag, ref string strErr)
        {
            // 声明变量
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                strSQL = "Update Customer Set fbitIsUsed='" + SqlValue(NewFlag) + "' Where fchrAccountID='" + SqlValue(AccountID) + "' AND fchrCustomerId='" + SqlValue(CustomerID) + "'";

                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;

                return true;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                strErr = "内部错误：设置客户使用状态失败！\r\n详细信息：" + Information.Err().Description;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion

        #region 设置仓库启用标志
        /// <summary>
        /// Sets the warehouse flag and timestamp, but only on rows whose fbitIsUsed is not already
        /// 1. A warehouse already marked used keeps its flag, so passing '0' cannot clear it here;
        /// UpdateUseFlag is the method in this class that resets warehouses to 0.
        /// </summary>
        private bool SetWarehouseUseFlag(ADODB.Connection Conn, string AccountID, string WarehouseID, string NewFlag, ref string strErr)
        {
            // 声明变量
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                // Because of the fbitIsUsed<>1 filter the statement can succeed while changing no
                // row, and the method still returns true.
                strSQL = "Update Warehouse Set fbitIsUsed='" + SqlValue(NewFlag) + "',fdtmLastModifyTime=getdate() Where fchrAccountID='"
                    + SqlValue(AccountID) + "' AND fchrWarehouseID='" + SqlValue(WarehouseID) + "' and fbitIsUsed<>1";

                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;

                return true;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                strErr = "内部错误：设置仓库使用状态失败！\r\n详细信息：" + Information.Err().Description;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion

        #region 设置客户收货地址启用标志
        /// <summary>
        /// Updates the flag of one receive address, matched on account, customer and address ID
        /// together. Casts no transaction vote and reports failure only through the return value
        /// and strErr.
        /// </summary>
        private bool SetAddressUseFlag(ADODB.Connection Conn, string AccountID, string CustomerID, string AddressID, string NewFlag, ref string strErr)
        {
            // 声明变量
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                strSQL = "Update CustomerReceiveAddress Set fbitIsUsed='" + SqlValue(NewFlag) + "' Where fchrAccountID='"
                    + SqlValue(AccountID) + "' AND fchrCustomerId='" + SqlValue(CustomerID) + "' AND fchrAddressID='" + SqlValue(AddressID) + "'";

                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;

                return true;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                strErr = "内部错误：设置客户收货地址状态失败！\r\n详细信息：" + Information.Err().Description;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion

        #region 更新仓库和客户收货地址的使用状态
        /// <summary>
        /// Resets to '0' every warehouse and every customer receive address of the account that no
        /// StoreDefine row of that account still references. Both updates go in one batch. It never
        /// sets any flag to 1, so it only clears flags left behind when stores stop using them.
        /// </summary>
        private bool UpdateUseFlag(ADODB.Connection Conn, string AccountID, ref string strErr)
        {
            // 声明变量
            ADODB.Command myCmd;
            string strSQL;
            object RecordsAffected;
            object Parameters;

            try
            {

                //更新仓库的状态
                strSQL = "UPDATE warehouse SET fbitIsUsed='0' WHERE fchrAccountID='" + SqlValue(AccountID) + "'"
                    + " AND fchrWarehouseID NOT IN (SELECT DISTINCT fchrWarehouseID FROM StoreDefine "
                    + "WHERE fchrAccountID='" + SqlValue(AccountID) + "'  AND fchrWarehouseID IS NOT NULL) ";

                //更新客户收货地址的状态
                strSQL = strSQL + "UPDATE CustomerReceiveAddress SET fbitIsUsed='0' WHERE fchrAccountID='"
                    + SqlValue(AccountID) + "'"
                    + " AND fchrAddressID NOT IN (SELECT DISTINCT fchrCusReceiveAddressID FROM StoreDefine "
                    + "WHERE fchrAccountID='" + SqlValue(AccountID) + "'  AND fchrCusReceiveAddressID IS NOT NULL) ";

                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;

                return true;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                strErr = "内部错误：设置客户收货地址和仓库的使用状态失败！\r\n详细信息：" + Information.Err().Description;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion

        #region 设置默认结算方式
        /// <summary>
        /// Runs the stored procedure with the account and settle-style IDs through Conn.Execute,
        /// not a Command object. Any entry left in the connection's Errors collection counts as
        /// failure, and the first entry's description is reported. Returns true only when that
        /// collection is empty.
        /// </summary>
        private bool SetDefaultSS(ADODB.Connection Conn, string AccountID, string SettleStyleID, ref string strErr)
        {
            // 声明变量
            string strSQL;
            object RecordAffect;

            try
            {
                strSQL = "exec dt_U8RM_SetDefaultSettleStyle '" + SqlValue(AccountID) + "', '" + SqlValue(SettleStyleID) + "'";
                Conn.Execute(strSQL, out RecordAffect, -1);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：设置默认结算方式失败！\r\n详细信息：" + Conn.Errors[0].Description;
                }
                else
                {
                    return true;
                }

                // Reached only after the Errors branch has already filled strErr, so this fallback
                // does nothing unless the description was blank.
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：设置默认结算方式失败！\r\n详细信息：" + Information.Err().Description;
                }
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：设置默认结算方式失败！\r\n详细信息：" + Information.Err().Description;
                }
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion



        protected override void Activate()
        {
        }

        /// <summary>
        /// Returning false keeps COM+ from pooling instances, so each activation gets a fresh
        /// object.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool CanBePooled = false;
            return CanBePooled;
        }

        protected override void Deactivate()
        {
        }

        #region 提交、回滚事务



        /// <summary>
        /// Votes abort only when the object is running inside a COM+ transaction; outside one, the
        /// call does nothing.
        /// </summary>
        private void SetAbort()
        {
            if (System.EnterpriseServices.ContextUtil.IsInTransaction)
            {
                System.EnterpriseServices.ContextUtil.SetAbort();
            }
        }

        /// <summary>
        /// Votes commit under the same rule: only inside a COM+ transaction, otherwise it does
        /// nothing.
        /// </summary>
        private void SetComplete()
        {
            if (System.EnterpriseServices.ContextUtil.IsInTransaction)
            {
                System.EnterpriseServices.ContextUtil.SetComplete();
            }
        }
        #endregion

        #region SQL 字符串转义
        /// <summary>
        /// Doubles every single quote so the value can sit inside a quoted SQL literal, and turns
        /// null into an empty string. For example, a'b becomes a''b and gives the literal 'a''b'.
        /// It does not touch any other character.
        /// </summary>
        private static string SqlValue(string Value)
        {
            return Value == null ? "" : Value.Replace("'", "''");
        }
        #endregion

        #region 系统参数设置
        /// <summary>
        /// 系统参数设置
        /// </summary>
        public object SaveSysSetting(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            // Never assigned, so the method returns null; results travel back through strOutXML
            // and ErrDesc.
            object functionReturnValue = null;

            ClsReceipt myReceipt = null;
            ClsU8RMPublic myPl = null;
            SqlConnection Cnn = null;

            int ii = 0;
            short lastIndex;
            bool bl = false;

            string OrgID = "";
            object mySave = null;
            object node = null;
            IXMLDOMNodeList nodelist = null;
            DOMDocumentClass oDom = null;
            IXMLDOMElement IDOMElementTmp = null;
            IXMLDOMElement node1 = null;
            string TableParm;
            object LoginDom = null;
            object[] paramArray;
            object[] argArgs;
            bool[] argCopyBack;
            string strTmp;
            string errSource;
            string errText;

            try
            {
                // Both helper objects are created late-bound by ProgID, so their methods are
                // reached only through NewLateBinding calls below.
                mySave = Interaction.CreateObject("U8DRP_Template.SaveC", "");
                myReceipt = new ClsReceipt();
                oDom = new DOMDocumentClass();

                LoginDom = Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", "");
                if (!oDom.loadXML(Conversions.ToString(strInXml)))
                {
                    ErrDesc = "传入的参数错误！";
                }
                else
                {
                    paramArray = new object[4];
                    paramArray[0] = UserInfo;
                    paramArray[1] = "";
                    paramArray[2] = "";
                    paramArray[3] = ErrDesc;
                    argCopyBack = new bool[] { true, false, false, true };
                    argArgs = paramArray;
                    // getConn_NET receives UserInfo and ErrDesc by reference, as the copy-back
                    // flags true for slots 0 and 3 show. The values it writes back are copied into
                    // the locals below, and its return value is the connection string used to open
                    // Cnn.
                    object tempLateGet = NewLateBinding.LateGet(LoginDom, null, "getConn_NET", argArgs, null, null, argCopyBack);
                    if (argCopyBack[0])
                    {
                        UserInfo = Conversions.ToString(argArgs[0]);
                    }
                    if (argCopyBack[3])
                    {
                        ErrDesc = argArgs[3];
                    }
                    strTmp = Conversions.ToString(tempLateGet);
                    Cnn = UDataProvider.GetConnection(strTmp);
                    UDataProvider.OpenConnection(ref Cnn);

                    // Every later step is nested under "ErrDesc is still empty", so the first
                    // reported error skips the remaining work and goes straight to the abort path.
                    if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                    {

                        string tempRefParam = Conversions.ToString(ErrDesc);
                        OrgID = UDRP_Helpers.GetOrgID(UserInfo, ref tempRefParam);
                        ErrDesc = tempRefParam;
                        if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                        {
                            // When the input is wrapped in root/Data, the document is reloaded
                            // from that element alone, so the Data/... paths below work for both
                            // wrapped and unwrapped input.
                            IDOMElementTmp = (IXMLDOMElement)oDom.selectSingleNode("root/Data");
                            if (IDOMElementTmp != null)
                            {
                                oDom.loadXML(IDOMElementTmp.xml);
                            }

                            // Every fchrAccountID element anywhere in the document gets the
                            // caller's organisation ID, replacing whatever account the client
                            // sent.
                            nodelist = oDom.getElementsByTagName("fchrAccountID");
                            // An empty list gives -1 and the loop does not run. The checked cast
                            // to short throws on more than 32768 elements, and that exception is
                            // handled by the catch block below.
                            lastIndex = checked((short)(nodelist.length - 1));
                            for (ii = 0; ii <= lastIndex; ii++)
                            {
                                node1 = (IXMLDOMElement)nodelist[ii];
                                node1.setAttribute("Value", OrgID);
                            }

                            node1 = (IXMLDOMElement)oDom.selectSingleNode("Data/Head/Row/fchrParamterID");
                            // An absent Value attribute comes back as DBNull and becomes an empty
                            // string. IIf evaluates both arguments, so getAttribute is called
                            // twice.
                            TableParm = Conversions.ToString(Interaction.IIf(Information.IsDBNull(node1.getAttribute("Value")), "", node1.getAttribute("Value")));
                            node = oDom.selectSingleNode("Data/Head/Row");
                            // Counts fdtmLastModifyTime children of the head row. If none exist, a
                            // new element (node type 1) carrying the current time is appended;
                            // otherwise the existing element's Value is overwritten. Either way,
                            // the saved row carries a fresh timestamp.
                            if (Operators.ConditionalCompareObjectEqual(NewLateBinding.LateGet(NewLateBinding.LateGet(node, null, "getElementsByTagName", new object[] { "fdtmLastModifyTime" }, null, null, null), null, "length", new object[0], null, null, null), 0, false))
                            {
                                node1 = (IXMLDOMElement)oDom.createNode(1, "fdtmLastModifyTime", "");
                                node1.setAttribute("Value", UDRP_Helpers.getMSElTime());
                                paramArray = new object[] { node1 };

                                argArgs = paramArray;
                                argCopyBack = new bool[] { true };
                                NewLateBinding.LateCall(node, null, "appendChild", argArgs, null, null, argCopyBack, true);
                                if (argCopyBack[0])
                                {
                                    node1 = (IXMLDOMElement)Conversions.ChangeType(argArgs[0], typeof(IXMLDOMElement));
                                }

                            }
                            else
                            {
                                NewLateBinding.LateCall(NewLateBinding.LateGet(node, null, "selectSingleNode", new object[] { "./fdtmLastModifyTime" }, null, null, null), null, "setAttribute", new object[] { "Value", UDRP_Helpers.getMSElTime() }, null, null, null, true);
                            }
                            // Save receives UserInfo, the rewritten XML, strOutXML and ErrDesc.
                            // The copy-back flags return slots 0, 2 and 3, so the output XML and
                            // any error reach the caller's by-reference parameters.
                            paramArray = new object[] { UserInfo, oDom.xml, strOutXML, ErrDesc };

                            argArgs = paramArray;
                            argCopyBack = new bool[] { true, false, true, true };
                            NewLateBinding.LateCall(mySave, null, "Save", argArgs, null, null, argCopyBack, true);
                            if (argCopyBack[0])
                            {
                                UserInfo = (string)Conversions.ChangeType(argArgs[0], typeof(string));
                            }
                            if (argCopyBack[2])
                            {
                                strOutXML = argArgs[2];
                            }
                            if (argCopyBack[3])
                            {
                                ErrDesc = argArgs[3];
                            }
                            if (Operators.ConditionalCompareObjectEqual(ErrDesc, "", false))
                            {
                                // The saved output is parsed again to read the parameter ID that
                                // was actually stored; that ID selects the Setting row whose
                                // timestamp UpdateLastModifyTime refreshes.
                                if (!oDom.loadXML(Conversions.ToString(strOutXML)))
                                {
                                    ErrDesc = "获取保存后的传出数据错误！";
                                }
                                else
                                {
                                    node1 = (IXMLDOMElement)oDom.selectSingleNode("Data/Head/Row/fchrParamterID");
                                    TableParm = Conversions.ToString(Interaction.IIf(Information.IsDBNull(node1.getAttribute("Value")), "", node1.getAttribute("Value")));

                                    myPl = new ClsU8RMPublic();
                                    // ErrDesc is passed by reference, so an error written by
                                    // UpdateLastModifyTime leads to the abort branch below.
                                    bl = myPl.UpdateLastModifyTime(Cnn, "Setting", "fdtmLastModifyTime", "", "fchrParamterID", TableParm, "", ref ErrDesc);
                                }
                            }
                        }
                    }
                }

                UDataProvider.CloseConnection(ref Cnn);

                mySave = null;
                node1 = null;
                node = null;
                nodelist = null;
                IDOMElementTmp = null;

                // A non-empty ErrDesc from any step aborts the transaction and raises an error
                // whose text is the function name followed by ErrDesc; an empty one commits.
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    this.SetAbort();
                    errSource = myUnhandledError;
                    errText = Conversions.ToString(Operators.AddObject("SaveSysSetting Function", ErrDesc));
                    UDRP_Helpers.RaiseError(ref errSource, ref errText);
                }
                else
                {
                    this.SetComplete();
                }
                oDom = null;
            }
            catch (Exception ex)
            {
                // Any exception replaces ErrDesc with the exception description, raises the error
                // and votes abort.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                Cnn = null;
                oDom = null;
                mySave = null;
                nodelist = null;
                node1 = null;
                IDOMElementTmp = null;
                ErrDesc = Information.Err().Description;
                errSource = myUnhandledError;
                errText = Conversions.ToString(Operators.AddObject("SaveSysSetting Function", ErrDesc));
                UDRP_Helpers.RaiseError(ref errSource, ref errText);
                this.SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return functionReturnValue;
        }
        #endregion
        #region 系统参数设置关联方法
        /// <summary>
        /// Runs on a connection the caller supplies and neither opens nor closes it. It reads the
        /// parameter code, value and account ID from the first Data/Head/Row. Only when one of five
        /// listed Sys parameters is being switched to "0" does it run a conditional batch that
        /// turns off the related setting. The related setting's code is the same text with every
        /// "Sys" removed, so IsPreSaleSys becomes IsPreSale. The batch also resets matching
        /// adjustment detail rows and refreshes the timestamps of their adjustments.
        /// </summary>
        public object SaveSysSettingAssociate(System.Data.SqlClient.SqlConnection Cnn, object strInXml, ref object strOutXML, ref object ErrDesc)
        {
            DOMDocumentClass oDom;
            IXMLDOMElement IDOMElementRow;
            object functionReturnValue = null;
            string fchrParamterCode;
            string fchrValue;
            string sfchrAccountID;
            string strSQL;
            object nodeRow;
            object nodeName;

            try
            {
                oDom = new DOMDocumentClass();
                oDom.loadXML(Conversions.ToString(strInXml));
                IDOMElementRow = (IXMLDOMElement)oDom.selectSingleNode("Data/Head/Row");

                nodeRow = IDOMElementRow;
                nodeName = "fchrParamterCode";
                // getNodeValue takes both arguments by reference as objects, so the element is
                // wrapped in nodeRow and cast back after each call.
                fchrParamterCode = Conversions.ToString(Comm.getNodeValue(ref nodeRow, ref nodeName));
                IDOMElementRow = (IXMLDOMElement)nodeRow;

                nodeRow = IDOMElementRow;
                nodeName = "fchrValue";
                fchrValue = Conversions.ToString(Comm.getNodeValue(ref nodeRow, ref nodeName));
                IDOMElementRow = (IXMLDOMElement)nodeRow;

                nodeRow = IDOMElementRow;
                nodeName = "fchrAccountID";
                sfchrAccountID = Conversions.ToString(Comm.getNodeValue(ref nodeRow, ref nodeName));
                IDOMElementRow = (IXMLDOMElement)nodeRow;

                // The non-short-circuit | and & operators evaluate all six comparisons every time;
                // the result equals the short-circuit form because each comparison has no side
                // effects.
                if ((Operators.CompareString(fchrParamterCode, "IsPreSaleSys", false) == 0
                    | Operators.CompareString(fchrParamterCode, "IsProcessInShopSys", false) == 0
                    | Operators.CompareString(fchrParamterCode, "IsGiftTokenSys", false) == 0
                    | Operators.CompareString(fchrParamterCode, "IsStoredCardSys", false) == 0
                    | Operators.CompareString(fchrParamterCode, "IsTargetManagementSys", false) == 0)
                    & Operators.CompareString(fchrValue, "0", false) == 0)
                {
                    string sfchrParamterCode = fchrParamterCode.Replace("Sys", "");

                    // The batch body runs only if the if exists test finds a row with fchrValue
                    // '1' for the account. Comm.FormatField supplies the quoting of each value.
                    strSQL = "if exists (select 1 from setting with (nolock) where fchrParamterCode=" + Comm.FormatField(ref fchrParamterCode) + " and fchrValue='1' and fchrAccountID=" + Comm.FormatField(ref sfchrAccountID) + ")\r\n";
                    strSQL = strSQL + "Begin\r\n";
                    strSQL = strSQL + "update setting set fchrValue='0' where  fchrValue='1' and fchrParamterCode=" + Comm.FormatField(ref sfchrParamterCode) + " and fchrAccountID=" + Comm.FormatField(ref sfchrAccountID) + "\r\n";
                    // Refreshes fdtmLasModfiyTime on every SettingAdjust header with a detail row
                    // for that code still at '1'. This runs before the detail rows are reset,
                    // because once they are set to '0' the join would no longer find them.
                    strSQL = strSQL + "update SettingAdjust set fdtmLasModfiyTime=getdate() from settingAdjustDetail a where fchrValue='1' and a.fchrSettingAdjustID=SettingAdjust.fchrSettingAdjustID and fchrParamterCode=" + Comm.FormatField(ref sfchrParamterCode) + "\r\n";
                    strSQL = strSQL + "update SettingAdjustDetail set fchrValue='0' where fchrValue='1' and  fchrParamterCode=" + Comm.FormatField(ref sfchrParamterCode) + " and fchrAccountID=" + Comm.FormatField(ref sfchrAccountID) + "\r\n";
                    strSQL = strSQL + "End\r\n";
                    UFIDA.U8.DRP.Lib.Base.Common.UData.UDataProvider.ExecuteNonQuery(Cnn, strSQL);
                }
            }
            catch (Exception ex)
            {
                // The catch block raises the error with the function name and ErrDesc, then votes
                // abort.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                if (Operators.ConditionalCompareObjectNotEqual(ErrDesc, "", false))
                {
                    ErrDesc = Information.Err().Description;
                }
                string errSource = myUnhandledError;
                string errText = Conversions.ToString(Operators.AddObject("SaveSysSettingAssociate Function", ErrDesc));
                UDRP_Helpers.RaiseError(ref errSource, ref errText);
                this.SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return functionReturnValue;
        }
        #endregion

        #region 更新门店时间戳
        /// <summary>
        /// Sets only the modification time of one store, matched by ID alone without an account
        /// filter, and votes commit on success or abort on failure.
        /// </summary>
        private bool UpdateStoreTimeStamp(ADODB.Connection Conn, string StoreID, ref string strErr)
        {
            // 声明变量
            string strSQL;
            ADODB.Command myCmd;
            object RecordsAffected;
            object Parameters;

            try
            {
                strSQL = "UPDATE StoreDefine SET fdtmLastModifyTime = getdate() WHERE fchrStoreDefineID='" + SqlValue(StoreID) + "'";

                myCmd = new ADODB.Command();
                myCmd.ActiveConnection = Conn;
                myCmd.CommandType = ADODB.CommandTypeEnum.adCmdText;
                myCmd.CommandText = strSQL;
                Parameters = Missing.Value;
                myCmd.Execute(out RecordsAffected, ref Parameters, -1);

                myCmd = null;

                this.SetComplete();
                return true;
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                myCmd = null;
                strErr = "内部错误：更新门店时间戳失败！\r\n详细信息：" + Information.Err().Description;
                this.SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }

            return false;
        }
        #endregion

        /// <summary>
        /// The COM dispatch interface implemented by this class. Late-bound callers that bind by
        /// number depend on each DispId staying the same, so members should be added with new IDs,
        /// never renumbered.
        /// </summary>
        [ComVisible(true)]
        [Guid("3BA15F0F-C54D-4AF7-A9E0-2B40B5F8458F")]
        public interface _ClsStore
        {
            [DispId(1)]
            object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(2)]
            object Delete(string UserInfo, object inXmlData, ref object outXmlData, ref object ErrDesc);
            [DispId(3)]
            bool SetUsed(string UserInfo, object inXmlData, ref object outXmlData, ref object ErrDesc);
            [DispId(4)]
            bool SetDefaultSettleStyle(string UserInfo, object inXmlData, ref object outXmlData, ref object ErrDesc);
            [DispId(5)]
            bool AutoAddAccountID_BaseSave(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
            [DispId(6)]
            object SaveSquad(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(7)]
            object SaveSysSetting(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            /// <summary>
            /// Unlike the other members, this one takes a managed SqlConnection, so it can only be
            /// called from .NET code that already holds an open connection.
            /// </summary>
            [DispId(8)]
            object SaveSysSettingAssociate(System.Data.SqlClient.SqlConnection Cnn, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(9)]
            object SaveDiscountCard(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
            [DispId(10)]
            object SaveAdjacentStore(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);
        }
    }
    #endregion
}

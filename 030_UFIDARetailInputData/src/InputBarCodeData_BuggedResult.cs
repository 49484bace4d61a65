using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Data;
using System.Reflection;
using System.Data.SqlClient;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using System.Drawing;
using AppContext = UFIDA.Retail.Common.AppContext;

namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// Entry point called with the grid's HandleEvent and the config node in args. It validates
        /// the selected row, chooses dataBase, templateName and templateName_Delete, and then acts
        /// once for each set flag in the order read, edit, delete. An exception that no inner block
        /// catches ends in the outer catch, which shows a warning and writes the full exception to
        /// the log. Apart from the early checks it keeps no state between calls; everything it
        /// needs is read from args, the grid and system parameters.
        /// </summary>
        public void OpenWinformForException( object sender, ExternalMethodCallArgs args )
        {
            // These locals are filled inside the try from args and the grid; none of them is used
            // before the empty-grid check has passed.
            Init pInit;
            XmlNode pXmlConfigNode;
            ExUltraGrid pExUltraGrid;
            DataSet pDataSet;
            DataTable pReceiptDataTable;

            // The three flags come from three separate attributes, so a single node can turn on
            // more than one of them. IsInsertAndDelete is driven only by the IsDelete attribute.
            bool IsRead = false;
            bool IsInsertAndDelete = false;
            bool IsModify = false;

            string strVoucherType = null;
            string strStoreType = null;
            string strBackSystem = null;
            string strReceiptGUID = null;

            //远程错误表名
            string dataBase = "V_InVouch";
            // dataBase above keeps V_InVouch wherever a branch never assigns it, for example 其他出库
            // and 其他入库, so those forms load from that source. templateName is assigned by every
            // branch that handles a set flag; the last assignment wins. It names the form
            // template, and on delete it also names the XML file under Data\XML\DataSource.
            string templateName = null;
            // Used only on the edit path, where it becomes the title of the edit dialog. Every
            // branch sets it from a resource string.
            string templateName_Delete = null;

            // Warning passed to checkIsCanDMIn when editing a 店存入库 receipt is refused by the
            // system parameter.
            string strVoucherType_1 = UFIDA_Retail_InputData.RES_STR_INFO_0137;

            // The next three strings are the warnings handed to the permission gates. _read is
            // used when editing a 店存出库 receipt, _Insert when deleting one, and _Modify_del when
            // deleting a 店存入库 receipt.
            string strVouchertype_Out_read = UFIDA_Retail_InputData.RES_STR_INFO_0138;
            string strVouchertype_Out_Modify_del = UFIDA_Retail_InputData.RES_STR_INFO_0139;
            string strVouchertype_Out_Insert = UFIDA_Retail_InputData.RES_STR_INFO_0140;

            // h supplies the init object, the grid and the DeleteVoucher call used on the delete
            // path at the end of the same try.
            HandleEvent h = null;

            try
            {
                // A null HandleEvent in args throws on the next member access, and the outer catch
                // reports it.
                h = args.HandleEvent;

                //获取接口类型
                pInit = h.InitFormClass;
                //获取节点属性配置
                pXmlConfigNode = args.ConfigNode;

                //获取容器控件 UltraGrid 
                pExUltraGrid = h.GetDataGrid( );

                //获取数据集
                pDataSet = pExUltraGrid.DataSource as DataSet;
                // Stops with a warning when the grid is not bound to a DataSet, the DataSet has no
                // tables, or the first table has no rows. Passing this check guarantees a
                // non-empty table for the row lookups below.
                if ( pDataSet == null || pDataSet.Tables.Count <= 0 || pDataSet.Tables[0].Rows.Count == 0 )
                {
                    RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0073 );
                    return;
                }
                // Only the first table is read for the receipt header. The delete path later works
                // on a table named DTDetail in the same DataSet.
                pReceiptDataTable = pDataSet.Tables[0];
                //获取主键
                PropertyInfo PrimaryKeyInfo = h.GetPropertyInfo( pInit.MainForm , "PrimaryKey" );
                // The name of the key column is read by reflection from the main form's PrimaryKey
                // property, so the column used depends on that form and is not fixed here.
                string strPrimaryKey = GetPropertyValue( pInit.MainForm , PrimaryKeyInfo );
                //获取当前单据
                int nCurrentRowIndex = pExUltraGrid.CurrentRowIndex;
                // The grid's current row index is used directly as an index into the first
                // DataTable. A negative or out-of-range index throws, and the outer catch reports
                // it.
                strReceiptGUID = pReceiptDataTable.Rows[nCurrentRowIndex][strPrimaryKey].ToString( );
                // The key must parse as a GUID; any other value raises FormatException, which is
                // shown and logged by the outer catch. CheckIsExportForEx then decides from that
                // GUID whether to continue, and a false result ends the method without opening
                // anything.
                Guid pVouchId = new Guid( strReceiptGUID );
                if ( !CheckIsExportForEx( pVouchId ) )
                    return;
                // The voucher type and the failure reason are read from fixed column names of the
                // same row. The reason is later handed to whichever form opens, as its error
                // description.
                strVoucherType = pReceiptDataTable.Rows[nCurrentRowIndex]["单据类型"].ToString( );
                //单据上传失败主信息 ：异常原因
                string mainErrorMessage = pReceiptDataTable.Rows[nCurrentRowIndex]["上传失败原因"].ToString( );

                // The store type and the back system are system parameters, not row data, so the
                // same receipt can be routed differently on another installation.
                strStoreType = Tools.GetStringSysPara( "StoreType" );

                // The back system is upper-cased, so its comparisons below ignore case; the store
                // type comparisons use exact Equals.
                strBackSystem = Tools.GetStringSysPara( "BackSystem" ).ToUpper( );

                // 判断调用类型-查看
                if ( pXmlConfigNode != null && pXmlConfigNode.Attributes["IsRead"] != null )
                {
                    // Each attribute turns its flag on only when its value, lower-cased, equals
                    // the expected word, so Read and READ count as well. A missing node or
                    // attribute leaves the flag false. Example: IsRead="Read" sets IsRead, while
                    // IsRead="yes" does not.
                    string strExceptonMethodName = Tools.GetStringColumnValue(
                        pXmlConfigNode.Attributes["IsRead"].Value );
                    if ( strExceptonMethodName.ToLower( ) == "read" )
                    {
                        IsRead = true;
                    }
                }

                // 判断调用类型-修改
                if ( pXmlConfigNode != null && pXmlConfigNode.Attributes["IsModify"] != null )
                {
                    // Edit flag, matched the same case-insensitive way against modify.
                    string strExceptonMethodName = Tools.GetStringColumnValue(
                        pXmlConfigNode.Attributes["IsModify"].Value );
                    if ( strExceptonMethodName.ToLower( ) == "modify" )
                    {
                        IsModify = true;
                    }
                }

                // 判断调用类型-删除
                if ( pXmlConfigNode != null && pXmlConfigNode.Attributes["IsDelete"] != null )
                {
                    // The delete flag is matched against delete. When set, the code takes the
                    // delete path and never opens a form.
                    string strExceptonMethodName = Tools.GetStringColumnValue(
                        pXmlConfigNode.Attributes["IsDelete"].Value );
                    if ( strExceptonMethodName.ToLower( ) == "delete" )
                    {
                        IsInsertAndDelete = true;
                    }
                }

                // The voucher type is tested before the store type. Adjustment and 盘盈/盘亏 receipts
                // therefore take the same branch for every store type and back system, and
                // StoreType and BackSystem are never checked for them.
                if ( strVoucherType == "货位调整单" || strVoucherType == "货位调整" )
                {
                    if ( IsRead )
                    {
                        dataBase = "AdjustPosition";
                        templateName = "单据_货位调整单_R";
                    }
                    if ( IsModify )
                    {
                        // Editing these vouchers depends on the IsSerialNO system parameter. When
                        // it is false the user gets a warning and nothing opens, even if IsRead
                        // was also set in the same call.
                        if ( Tools.GetBoolSysPara( "IsSerialNO" ) )
                        {
                            dataBase = "AdjustPosition";
                            templateName = "单据_货位调整单_E";
                            // The edit title is set only when the IsSerialNO check passes, so
                            // templateName_Delete is never left half-assigned for this voucher.
                            templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0133;
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0075 );
                            return;
                        }
                    }
                    if ( IsInsertAndDelete )
                    {
                        // Deleting an adjustment first goes through CheckStockForPostChange, and a
                        // false result stops here. dataBase is not touched because the delete path
                        // only uses templateName.
                        if ( !CheckStockForPostChange( sender , args ) )
                        {
                            return;
                        }
                        templateName = "Delete_AdjustPosition";
                    }
                }
                else if ( strVoucherType == "盘盈" || strVoucherType == "盘亏" )
                {
                    if ( IsRead )
                    {
                        dataBase = "V_ProfitAndLossL";
                        // Read and edit of 盘盈/盘亏 both load from V_ProfitAndLossL and differ only
                        // in the template suffix, _R or _E.
                        templateName = "单据_盈亏单_R";
                    }
                    if ( IsModify )
                    {
                        if ( Tools.GetBoolSysPara( "IsSerialNO" ) )
                        {
                            dataBase = "V_ProfitAndLossL";
                            templateName = "单据_盈亏单_E";
                            templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0144;
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0075 );
                            return;
                        }
                    }
                    if ( IsInsertAndDelete )
                    {
                        // Profit and loss receipts cannot be deleted here. A set delete flag shows
                        // a warning and returns, which also skips any read or edit form requested
                        // in the same call.
                        RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0076 );
                        return;
                    }
                }
                else if ( strStoreType.Equals( "直营店" ) || strStoreType.Equals( "直营专柜" ) )
                {
                    // Inside the direct-store branch each back system repeats the same voucher
                    // list. They differ mainly in template names, in the dataBase chosen for 店存出库
                    // and 店存入库, and in the 店存入库 delete template.
                    if ( strBackSystem == "DRP860" )
                    {
                        if ( strVoucherType == "店存出库" )
                        {
                            if ( IsRead )
                            {
                                // Under DRP860, reading 店存出库 sets no dataBase, so the form loads
                                // from the default V_InVouch source.
                                templateName = "单据_店存出库单_分销直营店_R";
                            }
                            if ( IsModify )
                            {
                                // Editing 店存出库 needs the CanDeleteModify_StockOut parameter,
                                // checked by checkIsCanDeleteModify. Deleting needs that parameter
                                // too and then IsExitsInStocksSerialNO; either false result ends
                                // the call.
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_read ) )
                                {
                                    return;
                                }
                                templateName = "单据_店存出库单_分销直营店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0128;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_Insert ) )
                                {
                                    return;
                                }
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_Out";
                            }
                        }
                        else if ( strVoucherType == "店存入库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_店存入库单_分销直营店_R";
                            }
                            if ( IsModify )
                            {
                                // Editing and deleting 店存入库 both depend on the
                                // CanDeleteModify_StockIn parameter through checkIsCanDMIn, each
                                // with its own warning text. Deleting also needs
                                // CheckStockInputByDelete.
                                if ( !checkIsCanDMIn( strVoucherType_1 ) )
                                {
                                    return;
                                }
                                templateName = "单据_店存入库单_分销直营店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0131;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDMIn( strVouchertype_Out_Modify_del ) )
                                {
                                    return;
                                }
                                if ( !CheckStockInputByDelete( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_In";
                            }
                        }
                        else if ( strVoucherType == "其他出库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_其他出库单_R";
                            }
                            if ( IsModify )
                            {
                                // Editing 其他出库 has no permission gate here, unlike 店存出库; only
                                // deleting it runs a check.
                                templateName = "单据_其他出库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0129;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                // 其他出库 keeps the default V_InVouch dataBase for reading and
                                // editing, because this branch never assigns it.
                                templateName = "Delete_OtherOut";
                            }
                        }
                        else if ( strVoucherType == "其他入库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_其他入库单_R";
                            }
                            if ( IsModify )
                            {
                                templateName = "单据_其他入库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0130;
                            }
                            if ( IsInsertAndDelete )
                            {
                                // Deleting 其他入库 runs CheckStorkForOtherIn on the receipt key
                                // string before the serial number check. A reported shortage
                                // returns before the second check runs.
                                if ( !CheckStorkForOtherIn( strReceiptGUID ) )
                                {
                                    return;
                                }
                                if ( !IsExitsOtherInSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_OtherIn";
                            }
                        }
                        else if ( strVoucherType == "VIP积分兑付" )
                        {
                            if ( IsRead )
                            {
                                // Both VIP point voucher types read and edit from V_VipPoint and
                                // share the same edit title resource.
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0150;
                            }
                            if ( IsInsertAndDelete )
                            {
                                // VIP point receipts are deleted by vipPoint, which receives the
                                // DataSet, the grid and the key, and the method returns at once.
                                // The XML-driven delete below therefore never runs for them, and
                                // any read or edit form requested in the same call is skipped.
                                vipPoint( sender , args , pDataSet , pExUltraGrid , strReceiptGUID );
                                return;
                            }
                        }
                        else if ( strVoucherType == "VIP积分兑付(在线)" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_在线_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_在线_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0150;
                            }
                            if ( IsInsertAndDelete )
                            {
                                // Same hand-off for the online variant, through vipPointOnline.
                                vipPointOnline( sender , args , pDataSet , pExUltraGrid , strReceiptGUID );
                                return;
                            }
                        }
                        else if ( strVoucherType == "要货申请" )
                        {
                            if ( IsRead )
                            {
                                // 要货申请 uses RequireVouch for reading and editing under every back
                                // system and store type that lists it.
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0126;
                            }
                            if ( IsInsertAndDelete )
                            {
                                // Deleting 要货申请 has no extra check; only its template name is
                                // chosen.
                                templateName = "Delete_RequireVouch";
                            }
                        }
                        else if ( strVoucherType == "退货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_R";
                            }
                            if ( IsModify )
                            {
                                // Editing 退货申请 requires CheckMenuAuthority, which shows its own
                                // message when the operator lacks the menu. Deleting it has no
                                // such check.
                                if ( !CheckMenuAuthority( ) )
                                {
                                    return;
                                }
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0127;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_ReturnRequireVouch";
                            }
                        }
                        else if ( strVoucherType == "零售日报" )
                        {
                            if ( IsRead )
                            {
                                // 零售日报 reads and edits from NewRetailReport.
                                dataBase = "NewRetailReport";
                                templateName = "单据_零售日报_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "NewRetailReport";
                                templateName = "单据_零售日报_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0154;
                            }
                            if ( IsInsertAndDelete )
                            {
                                // 零售日报 cannot be deleted. The warning and return also skip any
                                // read or edit requested in the same call.
                                RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0077 );
                                return;
                            }
                        }
                        else
                        {
                            // Any other voucher type ends with a warning formatted with the type
                            // text.
                            RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0078 , strVoucherType ) );
                            return;
                        }
                    }
                    else if ( strBackSystem == "U8SCM" )
                    {
                        if ( strVoucherType == "店存出库" )
                        {
                            if ( IsRead )
                            {
                                // Under U8SCM, reading and editing 店存出库 load from outvoucher
                                // instead of the default source.
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_read ) )
                                {
                                    return;
                                }
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0128;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_Insert ) )
                                {
                                    return;
                                }
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_Out";
                            }
                        }
                        else if ( strVoucherType == "店存入库" )
                        {
                            if ( IsRead )
                            {
                                // U8SCM 店存入库 sets no dataBase, so it reads from V_InVouch with a
                                // U8-specific template.
                                templateName = "单据_店存入库单_U8直营店_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDMIn( strVoucherType_1 ) )
                                {
                                    return;
                                }
                                templateName = "单据_店存入库单_U8直营店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0131;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDMIn( strVouchertype_Out_Modify_del ) )
                                {
                                    return;
                                }
                                if ( !CheckStockInputByDelete( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_In";
                            }
                        }
                        else if ( strVoucherType == "其他出库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_其他出库单_R";
                            }
                            if ( IsModify )
                            {
                                templateName = "单据_其他出库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0129;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_OtherOut";
                            }
                        }
                        else if ( strVoucherType == "其他入库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_其他入库单_R";
                            }
                            if ( IsModify )
                            {
                                templateName = "单据_其他入库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0130;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !CheckStorkForOtherIn( strReceiptGUID ) )
                                {
                                    return;
                                }
                                if ( !IsExitsOtherInSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_OtherIn";
                            }
                        }
                        else if ( strVoucherType == "VIP积分兑付" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0150;
                            }
                            if ( IsInsertAndDelete )
                            {
                                vipPoint( sender , args , pDataSet , pExUltraGrid , strReceiptGUID );
                                return;
                            }
                        }
                        else if ( strVoucherType == "VIP积分兑付(在线)" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_在线_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_在线_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0150;
                            }
                            if ( IsInsertAndDelete )
                            {
                                vipPointOnline( sender , args , pDataSet , pExUltraGrid , strReceiptGUID );
                                return;
                            }
                        }
                        else if ( strVoucherType == "要货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0126;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_RequireVouch";
                            }
                        }
                        else if ( strVoucherType == "退货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_R";
                            }
                            if ( IsModify )
                            {
                                if ( !CheckMenuAuthority( ) )
                                {
                                    return;
                                }
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0127;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_ReturnRequireVouch";
                            }
                        }
                        else if ( strVoucherType == "零售日报" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "NewRetailReport";
                                templateName = "单据_零售日报_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "NewRetailReport";
                                templateName = "单据_零售日报_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0154;
                            }
                            if ( IsInsertAndDelete )
                            {
                                RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0077 );
                                return;
                            }
                        }
                        else
                        {
                            // This fallback formats RES_STR_INFO_0079, where the DRP860 and NC5X
                            // fallbacks of the direct-store branch use 0078.
                            RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0079 , strVoucherType ) );

                            return;
                        }
                    }
                    else if ( strBackSystem == "NC5X" )
                    {
                        if ( strVoucherType == "店存出库" )
                        {
                            if ( IsRead )
                            {
                                // NC5X 店存出库 keeps the default data source and only switches to
                                // NC-specific templates.
                                templateName = "单据_店存出库单_NC直营店_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_read ) )
                                {
                                    return;
                                }
                                templateName = "单据_店存出库单_NC直营店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0128;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_Insert ) )
                                {
                                    return;
                                }
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_Out";
                            }
                        }
                        else if ( strVoucherType == "店存入库" )
                        {
                            if ( IsRead )
                            {
                                // NC5X 店存入库 uses V_InVouchForNC for reading and editing. Its
                                // delete template, Delete_InOutVouch_In_NC, differs from the other
                                // back systems.
                                dataBase = "V_InVouchForNC";
                                templateName = "单据_店存入库单_NC直营店_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDMIn( strVoucherType_1 ) )
                                {
                                    return;
                                }
                                dataBase = "V_InVouchForNC";
                                templateName = "单据_店存入库单_NC直营店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0131;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDMIn( strVouchertype_Out_Modify_del ) )
                                {
                                    return;
                                }
                                if ( !CheckStockInputByDelete( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_In_NC";
                            }
                        }
                        else if ( strVoucherType == "其他出库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_其他出库单_R";
                            }
                            if ( IsModify )
                            {
                                templateName = "单据_其他出库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0129;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_OtherOut";
                            }
                        }
                        else if ( strVoucherType == "其他入库" )
                        {
                            if ( IsRead )
                            {
                                templateName = "单据_其他入库单_R";
                            }
                            if ( IsModify )
                            {
                                templateName = "单据_其他入库单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0130;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !CheckStorkForOtherIn( strReceiptGUID ) )
                                {
                                    return;
                                }
                                if ( !IsExitsOtherInSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_OtherIn";
                            }
                        }
                        else if ( strVoucherType == "VIP积分兑付" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0150;
                            }
                            if ( IsInsertAndDelete )
                            {
                                vipPoint( sender , args , pDataSet , pExUltraGrid , strReceiptGUID );
                                return;
                            }
                        }
                        else if ( strVoucherType == "VIP积分兑付(在线)" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_在线_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "V_VipPoint";
                                templateName = "单据_VIP积分兑付单_在线_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0150;
                            }
                            if ( IsInsertAndDelete )
                            {
                                vipPointOnline( sender , args , pDataSet , pExUltraGrid , strReceiptGUID );
                                return;
                            }
                        }
                        else if ( strVoucherType == "要货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0126;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_RequireVouch";
                            }
                        }
                        else if ( strVoucherType == "退货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_R";
                            }
                            if ( IsModify )
                            {
                                if ( !CheckMenuAuthority( ) )
                                {
                                    return;
                                }
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0127;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_ReturnRequireVouch";
                            }
                        }
                        else if ( strVoucherType == "零售日报" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "NewRetailReport";
                                templateName = "单据_零售日报_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "NewRetailReport";
                                templateName = "单据_零售日报_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0154;
                            }
                            if ( IsInsertAndDelete )
                            {
                                RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0077 );
                                return;
                            }
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0078 , strVoucherType ) );
                            return;
                        }
                    }
                    else
                    {
                        // A back system other than DRP860, U8SCM or NC5X stops with a warning that
                        // shows the upper-cased value.
                        RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0080 , strBackSystem ) );
                        return;
                    }
                }
                else if ( strStoreType.Equals( "加盟店" ) || strStoreType.Equals( "代销专柜" ) )
                {
                    // Franchise and consignment stores support a shorter list: 店存出库, 要货申请 and 退货申请
                    // under DRP860, and only the first two under U8SCM and NC5X. Every other type
                    // warns and returns.
                    if ( strBackSystem == "DRP860" )
                    {
                        if ( strVoucherType == "店存出库" )
                        {
                            if ( IsRead )
                            {
                                // Here 店存出库 reads from outvoucher even under DRP860, unlike the
                                // direct-store DRP860 branch.
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_分销加盟店_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_read ) )
                                {
                                    return;
                                }
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_分销加盟店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0128;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_Insert ) )
                                {
                                    return;
                                }
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_Out";
                            }
                        }
                        else if ( strVoucherType == "要货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0126;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_RequireVouch";
                            }
                        }
                        else if ( strVoucherType == "退货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_R";
                            }
                            if ( IsModify )
                            {
                                if ( !CheckMenuAuthority( ) )
                                {
                                    return;
                                }
                                dataBase = "ReturnRequireVouch";
                                templateName = "单据_退货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0127;
                            }
                            if ( IsInsertAndDelete )
                            {
                                // 退货申请 can only be handled for franchise stores under DRP860; the
                                // U8SCM and NC5X branches below do not list it.
                                templateName = "Delete_ReturnRequireVouch";
                            }
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0079 , strVoucherType ) );

                            return;
                        }
                    }
                    else if ( strBackSystem == "U8SCM" )
                    {
                        if ( strVoucherType == "店存出库" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_U8加盟_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_read ) )
                                {
                                    return;
                                }
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_U8加盟_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0128;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_Insert ) )
                                {
                                    return;
                                }
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_Out";
                            }
                        }
                        else if ( strVoucherType == "要货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0126;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_RequireVouch";
                            }
                        }
                        else
                        {
                            // Unsupported franchise voucher types under U8SCM and NC5X both use
                            // the 0078 warning, while the DRP860 branch uses 0079.
                            RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0078 , strVoucherType ) );
                            return;
                        }
                    }
                    else if ( strBackSystem == "NC5X" )
                    {
                        if ( strVoucherType == "店存出库" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_NC加盟店_R";
                            }
                            if ( IsModify )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_read ) )
                                {
                                    return;
                                }
                                dataBase = "outvoucher";
                                templateName = "单据_店存出库单_NC加盟店_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0128;
                            }
                            if ( IsInsertAndDelete )
                            {
                                if ( !checkIsCanDeleteModify( strVouchertype_Out_Insert ) )
                                {
                                    return;
                                }
                                if ( !IsExitsInStocksSerialNO( sender , args ) )
                                {
                                    return;
                                }
                                templateName = "Delete_InOutVouch_Out";
                            }
                        }
                        else if ( strVoucherType == "要货申请" )
                        {
                            if ( IsRead )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_R";
                            }
                            if ( IsModify )
                            {
                                dataBase = "RequireVouch";
                                templateName = "单据_要货申请单_E";
                                templateName_Delete = UFIDA_Retail_InputData.RES_STR_INFO_0126;
                            }
                            if ( IsInsertAndDelete )
                            {
                                templateName = "Delete_RequireVouch";
                            }
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0078 , strVoucherType ) );
                            return;
                        }
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0080 , strBackSystem ) );
                        return;
                    }
                }
                else
                {
                    // A store type outside the four listed values stops with a warning that names
                    // it.
                    RetailMessageBox.ShowWarning( string.Format( UFIDA_Retail_InputData.RES_STR_INFO_0169 , strStoreType ) );
                    return;
                }

                // Reached only when every set flag passed its checks. The actions run in the order
                // read, edit, delete. Because later branches overwrite templateName, a node
                // setting both IsRead and IsModify opens both forms with the edit template, for
                // example 单据_要货申请单_E. With no flag set nothing below runs and the method ends
                // silently.
                if ( IsRead )
                {
                    try
                    {
                        // Any exception from building or showing the read tab is swallowed, and
                        // the method returns without a message or log entry.
                        ShowexceptionFormRead( strReceiptGUID , dataBase , templateName , mainErrorMessage );
                    }
                    catch
                    {
                        return;
                    }
                }

                if ( IsModify )
                {
                    try
                    {
                        // The edit dialog is modal, so this call returns only after it closes. Any
                        // failure, including a form that cannot be cast to frmMain, returns
                        // silently.
                        ShowexceptionForm( strReceiptGUID , dataBase , templateName , templateName_Delete , mainErrorMessage );
                    }
                    catch
                    {
                        return;
                    }
                }

                if ( IsInsertAndDelete )
                {
                    // Declared outside the try so the finally can see it.
                    XmlDocument xmlDoc = null;
                    try
                    {
                        //通过xml获取主键并填充到sql语句
                        DirectoryInfo pDirInfo = new DirectoryInfo( Application.StartupPath );
                        xmlDoc = new XmlDocument( );
                        // The XML path is built from the parent of the application startup folder.
                        // Example: startup folder X\Bin with templateName Delete_OtherIn gives
                        // X\Data\XML\DataSource\Delete_OtherIn.xml. A missing or malformed file
                        // makes Load throw, and the catch below reports it.
                        string xmlDocFullName = Path.Combine(
                            pDirInfo.Parent.FullName , "Data\\XML\\DataSource\\" + templateName + ".xml" );
                        xmlDoc.Load( xmlDocFullName );
                        // The root element's MainPrimaryKey attribute names the detail column that
                        // the delete template expects to hold the receipt key.
                        XmlAttribute MainPrimaryKey = xmlDoc.DocumentElement.Attributes["MainPrimaryKey"];
                        // A missing or empty attribute leads to the else branch, which warns with
                        // the file path and deletes nothing.
                        if ( MainPrimaryKey != null && !string.IsNullOrEmpty( MainPrimaryKey.Value ) )
                        {
                            // A temporary column with that name is added to DTDetail, with the
                            // receipt GUID string as its default value. ADO.NET fills existing
                            // rows with a new column's default value, so every detail row carries
                            // the receipt key during the delete call.
                            DataColumn tcolumn = new DataColumn( );
                            tcolumn.ColumnName = MainPrimaryKey.Value;
                            tcolumn.DefaultValue = strReceiptGUID;
                            // An existing column with the same name is removed first, because
                            // adding a duplicate column name throws. If the DataSet has no
                            // DTDetail table, this line throws and the catch reports it.
                            if ( pDataSet.Tables["DTDetail"].Columns.Contains( MainPrimaryKey.Value ) )
                            {
                                pDataSet.Tables["DTDetail"].Columns.Remove( MainPrimaryKey.Value );
                            }
                            pDataSet.Tables["DTDetail"].Columns.Add( tcolumn );
                            // AcceptChanges commits pending row changes in every table of the
                            // DataSet, so rows are reported as unchanged when DeleteVoucher runs.
                            pDataSet.AcceptChanges( ); ;

                            // Hides the grid column with that name in the first band, so the
                            // temporary key is not shown to the user.
                            pExUltraGrid.DisplayLayout.Bands[0].Columns[MainPrimaryKey.Value].Hidden = true;

                            // DeleteVoucher receives only the template name. The temporary column
                            // is removed and the changes accepted again only after it returns, so
                            // an exception from it leaves the column on DTDetail.
                            h.DeleteVoucher( templateName );
                            pDataSet.Tables["DTDetail"].Columns.Remove( tcolumn );
                            pDataSet.AcceptChanges( );
                        }
                        else
                        {
                            // Shown when the template XML does not name a primary key; the full
                            // path is appended so the file can be found.
                            RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0085 + xmlDocFullName );
                            return;
                        }
                    }
                    catch ( Exception e )
                    {
                        // A failure in loading the XML, changing DTDetail or deleting shows
                        // RES_STR_INFO_0086 followed by the exception message, then returns
                        // without writing to the log.
                        RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0086 + e.Message );
                        return;
                    }
                    finally
                    {
                        if ( xmlDoc != null )
                        {
                            // Only clears the local reference.
                            xmlDoc = null;
                        }
                    }
                }
            }
            catch ( Exception ex )
            {
                // Outer handler: shows the same resource text as the delete path together with the
                // message, and logs the full exception text tagged with the method name.
                RetailMessageBox.ShowWarning( UFIDA_Retail_InputData.RES_STR_INFO_0086 + ex.Message );
                Logger.WriteLine( "[OpenWinformForException]" + ex.ToString( ) );
            }
        }

        /// <summary>
        /// 删除其他入库时，验证库存是否足够
        /// </summary>
        /// <returns></returns>
        private bool CheckStorkForOtherIn( string receiptNum )
        {
            // 不需要严格检查
            if ( !Tools.GetBoolSysPara( "IsCheckItemStocks" ) )
            {
                // The check body runs only when IsCheckItemStocks is false; when it is true the
                // method skips the query and returns true. The method reports at most one item: it
                // turns the first row returned by the stored procedure into a warning.
                string colNumber = null;
                string ErrorNameMessage = null;
                string fchrPosName = null;
                string fchrItemName = null;
                string fchrItemCode = null;

                // receiptNum must be a GUID string. A bad value throws before the connection is
                // created, and the exception reaches the caller's outer catch.
                Guid guid = new Guid( receiptNum );

                /// 获取连接字符串
                string connStr = SysPara.GetSysPara( "SysConn" ).ToString( );

                /// 创建数据库连接对象
                SqlConnection conn = new SqlConnection( connStr );

                /// 构造参数
                SqlParameter[] Parameter = {
											   new SqlParameter("@InOutVouchID",SqlDbType.UniqueIdentifier)
										   };
                // The receipt key is passed as @InOutVouchID to the stored procedure
                // dbo.proGetUseQuantyInput.
                Parameter[0].Value = guid;

                // The reader is obtained before the try, so an error while executing the procedure
                // is not caught by this method's catch. It propagates to OpenWinformForException,
                // whose outer catch reports it.
                IDataReader drQuery = SqlAccess.ExecuteReader( conn , "dbo.proGetUseQuantyInput" , Parameter );
                try
                {
                    // Any returned row counts as a problem. The first row is turned into a warning
                    // and the method returns false, so later rows are never read. An empty result
                    // ends the loop, and the method returns true.
                    while ( drQuery.Read( ) )
                    {
                        fchrPosName = Tools.GetStringColumnValue( drQuery["fchrPosName"] );
                        fchrItemName = Tools.GetStringColumnValue( drQuery["fchrItemName"] );
                        fchrItemCode = Tools.GetStringColumnValue( drQuery["fchrItemCode"] );
                        string fchrFree = null;
                        // Collects the non-empty values of columns fchrFree1 through fchrFree10 in
                        // order. The first value is taken as it is, and each later value is joined
                        // to the text so far through the RES_STR_INFO_0007 format. Example: if
                        // only fchrFree2 and fchrFree5 hold values, the result is Format(0007,
                        // value2, value5).
                        for ( int i = 1 ; i < 11 ; i++ )
                        {
                            colNumber = string.Format( "{0}{1}" , "fchrFree" , i );
                            // A DBNull value converts to an empty string, so it is skipped just
                            // like a blank one.
                            if ( drQuery[colNumber].ToString( ) != "" )
                            {
                                if ( fchrFree == null )
                                {
                                    fchrFree = string.Format(
                                        "{0}" , drQuery[colNumber].ToString( ) );
                                }
                                else
                                {
                                    fchrFree = string.Format(
                                        UFIDA_Retail_InputData.RES_STR_INFO_0007 ,
                                        fchrFree , drQuery[colNumber].ToString( ) );
                                }
                            }
                        }
                        // Four message formats cover the cases: position name present or empty,
                        // crossed with free values present or absent. 0062 takes four arguments,
                        // 0063 and 0064 take three, and 0065 takes two.
                        if ( fchrPosName != "" )
                        {
                            if ( fchrFree != null )
                            {
                                ErrorNameMessage = string.Format(
                                    UFIDA_Retail_InputData.RES_STR_INFO_0062 , new Object[] {
									  fchrPosName , fchrItemCode , 
									  fchrItemName, fchrFree} );
                            }
                            else
                            {
                                ErrorNameMessage = string.Format(
                                    UFIDA_Retail_InputData.RES_STR_INFO_0063 , fchrPosName , fchrItemCode , fchrItemName );
                            }
                        }
                        else
                        {
                            if ( fchrFree != null )
                            {
                                ErrorNameMessage = string.Format(
                                    UFIDA_Retail_InputData.RES_STR_INFO_0064 , fchrItemCode , fchrItemName , fchrFree );
                            }
                            else
                            {
                                ErrorNameMessage = string.Format(
                                    UFIDA_Retail_InputData.RES_STR_INFO_0065 , fchrItemCode , fchrItemName );
                            }
                        }
                        RetailMessageBox.ShowWarning( ErrorNameMessage );
                        // Returning from inside the loop still runs the finally below, which
                        // closes the reader and the connection.
                        return false;
                    }
                }
                catch
                {
                }
                finally
                {
                    // An exception while reading or formatting is caught by the empty catch above,
                    // and the method then falls through to return true. The finally still closes
                    // the reader and, if it is open, the connection.
                    if ( drQuery != null )
                    {
                        drQuery.Close( );
                    }
                    if ( conn.State.Equals( ConnectionState.Open ) )
                    {
                        conn.Close( );
                    }
                }
            }
            // Reached when the check is turned off, when the procedure returns no rows, or when
            // reading raised an exception.
            return true;
        }

        /// <summary>
        /// 删除单据权限验证
        /// </summary>
        /// <returns></returns>
        private bool CheckMenuAuthority( )
        {
            // Allows editing a 退货申请 only when the Authority table has a row for the current
            // operator and for the menu whose fchrTitle is 退货申请单. The subquery takes a single
            // fchrmenuname through TOP 1. The values are passed as SQL parameters, and a null
            // operator ID becomes an empty string.
            try
            {
                string menuTitle = "退货申请单";
                string userId = Tools.GetStringSysPara( "操作员ID" );
                string strSQL = "SELECT 1 FROM Authority WHERE fchrId=@UserId AND fchrmenuname = (SELECT TOP 1 fchrmenuname FROM menu WHERE fchrTitle=@MenuTitle)";
                SqlParameter[] parameters = {
                                                new SqlParameter( "@UserId" , userId ?? string.Empty ),
                                                new SqlParameter( "@MenuTitle" , menuTitle )
                                            };
                // The query selects the constant 1, so a match returns 1. When there is no row,
                // ExecuteScalar returns null, which leads to the exclamation message and false.
                object obj = SqlAccess.ExecuteScalar( SysPara.ConnectionString , CommandType.Text , strSQL , parameters );
                if ( obj != null && obj.ToString( ) == "1" )
                {
                    return true;
                }
                RetailMessageBox.ShowExclamation( UFIDA_Retail_InputData.RES_STR_INFO_0087 );
                return false;
            }
            catch ( Exception ex )
            {
                // On a database error the reason is only logged, and false is returned without a
                // message, so the caller just returns.
                Logger.WriteLine( "[InputData.InputBarCodeData.cs][CheckMenuAuthority]" + ex.Message );
                return false;
            }
        }

        /// <summary>
        /// Gate for editing and deleting 店存出库. It reads CanDeleteModify_StockOut and, when that is
        /// off, shows the caller's message and returns false; otherwise it returns true. The caller
        /// chooses the message, so editing and deleting can warn differently.
        /// </summary>
        private bool checkIsCanDeleteModify( string strMessage )
        {
            bool _bIsCanDeleteModify = Tools.GetBoolSysPara( "CanDeleteModify_StockOut" );
            if ( !_bIsCanDeleteModify )
            {
                RetailMessageBox.ShowWarning( strMessage );
                return false;
            }
            return _bIsCanDeleteModify;
        }

        /// <summary>
        /// Same gate for 店存入库, driven by CanDeleteModify_StockIn.
        /// </summary>
        private bool checkIsCanDMIn( string strMessage )
        {
            bool _bIsCanDeleteModify = Tools.GetBoolSysPara( "CanDeleteModify_StockIn" );
            if ( !_bIsCanDeleteModify )
            {
                RetailMessageBox.ShowWarning(strMessage);
                return false;
            }
            return _bIsCanDeleteModify;
        }

        /// <summary>
        /// Builds the edit form through HandleEventHelper.GetReceiptForm from the receipt key, data
        /// source, template and title, and passes the failure reason to it. It then shows the form
        /// as a modal dialog of 1000 by 480, centred on the screen.
        /// </summary>
        private void ShowexceptionForm( string exceptionID , string dataSource ,
            string templateName , string title , string strErrorDesc )
        {
            // The cast to frmMain below relies on GetReceiptForm returning that type. A null or
            // different form throws here, and the caller's catch around this call returns
            // silently.
            Form fornInputData = HandleEventHelper.GetReceiptForm(
                exceptionID , dataSource , templateName , title );

            ((frmMain)fornInputData).init.ErrorDesc = strErrorDesc;

            fornInputData.ClientSize = new Size( 1000 , 480 );
            fornInputData.StartPosition = FormStartPosition.CenterScreen;
            fornInputData.ShowDialog( );
        }

        /// <summary>
        /// Read variant: it passes an empty title and opens the form as a tab of the application's
        /// main window instead of a dialog, so it returns without waiting for the user.
        /// </summary>
        private void ShowexceptionFormRead( string exceptionID , string dataSource , string templateName , string strErrorDesc )
        {
            Form fornInputData = HandleEventHelper.GetReceiptForm( exceptionID , dataSource , templateName , "" );

            // A null form ends the call quietly; unlike the edit path, no cast is attempted on it.
            if ( fornInputData == null )
                return;

            ((frmMain)fornInputData).init.ErrorDesc = strErrorDesc;

            // The tab stays open after this method returns.
            AppContext.MainWindow.OpenTabPage( fornInputData );

        }

    }
}

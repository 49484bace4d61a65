/*
 * Provides a COM+ serviced component that runs under a required transaction and works on retail
 * item data through an ADO Connection passed in by the caller. GetItemClassID reads the account's
 * one RetailItemClass id. The private helpers run a stored procedure that changes item use flags
 * by item type, and they drop or recreate the AutoUpdateRetailPriceDetail and AutoSynchronize
 * triggers on dbo.Item. Each helper builds SQL text, executes it, treats any entry in conn.Errors
 * as failure, reports through the ref strErr string and votes commit or abort. The create helpers
 * issue a plain CREATE TRIGGER, so the matching drop helper must run first when the trigger
 * already exists.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.EnterpriseServices;
using System.Data;
using Microsoft.VisualBasic;
using ADODB;

namespace U860RM_Public.U860RM_Public
{
	[
	Guid("67B9DF6A-A4B5-44E0-9A2F-3319FCF054B8"), 
	ProgId("U860RM_Public.ClsRetailItemType"), 
	Transaction(TransactionOption.Required),
	ClassInterface(ClassInterfaceType.None),
	ComClass("67B9DF6A-A4B5-44E0-9A2F-3319FCF054B8", "7BDAD008-AE2D-410F-9586-D70CD98DEA39", "67B9DF6A-A4B5-44E0-9A2F-3319FCF054B8")
	]
	public partial class ClsRetailItemType : ServicedComponent , ClsRetailItemType._ClsRetailItemType
	{
		#region 常量及变量定义

		/// <summary>
		/// These three strings repeat the values passed to the ComClass attribute above, so they
		/// must change together with those attributes.
		/// </summary>
		public const string ClassId = "67B9DF6A-A4B5-44E0-9A2F-3319FCF054B8";
		public const string InterfaceId = "7BDAD008-AE2D-410F-9586-D70CD98DEA39";
		public const string EventsId = "67B9DF6A-A4B5-44E0-9A2F-3319FCF054B8";

		//定义错误对象
		private const string ErrUnknown = "未知错误";

		//错误成功定义
		private const string myUnhandledError = "U860RM_Public.ClsRetailItemType";

		#endregion

        /// <summary>
        /// COM+ creates instances through this public parameterless constructor. It does no setup,
        /// because the class keeps no per-instance state.
        /// </summary>
        public ClsRetailItemType()
            : base()
        {
        }

        /// <summary>
        /// COM+ calls this when it activates the object for a call. It is empty because nothing is
        /// cached between activations.
        /// </summary>
        protected override void Activate()
        {
        }

        /// <summary>
        /// Returning false, the default of bool, tells COM+ not to pool instances, so a deactivated
        /// instance is discarded rather than reused.
        /// </summary>
        protected override bool CanBePooled()
        {
            bool CanBePooledRet = default(bool);
            return CanBePooledRet;
        }

        /// <summary>
        /// Empty counterpart to Activate, since the class holds no resources that need releasing on
        /// deactivation.
        /// </summary>
        protected override void Deactivate()
        {
        }

        /// <summary>
        /// Votes to roll back only when a COM+ transaction is present. Outside one, the call does
        /// nothing.
        /// </summary>
        private void SetAbort()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetAbort();
            }
        }
        /// <summary>
        /// Votes to commit, and like SetAbort it acts only inside a COM+ transaction.
        /// </summary>
        private void SetComplete()
        {
            if (ContextUtil.IsInTransaction)
            {
                ContextUtil.SetComplete();
            }
        }
        /// <summary>
        /// Returns the fchrQuoteID of the account's RetailItemClass row, or an empty string when
        /// there is no row, several rows or a failure. Failures show only in strErr, so callers
        /// must check it as well as the return value.
        /// </summary>
        public string GetItemClassID(Connection conn, string AccountID, ref string strErr)
        {
            // Resets the VB Err object so that any Description read later belongs to this call
            // only.
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

            string GetItemClassIDRet = default(string);

            string strSQL = null;
            Command objCmd = default(Command);
            Recordset objRs = default(Recordset);

            try
            {
                //取出零售商品类型ID（只有一张）
                strSQL = "SELECT fchrQuoteID FROM RetailItemClass WITH (NOLOCK) WHERE fchrAccountID=?";
                objCmd = new Command();
                objCmd.let_ActiveConnection(conn);
                // adCmdText means the SQL is plain text, and its ? placeholder is filled from the
                // Parameters collection in order.
                objCmd.CommandType = CommandTypeEnum.adCmdText;
                objCmd.CommandText = strSQL;
                // The account id is bound as a parameter rather than joined into the SQL. Its size
                // is the text length but at least 1, because ADO needs a positive size for a
                // variable-length parameter. For example, "A01" gives size 3, while null or ""
                // gives size 1 with the value "".
                objCmd.Parameters.Append(objCmd.CreateParameter("AccountID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Strings.Len(AccountID)), AccountID ?? ""));
                object recordsAffected;
                object parameters = System.Reflection.Missing.Value;
                objRs = objCmd.Execute(out recordsAffected, ref parameters, -1);
                // More than one row for the account is treated as a data error. The result stays
                // empty, strErr describes the duplicate, and control falls through to the cleanup
                // below.
                if (objRs.RecordCount > 1)
                {
                    GetItemClassIDRet = "";
                    strErr = "数据错误！当前账套存在多张零售商品类型表！";
                }
                else
                {
                    // EOF means the account has no row, which is not an error here: the result is
                    // empty and strErr is left as it was.
                    if (objRs.EOF)
                    {
                        GetItemClassIDRet = "";
                    }
                    else
                    {
                        //取得零售商品类型表ID
                        GetItemClassIDRet = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(objRs.Fields[0].Value);
                    }

                    //销毁局部对象
                    objCmd = null;
                    objRs = null;
                    return GetItemClassIDRet;
                }

                //销毁局部对象
                objCmd = null;
                objRs = null;
                GetItemClassIDRet = "";

                // Reached only from the duplicate-row branch, where strErr is already set. The
                // generic message therefore applies only if that text is blank.
                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：取零售商品类型表ID错误！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
            }
            catch (Exception ex)
            {
                // Copies the exception into the VB Err object so that Err().Description below
                // returns its message.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                //销毁局部对象
                objCmd = null;
                objRs = null;
                GetItemClassIDRet = "";

                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：取零售商品类型表ID错误！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                // Clears the Err state again so it does not carry into the caller's later error
                // checks.
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return GetItemClassIDRet;
        }
        /// <summary>
        /// Runs dt_U8RM_UpdateItemUseFlagByItemType for the account, the item type id text and the
        /// flag, and uses OptionDesc only inside the error message. When ADO records no error it
        /// returns true and votes commit. Otherwise it returns false, fills strErr and votes abort.
        /// </summary>
        private bool UpdateItemUseStateByItemType(Connection conn, string AccountID, string ItemTypeIDs, short UseFlag, string OptionDesc, ref string strErr)
        {
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

            string strSQL = null;
            bool UpdateItemUseStateByItemTypeRet = false;
            object recordsAffected;

            try
            {
                //修改商品停用启用状态
                strSQL = "exec dt_U8RM_UpdateItemUseFlagByItemType " + "'" + Strings.Replace(AccountID, "'", "''") + "', " + "'" + Strings.Replace(ItemTypeIDs, "'", "''") + "', " + "'" + (UseFlag + "'");
                conn.Execute(strSQL, out recordsAffected, -1);
                // Any entry in the connection's Errors collection counts as failure. Only the
                // first entry's description is reported, and it replaces whatever strErr held.
                if (conn.Errors.Count > 0)
                {
                    strErr = "内部错误：修改商品的" + OptionDesc + "标志失败！" + "\r\n" + "详细信息：" + conn.Errors[0].Description;
                }
                else
                {
                    UpdateItemUseStateByItemTypeRet = true;
                    SetComplete();
                    return UpdateItemUseStateByItemTypeRet;
                }

                // Reached after the Errors branch has just set strErr, so the generic fallback
                // message only fills a blank strErr.
                UpdateItemUseStateByItemTypeRet = false;
                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：修改商品的" + OptionDesc + "标志失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                // Every failure path votes abort, so the surrounding COM+ transaction cannot
                // commit, not just this one statement.
                SetAbort();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                UpdateItemUseStateByItemTypeRet = false;

                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：修改商品的" + OptionDesc + "标志失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return UpdateItemUseStateByItemTypeRet;
        }
        /// <summary>
        /// Drops the AutoUpdateRetailPriceDetail trigger from dbo.Item if it exists. The existence
        /// check lets the call succeed when the trigger is already gone, so it can always run
        /// before CreateTriggerOfItem_AURPD.
        /// </summary>
        private bool DeleteTriggerOfItem_AURPD(Connection conn, ref string strErr)
        {
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

            string strSQL = "";
            bool DeleteTriggerOfItem_AURPDRet = false;
            object recordsAffected;

            try
            {
                //删除原有的同名触发器
                strSQL = "IF EXISTS(SELECT 1 FROM dbo.sysobjects WHERE id=object_id('dbo.AutoUpdateRetailPriceDetail') AND type='TR')\r\n";
                strSQL = Strings.Trim(strSQL) + " DROP TRIGGER dbo.AutoUpdateRetailPriceDetail";
                conn.Execute(strSQL, out recordsAffected, -1);
                if (conn.Errors.Count > 0)
                {
                    strErr = "内部错误：删除商品档案的触发器：AutoUpdateRetailPriceDetail 失败！" + "\r\n" + "详细信息：" + conn.Errors[0].Description;
                }
                else
                {
                    DeleteTriggerOfItem_AURPDRet = true;
                    SetComplete();
                    return DeleteTriggerOfItem_AURPDRet;
                }

                DeleteTriggerOfItem_AURPDRet = false;
                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：删除商品档案的触发器：AutoUpdateRetailPriceDetail 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                DeleteTriggerOfItem_AURPDRet = false;

                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：删除商品档案的触发器：AutoUpdateRetailPriceDetail 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return DeleteTriggerOfItem_AURPDRet;
        }
        /// <summary>
        /// Follows the same pattern as DeleteTriggerOfItem_AURPD, but for the AutoSynchronize
        /// trigger. It must run before CreateTriggerOfItem_AS whenever that trigger exists, because
        /// the create statement has no existence check.
        /// </summary>
        private bool DeleteTriggerOfItem_AS(Connection conn, ref string strErr)
        {
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

            string strSQL = "";
            bool DeleteTriggerOfItem_ASRet = false;
            object recordsAffected;

            try
            {
                //删除原有的同名触发器
                strSQL = "IF EXISTS(SELECT 1 FROM dbo.sysobjects WHERE id=object_id('dbo.AutoSynchronize') AND type='TR')\r\n";
                strSQL = Strings.Trim(strSQL) + " DROP TRIGGER dbo.AutoSynchronize";
                conn.Execute(strSQL, out recordsAffected, -1);
                if (conn.Errors.Count > 0)
                {
                    strErr = "内部错误：删除商品档案的触发器：AutoSynchronize 失败！" + "\r\n" + "详细信息：" + conn.Errors[0].Description;
                }
                else
                {
                    DeleteTriggerOfItem_ASRet = true;
                    SetComplete();
                    return DeleteTriggerOfItem_ASRet;
                }

                DeleteTriggerOfItem_ASRet = false;
                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：删除商品档案的触发器：AutoSynchronize 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                DeleteTriggerOfItem_ASRet = false;

                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：删除商品档案的触发器：AutoSynchronize 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return DeleteTriggerOfItem_ASRet;
        }
        /// <summary>
        /// Recreates AutoUpdateRetailPriceDetail, which fires on each UPDATE of dbo.Item and
        /// refreshes fdtmTimeStamp on that item's RetailPriceDetail rows. If a trigger of that name
        /// still exists, CREATE TRIGGER fails and the method ends in its failure path.
        /// </summary>
        private bool CreateTriggerOfItem_AURPD(Connection conn, ref string strErr)
        {
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

            string strSQL = "";
            bool CreateTriggerOfItem_AURPDRet = false;
            object recordsAffected;

            try
            {
                //重建Item表中修改商品属性后更新价格表明细的触发器
                strSQL = "CREATE TRIGGER AutoUpdateRetailPriceDetail ON dbo.Item FOR UPDATE\r\n";
                strSQL = Strings.Trim(strSQL) + "AS\r\n";
                strSQL = Strings.Trim(strSQL) + "BEGIN\r\n";
                // Strings.Trim strips spaces but not CR or LF, so each line ending survives the
                // repeated trimming and closes this -- comment before the next line is appended.
                strSQL = Strings.Trim(strSQL) + " --取商品ID，账套ID\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @ItemID varchar(40)\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @AccountID varchar(40)\r\n";
                // Reads the account and item ids from the inserted pseudo-table, which holds the
                // new values of the updated row.
                strSQL = Strings.Trim(strSQL) + " SELECT @AccountID=fchrAccountID,@ItemID=fchrItemID FROM inserted\r\n";

                //按时间或时间戳
                strSQL = Strings.Trim(strSQL) + " --更新价格表明细\r\n";
                // Only the timestamp changes, and the account filter leaves detail rows of other
                // accounts with the same item id untouched.
                strSQL = Strings.Trim(strSQL) + " UPDATE dbo.RetailPriceDetail SET fdtmTimeStamp=GETDATE() WHERE fchrItemID=@ItemID AND fchrAccountID=@AccountID\r\n";
                strSQL = Strings.Trim(strSQL) + "END\r\n";
                conn.Execute(strSQL, out recordsAffected, -1);
                if (conn.Errors.Count > 0)
                {
                    strErr = "内部错误：恢复商品档案的触发器：AutoUpdateRetailPriceDetail 失败！" + "\r\n" + "详细信息：" + conn.Errors[0].Description;
                }
                else
                {
                    CreateTriggerOfItem_AURPDRet = true;
                    SetComplete();
                    return CreateTriggerOfItem_AURPDRet;
                }

                CreateTriggerOfItem_AURPDRet = false;
                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：恢复商品档案的触发器：AutoUpdateRetailPriceDetail 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                CreateTriggerOfItem_AURPDRet = false;

                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：恢复商品档案的触发器：AutoUpdateRetailPriceDetail 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return CreateTriggerOfItem_AURPDRet;
        }
        /// <summary>
        /// Recreates AutoSynchronize, an INSERT trigger on dbo.Item that works only when syncing is
        /// enabled for the account. It then adds the new item to the account's retail price quotes
        /// with VIP prices, makes sure the account has a RetailItemClass row, and links the item's
        /// type to that row.
        /// </summary>
        private bool CreateTriggerOfItem_AS(Connection conn, ref string strErr)
        {
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();

            string strSQL = "";
            bool CreateTriggerOfItem_ASRet = false;
            object recordsAffected;

            try
            {
                //重建Item表中自动在零售商品类型表下增加商品的触发器
                strSQL = "CREATE TRIGGER AutoSynchronize ON dbo.Item FOR INSERT\r\n";
                strSQL = Strings.Trim(strSQL) + "AS\r\n";
                strSQL = Strings.Trim(strSQL) + "BEGIN\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @ItemID uniqueidentifier    --商品ID\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @ItemTypeID uniqueidentifier    --所属商品类型ID\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @AccountID uniqueidentifier --所属账套ID\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @Price decimal(28,6)        --商品价格\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @NoUsed bit         --启用／停用标志\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @ItemID=fchrItemID, @ItemTypeID=fchrItemTypeID, @AccountID=fchrAccountID, @Price=flotPrice, @NoUsed=fbitNoUsed FROM inserted\r\n";
                strSQL = Strings.Trim(strSQL) + "\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @IsAutoSynchronize AS nvarchar(120)\r\n";
                // If the account has no PriceAutoSynchronizeItem setting, the variable stays NULL.
                // The IF test below is then unknown, and nothing is synchronized.
                strSQL = Strings.Trim(strSQL) + " SELECT @IsAutoSynchronize=fchrValue FROM dbo.Setting WHERE fchrParamterCode='PriceAutoSynchronizeItem' AND fchrAccountID=@AccountID\r\n";
                strSQL = Strings.Trim(strSQL) + "\r\n";

                //只有“价格自动同步商品”对应的参数值为1且商品未停用时，才自动同步商品
                strSQL = Strings.Trim(strSQL) + " IF @IsAutoSynchronize=1 AND @NoUsed=0\r\n";
                strSQL = Strings.Trim(strSQL) + " BEGIN\r\n";

                //首先获取会员等级折扣率
                strSQL = Strings.Trim(strSQL) + " DECLARE @VipLevelDiscountRate1 decimal(26,9)\r\n";
                // Looks up the fixed levels 1 to 6 in VipCardType by fintLevel. A level with no
                // row leaves its variable NULL.
                strSQL = Strings.Trim(strSQL) + " SELECT @VipLevelDiscountRate1=fdecvipdiscountrate FROM VipCardType WHERE fintLevel=1\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @VipLevelDiscountRate2 decimal(26,9)\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @VipLevelDiscountRate2=fdecvipdiscountrate FROM VipCardType WHERE fintLevel=2\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @VipLevelDiscountRate3 decimal(26,9)\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @VipLevelDiscountRate3=fdecvipdiscountrate FROM VipCardType WHERE fintLevel=3\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @VipLevelDiscountRate4 decimal(26,9)\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @VipLevelDiscountRate4=fdecvipdiscountrate FROM VipCardType WHERE fintLevel=4\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @VipLevelDiscountRate5 decimal(26,9)\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @VipLevelDiscountRate5=fdecvipdiscountrate FROM VipCardType WHERE fintLevel=5\r\n";
                strSQL = Strings.Trim(strSQL) + " DECLARE @VipLevelDiscountRate6 decimal(26,9)\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @VipLevelDiscountRate6=fdecvipdiscountrate FROM VipCardType WHERE fintLevel=6\r\n";
                // A missing level defaults to 100, read as a percentage, so that level's VIP price
                // equals the retail price.
                strSQL = Strings.Trim(strSQL) + " SET @VipLevelDiscountRate1=ISNULL(@VipLevelDiscountRate1,100.000000000)\r\n";
                strSQL = Strings.Trim(strSQL) + " SET @VipLevelDiscountRate2=ISNULL(@VipLevelDiscountRate2,100.000000000)\r\n";
                strSQL = Strings.Trim(strSQL) + " SET @VipLevelDiscountRate3=ISNULL(@VipLevelDiscountRate3,100.000000000)\r\n";
                strSQL = Strings.Trim(strSQL) + " SET @VipLevelDiscountRate4=ISNULL(@VipLevelDiscountRate4,100.000000000)\r\n";
                strSQL = Strings.Trim(strSQL) + " SET @VipLevelDiscountRate5=ISNULL(@VipLevelDiscountRate5,100.000000000)\r\n";
                strSQL = Strings.Trim(strSQL) + " SET @VipLevelDiscountRate6=ISNULL(@VipLevelDiscountRate6,100.000000000)\r\n";
                strSQL = Strings.Trim(strSQL) + "\r\n";

                //增加零售价格表明细
                strSQL = Strings.Trim(strSQL) + " INSERT INTO dbo.RetailPriceDetail(fchrItemID,flotRetailPrice,fchrQuoteID,fchrAccountID,fchrdetailID,fdtmTimeStamp,fbitSpecial,\r\n";
                strSQL = Strings.Trim(strSQL) + "     flotVipPrice1,\r\n";
                strSQL = Strings.Trim(strSQL) + "     flotVipPrice2,\r\n";
                strSQL = Strings.Trim(strSQL) + "     flotVipPrice3,\r\n";
                strSQL = Strings.Trim(strSQL) + "     flotVipPrice4,\r\n";
                strSQL = Strings.Trim(strSQL) + "     flotVipPrice5,\r\n";
                strSQL = Strings.Trim(strSQL) + "     flotVipPrice6)\r\n";
                strSQL = Strings.Trim(strSQL) + " SELECT @ItemID,@Price,fchrQuoteID,@AccountID,NEWID(),GETDATE(),0,\r\n";
                // Rates are percentages: a price of 80 with a level rate of 95 gives 80*95/100 =
                // 76.
                strSQL = Strings.Trim(strSQL) + "     @Price*@VipLevelDiscountRate1/100,\r\n";
                strSQL = Strings.Trim(strSQL) + "     @Price*@VipLevelDiscountRate2/100,\r\n";
                strSQL = Strings.Trim(strSQL) + "     @Price*@VipLevelDiscountRate3/100,\r\n";
                strSQL = Strings.Trim(strSQL) + "     @Price*@VipLevelDiscountRate4/100,\r\n";
                strSQL = Strings.Trim(strSQL) + "     @Price*@VipLevelDiscountRate5/100,\r\n";
                strSQL = Strings.Trim(strSQL) + "     @Price*@VipLevelDiscountRate6/100\r\n";
                strSQL = Strings.Trim(strSQL) + " FROM RetailPrice\r\n";
                strSQL = Strings.Trim(strSQL) + " WHERE fchrAccountID=@AccountID AND fchrQuoteID NOT IN (SELECT fchrQuoteID FROM RetailPriceDetail WHERE fchrAccountID=@AccountID AND fchrItemID=@ItemID)\r\n";
                strSQL = Strings.Trim(strSQL) + "\r\n";

                //如果当前账套还没有零售商品类型表，则新建之
                strSQL = Strings.Trim(strSQL) + "  --如果当前账套不存在零售商品类型表，就新增之\r\n";
                // Creates the account's RetailItemClass row on first use, taking its code and name
                // from the account id text and a new quote id from NEWID(). GetItemClassID treats
                // more than one such row per account as a data error.
                strSQL = Strings.Trim(strSQL) + "  IF NOT EXISTS (SELECT 1 FROM dbo.RetailItemClass WHERE fchrAccountID=@AccountID)\r\n";
                strSQL = Strings.Trim(strSQL) + "  BEGIN\r\n";
                strSQL = Strings.Trim(strSQL) + "   INSERT INTO dbo.RetailItemClass(fchrAccountID,fchrQuoteCode,fdtmDate,fchrQuoteName,fchrQuoteID,fchrMemo,fbitExport,fbitAssigned,fdtmAssigned,fbitDistrabuted,fchrTimeStamp)\r\n";
                // Style 121 writes the date as yyyy-mm-dd hh:mi:ss.mmm text, the same form used
                // when the timestamp is refreshed below.
                strSQL = Strings.Trim(strSQL) + "   VALUES(@AccountID,CONVERT(nvarchar(40),@AccountID),GETDATE(),CONVERT(nvarchar(50),@AccountID),NEWID(),'',0,0,NULL,0,CONVERT(nvarchar(50),GETDATE(),121))\r\n";
                strSQL = Strings.Trim(strSQL) + "  END\r\n";
                strSQL = Strings.Trim(strSQL) + "  \r\n";

                //增加零售商品类型表明细
                strSQL = Strings.Trim(strSQL) + " DECLARE @RetailItemClassID AS uniqueidentifier\r\n";
                // Reads the class id that the block above ensures exists. If several rows match,
                // T-SQL keeps the value from the last row it reads.
                strSQL = Strings.Trim(strSQL) + " SELECT @RetailItemClassID=fchrQuoteID FROM RetailItemClass\r\n";
                strSQL = Strings.Trim(strSQL) + " WHERE fchrAccountID=@AccountID-- AND fchrQuoteID NOT IN (SELECT fchrQuoteID FROM RetailItemClassDetail WHERE fchrAccountID=@AccountID AND fchrItemTypeID=@ItemTypeID)\r\n";
                strSQL = Strings.Trim(strSQL) + "  --IF @RetailItemClassID IS NOT NULL\r\n";
                // Links the item's type to the class at most once per account and type, and
                // refreshes the class's fchrTimeStamp only when a link is added.
                strSQL = Strings.Trim(strSQL) + "  IF NOT EXISTS(SELECT 1 FROM RetailItemClassDetail WHERE fchrAccountID=@AccountID AND fchrItemTypeID=@ItemTypeID)\r\n";
                strSQL = Strings.Trim(strSQL) + "  BEGIN\r\n";
                strSQL = Strings.Trim(strSQL) + "   INSERT INTO dbo.RetailItemClassDetail(fchrAccountID,fchrQuoteID,fchrItemTypeID,fchrdetailID)\r\n";
                strSQL = Strings.Trim(strSQL) + "   VALUES(@AccountID,@RetailItemClassID,@ItemTypeID,NEWID())\r\n";

                //更新零售商品类型表时间戳
                strSQL = Strings.Trim(strSQL) + "   --更新零售商品类型表时间戳(９月22日修改)\r\n";
                strSQL = Strings.Trim(strSQL) + "   UPDATE dbo.RetailItemClass SET fchrTimeStamp=CONVERT(nvarchar(50),GETDATE(),121) WHERE fchrQuoteID=@RetailItemClassID AND fchrAccountID=@AccountID\r\n";
                strSQL = Strings.Trim(strSQL) + "  END\r\n";
                strSQL = Strings.Trim(strSQL) + " END\r\n";
                strSQL = Strings.Trim(strSQL) + "END\r\n";
                // The whole trigger is sent as one batch, so syntax errors in its body surface
                // here rather than when items are inserted.
                conn.Execute(strSQL, out recordsAffected, -1);
                if (conn.Errors.Count > 0)
                {
                    strErr = "内部错误：恢复商品档案的触发器：AutoSynchronize 失败！" + "\r\n" + "详细信息：" + conn.Errors[0].Description;
                }
                else
                {
                    CreateTriggerOfItem_ASRet = true;
                    SetComplete();
                    return CreateTriggerOfItem_ASRet;
                }

                CreateTriggerOfItem_ASRet = false;
                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：恢复商品档案的触发器：AutoSynchronize 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                CreateTriggerOfItem_ASRet = false;

                if (Strings.Trim(strErr) == "")
                {
                    //发生错误所作的处理
                    strErr = "内部错误：恢复商品档案的触发器：AutoSynchronize 失败！" + "\r\n" + "详细信息：" + Information.Err().Description;
                }
                SetAbort();
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return CreateTriggerOfItem_ASRet;
        }

		/// <summary>
		/// COM dispatch interface that the class implements, and its GUID matches InterfaceId.
		/// Late-bound clients call members by DispId, so existing numbers must keep their meaning.
		/// </summary>
		[Guid("7BDAD008-AE2D-410F-9586-D70CD98DEA39"), ComVisible(true)]
		public interface _ClsRetailItemType
		{
			[DispId(1)]
			object SaveReceipt(string UserInfo, object StrInXML, ref object StrOutXML, ref object ErrDesc);

			/// <summary>
			/// Exposes GetItemClassID to COM clients, which pass in their own ADO Connection.
			/// </summary>
			[DispId(2)]
			string GetItemClassID(Connection conn, string AccountID, ref string strErr);

			[DispId(3)]
			string GetCurItemClassID(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);

			[DispId(4)]
			string SetUsed(string UserInfo, object InXmlData, ref object OutXmlData, ref object ErrDesc);

			[DispId(5)]
			object SaveItemAdjust(string UserInfo, object inXML, ref object outXml, ref object ErrDesc);
		}
	}
}

/*
 * A COM+ component that requires a transaction and switches off a whole-order discount gift
 * combination. It does this by running a stored procedure over an ADODB connection the caller
 * supplies. Both inputs are quote-escaped by QuoteSqlValue before being spliced into the exec
 * string. Failure comes back as false, with a message in strErr. SetAbort and SetComplete vote on
 * the surrounding transaction only when one exists.
 */
using System;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using ADODB;
using UFIDA.U8.DRP.Lib.Base;
using SystemApp = System;

namespace U860RM_Public
{
 namespace U860RM_Public
	{
        [
            Transaction(TransactionOption.Required),
            ProgId("U860RM_Public.ClsWholeFavorable"),
            ClassInterface(ClassInterfaceType.None),
            Guid(ClsWholeFavorable.ClassId),
            ComClass(ClsWholeFavorable.ClassId, ClsWholeFavorable.InterfaceId, ClsWholeFavorable.EventsId)
        ]
        public partial class ClsWholeFavorable:ServicedComponent,ClsWholeFavorable._ClsWholeFavorable
		    {
        #region COM GUIDs
			// These  GUIDs provide the COM identity for this class 
			// and its COM interfaces. If you change them, existing 
			// clients will no longer be able to access the class.
            public const string ClassId      = "DC81F0A1-C701-401F-8B04-5E848BF9484D";
            /// <summary>
            /// EventsId holds the same string as ClassId.
            /// </summary>
            public const string InterfaceId  = "422FB280-22B9-469D-94E7-122B633975A2";
            public const string EventsId     = "DC81F0A1-C701-401F-8B04-5E848BF9484D";
			#endregion

        #region 错误类型声明
        private const string ErrUnknown = "未知错误";
        #endregion

        #region 私有常量声明
        private const string myUnhandledError = "U860RM_Public.ClsWholeFavorable";
        #endregion

        public ClsWholeFavorable()
        {
        }

        #region 无条件停用整单折扣赠品组合

        /// <summary>
        /// Returns true only when Conn.Errors is empty after Execute; any entry, even one the
        /// provider adds as a warning, counts as failure, and only the first entry's Description is
        /// reported.
        /// </summary>
        public bool NoUsedWFGiftPromotion(ADODB.Connection Conn, string AccountID, string WholeFavorableID, ref string strErr)
        {

            try
            {
                // Both values are escaped before splicing, so an account ID of O'Neil is sent as
                // 'O''Neil' and does not end the literal early.
                string strSql = "exec dt_U8RM_NoUsedWFGiftPromotion '" + QuoteSqlValue(AccountID) + "', '" + QuoteSqlValue(WholeFavorableID) + "'";
                object obj;
                Conn.Execute(strSql, out obj);
                if (Conn.Errors.Count > 0)
                {
                    strErr = "内部错误：停用整单折扣赠品组合失败！\r\n详细信息：" + Conn.Errors[0].Description;
                }
                else
                {
                    return true;
                }

                return false;
            }
            catch (SystemApp.Exception ex)
            {
                //如果未发生错误返回，那么strErr就没有被赋值,所以strErr就为空，报错时忽略
                if (Strings.Trim(strErr) == "")
                {
                    strErr = "内部错误：停用整单折扣赠品组合失败！\r\n详细信息：" + ex.Message;
                }
                return false;
            }
        }

        private static string QuoteSqlValue(string value)
        {
            // A null value becomes the empty string, and each single quote is doubled; for
            // example, a'b becomes a''b.
            return (value ?? "").Replace("'", "''");
        }

        #endregion
        #region ServicedComponent 重写成员
		protected override void Activate()
		{
		}

		/// <summary>
		/// Pooling is disabled, so transactional instances are not reused across activations.
		/// </summary>
		protected override bool CanBePooled()
		{
			return false;
		}

		protected override void Deactivate()
		{
		}

        /// <summary>
        /// The IsInTransaction check keeps the abort vote from being cast when the object runs
        /// without a COM+ transaction context.
        /// </summary>
        private void SetAbort()
        {
            if (System.EnterpriseServices.ContextUtil.IsInTransaction)
            {
                System.EnterpriseServices.ContextUtil.SetAbort();
            }
        }


        private void SetComplete()
        {
            if (System.EnterpriseServices.ContextUtil.IsInTransaction)
            {
                System.EnterpriseServices.ContextUtil.SetComplete();
            }
        }
		#endregion

        /// <summary>
        /// The DispId numbers are what late-bound COM clients bind to; SaveReceipt is exposed as
        /// DispId 1.
        /// </summary>
        [Guid(ClsWholeFavorable.InterfaceId), ComVisible(true)]
        public interface _ClsWholeFavorable
        {
            [DispId(1)]
            object SaveReceipt(string UserInfo, object strInXml, ref object strOutXML, ref object ErrDesc);

            [DispId(2)]
            bool NoUsedWFGiftPromotion(ADODB.Connection Conn, string AccountID, string WholeFavorableID, ref string strErr);
        }
	}

 }
}

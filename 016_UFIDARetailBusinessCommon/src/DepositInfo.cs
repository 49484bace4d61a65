/*
 * Holds a deposit voucher's header and its line table, and turns them into the XML request string
 * that DepositOnlineOperator.SaveDepositVouch sends to the online handler. The layout matches the
 * deposit adjustment request. It has a Filter section naming the SaveDepositVouch operation and
 * the UI culture, a Head row from the properties, and a Detail row per table row. This header also
 * adds the retail voucher code and ID the deposit belongs to, and each line also carries a price.
 * No property is checked or defaulted, so everything ToString reads must be set beforehand.
 */
using System.Text;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 寄存信息
    /// </summary>
    public class DepositInfo
    {
        /// <summary>
        /// Every private field here backs one public property and appears in exactly one Head
        /// attribute written by ToString; fields left null are written as empty attribute values.
        /// </summary>
        private string fchrDepositID;
        /// <summary>
        /// 寄存单号
        /// </summary>
        public string DepositID
        {
            get { return fchrDepositID; }
            set { fchrDepositID = value; }
        }

        private string fchrAccountID;
        /// <summary>
        /// 帐套
        /// </summary>
        public string AccountID
        {
            get { return fchrAccountID; }
            set { fchrAccountID = value; }
        }

        private string fchrStoreDefineID;
        /// <summary>
        /// 店铺ID
        /// </summary>
        public string StoreDefineID
        {
            get { return fchrStoreDefineID; }
            set { fchrStoreDefineID = value; }
        }

        private string fchrDepartmentID;
        /// <summary>
        /// 柜组ID
        /// </summary>
        public string DepartmentID
        {
            get { return fchrDepartmentID; }
            set { fchrDepartmentID = value; }
        }

        private string fdtmDate;
        /// <summary>
        /// 日期
        /// </summary>
        public string Date
        {
            get { return fdtmDate; }
            set { fdtmDate = value; }
        }

        private string fchrSquadID;
        /// <summary>
        /// 班次
        /// </summary>
        public string SquadID
        {
            get { return fchrSquadID; }
            set { fchrSquadID = value; }
        }

        private string fchrSquadName;
        /// <summary>
        /// 班次名称
        /// </summary>
        public string SquadName
        {
            get { return fchrSquadName; }
            set { fchrSquadName = value; }
        }

        private string fchrCode;
        /// <summary>
        /// 单号
        /// </summary>
        public string Code
        {
            get { return fchrCode; }
            set { fchrCode = value; }
        }

        private string fchrMaker;
        /// <summary>
        /// 制单人员
        /// </summary>
        public string Maker
        {
            get { return fchrMaker; }
            set { fchrMaker = value; }
        }

        /// <summary>
        /// ToString writes this value as the ftinType attribute of the Head row.
        /// </summary>
        private string fchrType;
        /// <summary>
        /// 单据类型
        /// </summary>
        public string VouchType
        {
            get { return fchrType; }
            set { fchrType = value; }
        }

        private string fchrVipConsumerID;
        /// <summary>
        /// 会员ID
        /// </summary>
        public string VipConsumerID
        {
            get { return fchrVipConsumerID; }
            set { fchrVipConsumerID = value; }
        }

        /// <summary>
        /// Written as fchrRetailCode in the Head row, beside RetailVouchID, so the request carries
        /// both the retail voucher's code and its ID.
        /// </summary>
        private string fchrRetailCode;
        /// <summary>
        /// 寄存的零售单号
        /// </summary>
        public string RetailCode
        {
            get { return fchrRetailCode; }
            set { fchrRetailCode = value; }
        }

        /// <summary>
        /// Has no documentation of its own; ToString writes it as the fchrRetailVouchID attribute,
        /// placeholder {12} of the Head row.
        /// </summary>
        private string fchrRetailVouchID;
        public string RetailVouchID
        {
            get { return fchrRetailVouchID; }
            set { fchrRetailVouchID = value; }
        }

        private string fchrMemo;
        /// <summary>
        /// 备注
        /// </summary>
        public string Memo
        {
            get { return fchrMemo; }
            set { fchrMemo = value; }
        }

        /// <summary>
        /// Must be non-null and have each column named in the detail loop, including flotPrice,
        /// which the adjustment voucher's table does not need; a missing column makes the DataRow
        /// indexer throw.
        /// </summary>
        private System.Data.DataTable dtDetail;
        /// <summary>
        /// 寄存明细
        /// </summary>
        public System.Data.DataTable DetailData
        {
            get { return dtDetail; }
            set { dtDetail = value; }
        }

        /// <summary>
        /// 保存寄存单在线传输的数据
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            StringBuilder sbOutput = new StringBuilder();
            // The request opens with a data element whose Filter section selects the operation on
            // the receiving side.
            sbOutput.Append("<data><Filter>");
            // ToString("d") writes SaveDepositVouch as its numeric enum value, which is what the
            // handler compares fintType against.
            sbOutput.AppendFormat(
                "<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>",
                "fintType",
                "=",
                "",
                DepositOnlineOperatorType.SaveDepositVouch.ToString("d"),
                "");
            // Carries the UICultureName system parameter so the handler can reply in the client's
            // culture.
            sbOutput.AppendFormat(
            "<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>",
            "Language",
            "=",
            "",
            UFIDA.Retail.Common.Tools.GetStringSysPara("UICultureName"),
            "");
            sbOutput.Append("</Filter>");

            sbOutput.Append("<Head>");
            // Fourteen arguments fill placeholders {0} to {13} in order; an unset property, such
            // as RetailCode for a deposit with no retail voucher, is written as an empty
            // attribute.
            sbOutput.AppendFormat("<Row fchrDepositID='{0}' fchrAccountID='{1}' fchrStoreDefineID='{2}' fchrDepartmentID='{3}' fdtmDate='{4}' fchrSquadID='{5}' fchrSquadName='{6}' fchrCode='{7}' fchrMaker='{8}' ftinType='{9}' fchrVipConsumerID='{10}' fchrRetailCode='{11}' fchrRetailVouchID='{12}' fchrMemo='{13}' />",
                this.DepositID,
                this.AccountID,
                this.StoreDefineID,
                this.DepartmentID,
                this.Date,
                this.SquadID,
                this.SquadName,
                this.Code,
                this.Maker,
                this.VouchType,
                this.VipConsumerID,
                this.RetailCode,
                this.RetailVouchID,
                this.Memo);
            sbOutput.Append("</Head>");

            sbOutput.Append("<Detail>");
            // An empty table produces an empty Detail section; a null DetailData throws
            // NullReferenceException at Rows.
            for (int i = 0; i < this.DetailData.Rows.Count; i++)
            {
                // The loop index i is sent as ftinOrder, so the first row is order 0 and the
                // fourth is order 3, whatever order values the table holds.
                System.Data.DataRow dr = this.DetailData.Rows[i];

                // There are 24 placeholders, one more than the adjustment voucher's template, for
                // flotPrice; each argument below must stay at the position of its placeholder.
                string formatStr = "<Row fchrItemID='{0}' fchrBatchCode='{1}' fdtmProduceDate='{2}' fchrUnitID='{3}' fchrUnitName='{4}' flotQuantity='{5}' fchrDepositUnitID='{6}' fchrDepositUnitName='{7}' flotDepositQuantity='{8}' fchrFree1='{9}' fchrFree2='{10}' fchrFree3='{11}' fchrFree4='{12}' fchrFree5='{13}' fchrFree6='{14}' fchrFree7='{15}' fchrFree8='{16}' fchrFree9='{17}' fchrFree10='{18}'  ftinOrder='{19}' fchrMemo='{20}' flotBeforeQuantity='{21}' flotAfterQuantity='{22}' flotPrice='{23}'/>";
                // Unit ID and name come from the fchrSelectedUnit columns but are written as
                // fchrUnitID and fchrUnitName; the production date is formatted by
                // Tools.FormatText with "D", and quantities and price are read through
                // GetDblColumnValue.
                sbOutput.AppendFormat(formatStr
                    , Tools.GetStringColumnValue(dr["fchrItemID"])
                    , Tools.GetStringColumnValue(dr["fchrBatchCode"])
                    , Tools.FormatText(Tools.GetStringColumnValue(dr["fdtmProduceDate"]), "D")
                    , Tools.GetStringColumnValue(dr["fchrSelectedUnitID"])
                    , Tools.GetStringColumnValue(dr["fchrSelectedUnitName"])
                    , Tools.GetDblColumnValue(dr["flotQuantity"])
                    , Tools.GetStringColumnValue(dr["fchrDepositUnitID"])
                    , Tools.GetStringColumnValue(dr["fchrDepositUnitName"])
                    , Tools.GetDblColumnValue(dr["flotDepositQuantity"])
                    , Tools.GetStringColumnValue(dr["fchrFree1"])
                    , Tools.GetStringColumnValue(dr["fchrFree2"])
                    , Tools.GetStringColumnValue(dr["fchrFree3"])
                    , Tools.GetStringColumnValue(dr["fchrFree4"])
                    , Tools.GetStringColumnValue(dr["fchrFree5"])
                    , Tools.GetStringColumnValue(dr["fchrFree6"])
                    , Tools.GetStringColumnValue(dr["fchrFree7"])
                    , Tools.GetStringColumnValue(dr["fchrFree8"])
                    , Tools.GetStringColumnValue(dr["fchrFree9"])
                    , Tools.GetStringColumnValue(dr["fchrFree10"])
                    , Tools.GetStringColumnValue(i)
                    , Tools.GetStringColumnValue(dr["fchrMemo"])
                    , Tools.GetDblColumnValue(dr["flotBeforeQuantity"])
                    , Tools.GetDblColumnValue(dr["flotAfterQuantity"])
                    , Tools.GetDblColumnValue(dr["flotPrice"])
                    );
            }
            sbOutput.Append("</Detail>");
            // Closing data ends the single root element opened at the start of the string.
            sbOutput.Append("</data>");

            return sbOutput.ToString();
        }
    }
}

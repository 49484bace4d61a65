/*
 * Holds the header of a retail voucher as typed fields and converts it between a DataRow and a
 * one-row DataTable. A new instance takes its department, shift, maker and edit permission from
 * system parameters. The DataRow constructor runs that default constructor first, then overwrites
 * most fields column by column through GetValue, which turns a missing column into DBNull.
 * GetRetailVouch goes the other way: it gets an empty schema from GetRetailVouchTableStruct, fills
 * one row, derives several columns from other fields, and returns the table. Some fields are only
 * written out and never loaded, and a few are read and written under different column names.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.Discount
{
	/// <summary>
	/// 零售单-表头对象
	/// </summary>
    public class ModelRetailVouch
    {
        /// <summary>
        /// Backing field of WechatGiftToken. It starts as an empty string, the row constructor
        /// never loads it, and GetRetailVouch writes it only when it is non-empty, so it reaches
        /// the output table only after code sets it.
        /// </summary>
        private string fchrWechatGiftToken = "";
        /// <summary>
        /// Loaded by the row constructor only when the source table has an fchrAppointdate column;
        /// otherwise it stays null. GetRetailVouch skips null or empty values, which leaves the
        /// output column DBNull.
        /// </summary>
        public string Appointdate { get; set; }

        /// <summary>
        /// Same handling as Appointdate, through the optional fchrAppointtime column.
        /// </summary>
        public string Appointtime { get; set; }
        /// <summary>
        /// Never loaded from a DataRow. GetRetailVouch only tests this and cashCodeMobilePhone for
        /// emptiness to decide whether fchrYLStoredCardCode gets a value in the cash-code branch.
        /// </summary>
        public string cashCode;

        /// <summary>
        /// Neither the constructors nor GetRetailVouch read or write cashCodeTopGatheringMoney,
        /// cashCodeBeforeMoney, cashCodeBeforeDisMoney or cashCodeMemo; they exist only on the
        /// object.
        /// </summary>
        public string cashCodeTopGatheringMoney;

        public double cashCodeBeforeMoney;

        public double cashCodeBeforeDisMoney;

        /// <summary>
        /// Only its emptiness matters to this class: GetRetailVouch checks it together with
        /// cashCode and never writes its own value to any column.
        /// </summary>
        public string cashCodeMobilePhone;

        public string cashCodeMemo;
        /// <summary>
        /// Backing field of YLStoredCardCode. The row constructor does not load it. When it is
        /// non-empty, GetRetailVouch writes it after the cash-code branch, so it replaces anything
        /// that branch put into fchrYLStoredCardCode.
        /// </summary>
        private string ylStoredCardCode;
        public string YLStoredCardCode
        {
            set
            {
                ylStoredCardCode = value;
            }
            get
            {
                return ylStoredCardCode;
            }
        }
        public string WechatGiftToken
        {
            set
            {
                this.fchrWechatGiftToken = value;
            }
            get
            {
                return fchrWechatGiftToken;
            }
        }
        /// <summary>
        /// openID, wechatID and vipMobilePhone stay null unless code sets them or the source table
        /// has the matching optional column. GetRetailVouch writes each of them only when it is
        /// non-empty.
        /// </summary>
        private string openID;
        private string wechatID;
        private string vipMobilePhone;
        public string VIPMobilePhone
        {
            set
            {
                vipMobilePhone = value;
            }
            get
            {
                return vipMobilePhone;
            }
        }
        /// <summary>
        /// Held as a string even though the fintWechatID column is an int. GetRetailVouch converts
        /// it with GetIntColumnValue and writes it only when it is non-empty.
        /// </summary>
        public string WechatID
        {
            set
            {
                wechatID = value;
            }
            get
            {
                return wechatID;
            }
        }
        public string OpenID
        {
            set
            {
                openID = value;
            }
            get
            {
                return openID;
            }
        }

        /// <summary>
        /// 构造函数
        /// </summary>
        public ModelRetailVouch()
        {
            // Field initializers have already run at this point, so fdtmDate already holds the
            // LoginDate parameter. If the department or shift parameter is null, the matching
            // field keeps its empty-string initializer.
            if (SysPara.GetSysPara("部门ID") != null)
            {
                this.fchrDepartmentID = UFIDA.Retail.Common.Tools.GetStringColumnValue(SysPara.GetSysPara("部门ID"));
            }
            if (SysPara.GetSysPara("班次ID") != null)
            {
                this.fchrSquadID = UFIDA.Retail.Common.Tools.GetStringColumnValue(SysPara.GetSysPara("班次ID"));
            }
            //BOS端无操作员权限，还款时会取不到操作员，置成“未知”
            if (Tools.GetStringSysPara("操作员名称").Equals(""))
            {
                this.fchrMaker = "未知";
            }
            else
            {
                this.fchrMaker = Tools.GetStringSysPara("操作员名称");
            }
            // Every instance starts with an OweCustomer object, so GetRetailVouch takes the branch
            // that reads OweCustID. With an empty ID, that branch writes fbitIsOwe as 0.
            oweCustomer = new OweCustomer();

            // fbitModify is 1 from its initializer and drops to 0 only when the
            // RetailCanEditAfterSave parameter is false. The DataRow constructor later overwrites
            // it with the stored column value in any case.
            if (!UFIDA.Retail.Common.Tools.GetBoolSysPara("RetailCanEditAfterSave"))
            {
                this.fbitModify = 0;
            }
        }

        /// <summary>
        /// Rebuilds a header from a stored row. The chained default constructor supplies session
        /// defaults first, but every field assigned below then takes whatever the Tools converter
        /// makes of the column value, including the DBNull that GetValue returns for a missing
        /// column. The row constructor does not load ftinOffLine, fbitMadeIn, fdtmshipmentdate,
        /// fchrDRPECOrderID, fbitChangeNo, fchrChangeNoItemID, fchrPickupCode, fbitOfflinePointed
        /// or the YLStoredCardCode and WechatGiftToken fields, so these keep their initial values.
        /// </summary>
        public ModelRetailVouch(DataRow objRow)
            : this()
        {
            // fbitExport is the one flag held as a bool, matching its bool column. The other flags
            // are ints.
            fbitExport = UFIDA.Retail.Common.Tools.GetBoolColumnValue(this.GetValue(objRow, "fbitExport"));
            fbitNegative = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitNegative"));
            fchrBackID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrBackID"));
            fchrCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCode"));
            fchrCoRetailVouchID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCoRetailVouchID"));
            // Replaces the department taken from the DepartmentID system parameter, even when this
            // row lacks the column. The same applies to fchrSquadID below.
            fchrDepartmentID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrDepartmentID"));
            fchrDiscountCardCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrDiscountCardCode"));
            fchrDiscountCardNo = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrDiscountCardNo"));
            // Replaces the initializer value of 100 with the converted column, so a row without a
            // rate does not keep 100. The same holds for flotWholeDiscountRate further down.
            flotDiscountCardRate = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotDiscountCardRate"));
            fchrGatheringVouchID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrGatheringVouchID"));
            // The maker loaded here replaces both the operator-name parameter and the fallback set
            // by the default constructor.
            fchrMaker = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrMaker"));
            fchrRetailReportID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrRetailReportID"));
            fchrRetailVouchID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrRetailVouchID"));
            fchrRetailVouchRelatingID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrRetailVouchRelatingID"));
            fchrSaleTypeCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrSaleTypeCode"));
            fchrSquadID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrSquadID"));
            fchrVerifier = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrVerifier"));
            fchrWholeDiscountCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrWholeDiscountCode"));
            // The VIP discount rate is read as a string and stays a string end to end. The other
            // rates are doubles.
            fdecvipdiscountrate = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fdecvipdiscountrate"));
            fchrPromotionPloyID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrPromotionPloyID"));
            fchrPromotionPloyIDList = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrPromotionPloyIDList"));            
            // Convert.ToDateTime throws on DBNull and on values it cannot convert. A missing or
            // null fdtmDate therefore becomes the current time, not the LoginDate value set by the
            // field initializer.
            try
            {
            fdtmDate = Convert.ToDateTime(this.GetValue(objRow, "fdtmDate"));
            }
            catch
            {
                fdtmDate=DateTime.Now;
            }
            
            fintVipLevel = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fintVipLevel"));
            flotEffaceMoney = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotEffaceMoney"));
            flotGatheringMoney = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotGatheringMoney"));
            flotWholeDiscount = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotWholeDiscount"));
            flotWholeDiscountRate = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotWholeDiscountRate"));
            fnarvipcardcode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fnarvipcardcode"));
            // Replaces the initializer value of 1 for the item mode with the stored value.
            ftinItemModel = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "ftinItemModel"));
            fchrVIPCardClassID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrVIPCardClassID"));
            fdtmPlanShipmentDate = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fdtmPlanShipmentDate"));
            fchrRemark = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrRemark"));
            fintPresellState = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fintPresellState"));
            fchrShipmentStoreID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrShipmentStoreID"));
            ftinPreSellType = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "ftinPreSellType"));
            fchrPreSellStoreID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrPreSellStoreID"));
            // A row without the gift-token or store-card columns replaces their defaults of 1 with
            // the converter's result for DBNull.
            fbitRestore = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitRestore"));
            fbitAllowGiftToken = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitAllowGiftToken"));
            fbitAllowStoreCard = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitAllowStoreCard"));
            fchrVIPCardClassID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrVIPCardClassID"));
            
            // Only the customer ID is restored into the OweCustomer created by the default
            // constructor. GetRetailVouch later computes fbitIsOwe from this ID, not from the
            // fbitIsOwe value loaded on the next line.
            oweCustomer.OweCustID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrOweCustID"));
            fbitIsOwe = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitIsOwe"));
            // Uses the same fallback as fdtmDate. A null or missing point-pay time becomes
            // DateTime.Now, which is not MinValue, so GetRetailVouch then writes that current time
            // instead of DBNull.
            try
            {
            fdtmPointPay = Convert.ToDateTime(this.GetValue(objRow, "fdtmPointPay"));
            }
            catch
            {
                fdtmPointPay = DateTime.Now;
            }
            flotPointPay = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotPointPay"));
            flotPointPayMoney = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotPointPayMoney"));
            // vipConsumerID decides in GetRetailVouch whether flotPointPay and flotPointBalance
            // are written or left DBNull. Loading it here therefore controls those two columns on
            // output.
            vipConsumerID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrVipConsumerID"));
            strSaleTypeID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrSaleTypeID"));

            // The text custom fields are copied as converted strings. Unlike the date and number
            // custom fields below, they have no null handling of their own.
            fchrUH1 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH1"));
            fchrUH2 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH2"));
            fchrUH3 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH3"));

            // TryParse sets its out value to DateTime.MinValue when parsing fails, for example on
            // an empty string. GetRetailVouch maps MinValue back to DBNull, so a missing date is
            // written back as null.
            fdtmUH4 = DateTime.MinValue;
            DateTime.TryParse(UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fdtmUH4")), out fdtmUH4);

            // The nullable custom fields are assigned only when the column holds a real value.
            // DBNull or a missing column leaves them null, and GetRetailVouch writes null back as
            // DBNull rather than as zero.
            object objTemp = this.GetValue(objRow, "fintUH5");
            if (objTemp != DBNull.Value)
            {
                fintUH5 = UFIDA.Retail.Common.Tools.GetIntColumnValue(objTemp);
            }

            fdtmUH6 = DateTime.MinValue;
            DateTime.TryParse(UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fdtmUH6")), out fdtmUH6);

            objTemp = this.GetValue(objRow, "flotUH7");
            if (objTemp != DBNull.Value)
            {
                flotUH7 = UFIDA.Retail.Common.Tools.GetDblColumnValue(objTemp);
            }
            fchrUH8 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH8"));
            fchrUH9 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH9"));
            fchrUH10 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH10"));
            fchrUH11 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH11"));
            fchrUH12 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH12"));
            fchrUH13 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH13"));
            fchrUH14 = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrUH14"));

            objTemp = this.GetValue(objRow, "fintUH15");
            if (objTemp != DBNull.Value)
            {
                fintUH15 = UFIDA.Retail.Common.Tools.GetIntColumnValue(objTemp);
            }

            objTemp = this.GetValue(objRow, "flotUH16");
            if (objTemp != DBNull.Value)
            {
                flotUH16 = UFIDA.Retail.Common.Tools.GetDblColumnValue(objTemp);
            }

            // The delivery address and contact person fields have no public setters other than
            // DELIVERADD and CUSPERSON, and they round-trip through columns of the same name.
            fchrdeliveradd = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrdeliveradd"));

            fchrcusperson = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrcusperson"));

            
            // The point balance is loaded unconditionally, but GetRetailVouch writes it only when
            // vipConsumerID is non-empty.
            flotPointBalance = UFIDA.Retail.Common.Tools.GetDblColumnValue(this.GetValue(objRow, "flotPointBalance"));
            fbitSN = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitSN"));
            // The delivery type is read from the fchrZXPS column, while GetRetailVouch writes it
            // under ftinCenterDelivery, so the read and write column names differ.
            ftinCenterDelivery = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fchrZXPS"));
            // ftinProfitTo replaces its initializer value of 2 with the stored value.
            this.ftinProfitTo = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "ftinProfitTo"));
            // fintOID backs the EXPRESSOID property and is read and written under its own column
            // name.
            fintOID = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fintOID"));
            // The express company ID is read from fchrExpresscoID into fchrExpressId, and
            // GetRetailVouch writes it back to the same column.
            fchrExpressId = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrExpresscoID"));
            fchrExpressCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrExpressCode"));
            fchrExpressName = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrExpressName"));
            // The warehouse and organization IDs are read from fchrCenterDeliveryID and
            // fchrCenterDOrgID. GetRetailVouch writes them back under those names and turns empty
            // values into DBNull.
            this.fchrDeliveryWHID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCenterDeliveryID"));
            this.fchrDeliveryOrgID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCenterDOrgID"));
            // Replaces the permission that the default constructor derived from
            // RetailCanEditAfterSave with the stored flag.
            fbitModify = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitModify"));
            fchrPostalCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrPostalCode"));
            fchrMobileNo = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrMobileNo"));
            // These e-commerce codes and the two Co fields round-trip unchanged through columns of
            // the same names.
            this.fchrECTradeCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrECTradeCode"));
            this.fchrECOrderCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrECOrderCode"));
            this.fchrCoECOrderCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCoECOrderCode"));
            this.fchrCoExpressCode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCoExpressCode"));
            this.fchrCoECOMobileNo = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrCoECOMobileNo"));
            // Unlike fdtmDate and fdtmPointPay, an unconvertible fdtmECTrade falls back to
            // MinValue, which GetRetailVouch writes as DBNull.
            try
            {
                this.fdtmECTrade = Convert.ToDateTime(this.GetValue(objRow, "fdtmECTrade"));
            }
            catch
            {
                this.fdtmECTrade = DateTime.MinValue;
            }
            // The e-commerce flag is copied as is. The derived output columns fbitModify and
            // fintECState depend on ECOrderID, not on this flag.
            this.fbitECOrder = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fbitECOrder"));
            this.fchrECOrderID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrECOrderID"));
            this.fchrMemberNo = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrMemberNo"));
            // fintECState is loaded here, but GetRetailVouch never writes this field back.
            this.fintECState = UFIDA.Retail.Common.Tools.GetIntColumnValue(this.GetValue(objRow, "fintECState"));
            // The optional columns are checked explicitly so that a table without them leaves
            // these properties untouched: null, or "0" for ECGatheringMode. Without the check they
            // would be assigned a converted DBNull.
            if (objRow.Table.Columns.Contains("fintWechatID"))
            {
                this.WechatID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fintWechatID"));
            }
            if (objRow.Table.Columns.Contains("fchrECGatheringMode"))
            {
                this.ECGatheringMode = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrECGatheringMode"));
            }
            if (objRow.Table.Columns.Contains("fchrOpenID"))
            {
                this.OpenID = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrOpenID"));
            }

            if (objRow.Table.Columns.Contains("fchrVIPMobilePhone"))
            {
                this.VIPMobilePhone = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrVIPMobilePhone"));
            }

			// Appointment date and time are optional columns and are loaded only when present.
			if (objRow.Table.Columns.Contains("fchrAppointdate"))
            {
                this.Appointdate = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrAppointdate"));
            }

			if (objRow.Table.Columns.Contains("fchrAppointtime"))
            {
                this.Appointtime = UFIDA.Retail.Common.Tools.GetStringColumnValue(this.GetValue(objRow, "fchrAppointtime"));
            }
        }

        /// <summary>
        /// Lets the row constructor read from tables with fewer columns. A missing column yields
        /// DBNull.Value, the same as a stored null, so callers cannot tell the two apart.
        /// </summary>
        private object GetValue(DataRow objRow, string strColumnName)
        {
            if (objRow.Table.Columns.Contains(strColumnName))
            {
                return objRow[strColumnName];
            }
            else
            {
                return DBNull.Value;
            }
        }

        /// <summary>
        /// Produces a new DataTable with the schema from GetRetailVouchTableStruct and one row.
        /// Most fields are copied directly, but several columns are derived: empty IDs and MinValue
        /// dates become DBNull, fbitIsOwe follows the owe customer's ID, fbitModify and fintECState
        /// depend on the e-commerce order IDs, and the shipment store may be filled from system
        /// parameters. It can change fchrShipmentStoreID on this object as a side effect.
        /// </summary>
        public DataTable GetRetailVouch()
        {
            DataTable objTable = this.GetRetailVouchTableStruct();
            DataRow objRow = objTable.NewRow();
            // Assigning to a column name that GetRetailVouchTableStruct did not declare throws an
            // ArgumentException, so any column added here must also be added there.
            objRow["fbitExport"] = this.fbitExport;
            objRow["fbitNegative"] = this.fbitNegative;
            objRow["fchrBackID"] = this.fchrBackID;
            objRow["fchrCode"] = this.fchrCode;
            objRow["fchrCoRetailVouchID"] = this.fchrCoRetailVouchID;
            objRow["fchrDepartmentID"] = this.fchrDepartmentID;
            objRow["fchrDiscountCardCode"] = this.fchrDiscountCardCode;
            objRow["fchrDiscountCardNo"] = this.fchrDiscountCardNo;
            objRow["fchrGatheringVouchID"] = this.fchrGatheringVouchID;
            objRow["fchrMaker"] = this.fchrMaker;
            objRow["fchrRetailReportID"] = this.fchrRetailReportID;
            objRow["fchrRetailVouchID"] = this.fchrRetailVouchID;
            objRow["fchrRetailVouchRelatingID"] = this.fchrRetailVouchRelatingID;
            objRow["fchrSaleTypeCode"] = this.fchrSaleTypeCode;
            objRow["fchrSquadID"] = this.fchrSquadID;
            objRow["fchrVerifier"] = this.fchrVerifier;
            objRow["fchrWholeDiscountCode"] = this.fchrWholeDiscountCode;
            objRow["fdecvipdiscountrate"] = this.fdecvipdiscountrate;
            objRow["fdtmDate"] = this.fdtmDate;
            objRow["fintVipLevel"] = this.fintVipLevel;
            objRow["flotDiscountCardRate"] = this.flotDiscountCardRate;
            objRow["flotEffaceMoney"] = this.flotEffaceMoney;
            objRow["flotGatheringMoney"] = this.flotGatheringMoney;
            objRow["flotWholeDiscount"] = this.flotWholeDiscount;
            objRow["flotWholeDiscountRate"] = this.flotWholeDiscountRate;
            objRow["fnarvipcardcode"] = this.fnarvipcardcode;
            objRow["ftinItemModel"] = this.ftinItemModel;
            objRow["fchrPromotionPloyID"] = this.fchrPromotionPloyID;
            objRow["fchrVIPCardClassID"] = this.fchrVIPCardClassID;

            objRow["fchrPromotionPloyIDList"] = this.fchrPromotionPloyIDList;

            objRow["fdtmPlanShipmentDate"] = this.fdtmPlanShipmentDate;
            objRow["fchrRemark"] = this.fchrRemark;
            objRow["fintPresellState"] = this.fintPresellState;
            // Worked case: PreSellStoreID "S1", PreSellType 0, an empty shipment store and
            // CenterDelivery 0 set the shipment store to the StoreId system parameter. The
            // assignment goes to the field, so later reads of ShipmentStoreID see it too. With
            // PreSellType 1 or a nonzero delivery type, the field is left as it is.
            if (!string.IsNullOrEmpty(fchrPreSellStoreID)
                && PreSellType == 0
                && string.IsNullOrEmpty(fchrShipmentStoreID)
                && CenterDelivery == 0)
            {
                fchrShipmentStoreID = Tools.GetStringSysPara("StoreId");
            }
            objRow["fchrShipmentStoreID"] = this.fchrShipmentStoreID;
            objRow["ftinPreSellType"] = this.ftinPreSellType;
            objRow["fchrPreSellStoreID"] = this.fchrPreSellStoreID;
            objRow["fbitRestore"] = this.fbitRestore;
            objRow["fbitAllowGiftToken"] = fbitAllowGiftToken;
            objRow["fbitAllowStoreCard"] = fbitAllowStoreCard;
            //欠款客户编号
            if (oweCustomer != null)
            {
                objRow["fchrOweCustID"] = oweCustomer.OweCustID;
                if (!string.IsNullOrEmpty(oweCustomer.OweCustID))
                {
                    objRow["fbitIsOwe"] = 1;
                }
                else
                {
                    objRow["fbitIsOwe"] = 0;
                }
            }
            else
            {
                objRow["fchrOweCustID"] = DBNull.Value;
                objRow["fbitIsOwe"] = 0;
            }
            // fdtmPointPay is a string column, so the time is stored as text in yyyy-MM-dd
            // HH:mm:ss form. MinValue, the field's default when it was never set, means no point
            // payment and becomes DBNull.
            if (fdtmPointPay == DateTime.MinValue)
            {
                objRow["fdtmPointPay"] = DBNull.Value;
            }
            else
            {
                objRow["fdtmPointPay"] = this.fdtmPointPay.ToString("yyyy-MM-dd HH:mm:ss");
            }
            // Without a member consumption ID, the point quantity is written as DBNull whatever
            // flotPointPay holds. flotPointPayMoney below is written either way.
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                objRow["flotPointPay"] = DBNull.Value;
            }
            else
            {
                objRow["flotPointPay"] = this.flotPointPay;
            }
            objRow["flotPointPayMoney"] = this.flotPointPayMoney;
            objRow["fchrVipConsumerID"] = this.vipConsumerID;
            // An empty sale type ID becomes DBNull rather than an empty string.
            if (string.IsNullOrEmpty(strSaleTypeID))
            {
                objRow["fchrSaleTypeID"] = DBNull.Value;
            }
            else
            {
                objRow["fchrSaleTypeID"] = this.strSaleTypeID;
            }

            objRow["fchrUH1"] = fchrUH1;
            objRow["fchrUH2"] = fchrUH2;
            objRow["fchrUH3"] = fchrUH3;

            // MinValue marks "no date": it comes from the field initializer and from a failed
            // TryParse in the row constructor. Any other value is written in the same yyyy-MM-dd
            // HH:mm:ss text form used for fdtmPointPay.
            if (fdtmUH4 == DateTime.MinValue)
            {
                objRow["fdtmUH4"] = DBNull.Value;
            }
            else
            {
                objRow["fdtmUH4"] = this.fdtmUH4.ToString("yyyy-MM-dd HH:mm:ss");
            }

            // HasValue separates "not set" from zero. A null custom quantity goes out as DBNull,
            // and an explicit 0 is written as 0.
            if (this.fintUH5.HasValue)
            {
                objRow["fintUH5"] = this.fintUH5;
            }
            else
            {
                objRow["fintUH5"] = DBNull.Value;
            }

            if (fdtmUH6 == DateTime.MinValue)
            {
                objRow["fdtmUH6"] = DBNull.Value;
            }
            else
            {
                objRow["fdtmUH6"] = this.fdtmUH6.ToString("yyyy-MM-dd HH:mm:ss");
            }

            // flotUH7 and flotUH16 are held as double? although their columns are declared as
            // decimal. A null value goes out as DBNull.
            if (this.flotUH7.HasValue)
            {
                objRow["flotUH7"] = this.flotUH7;
            }
            else
            {
                objRow["flotUH7"] = DBNull.Value;
            }

            objRow["fchrUH8"] = fchrUH8;
            objRow["fchrUH9"] = fchrUH9;
            objRow["fchrUH10"] = fchrUH10;
            objRow["fchrUH11"] = fchrUH11;
            objRow["fchrUH12"] = fchrUH12;
            objRow["fchrUH13"] = fchrUH13;
            objRow["fchrUH14"] = fchrUH14;

            if (this.fintUH15.HasValue)
            {
                objRow["fintUH15"] = this.fintUH15;
            }
            else
            {
                objRow["fintUH15"] = DBNull.Value;
            }

            if (this.flotUH16.HasValue)
            {
                objRow["flotUH16"] = this.flotUH16;
            }
            else
            {
                objRow["flotUH16"] = DBNull.Value;
            }

            objRow["fchrdeliveradd"] = this.fchrdeliveradd;

            objRow["fchrcusperson"] = this.fchrcusperson;

            // fbitMadeIn and fintOID are always written. fbitMadeIn has no setter in this class.
            objRow["fbitMadeIn"] = this.fbitMadeIn;
            objRow["fintOID"] = this.fintOID;
            objRow["fchrExpresscoID"] = this.fchrExpressId;
            objRow["fchrExpressCode"] = this.fchrExpressCode;
            objRow["fchrExpressName"] = this.fchrExpressName;
            // The point balance follows the same rule as flotPointPay: it is kept only when a
            // member consumption ID exists.
            if (string.IsNullOrEmpty(vipConsumerID))
            {
                objRow["flotPointBalance"] = DBNull.Value;
            }
            else
            {
                objRow["flotPointBalance"] = this.flotPointBalance;
            }
            // ftinOffLine is set only through OffLine; the row constructor does not load it.
            objRow["ftinOffLine"] = this.ftinOffLine;
            objRow["fbitSN"] = this.fbitSN;
            objRow["ftinCenterDelivery"] = this.ftinCenterDelivery;
            objRow["ftinProfitTo"] = this.ftinProfitTo;
            // Empty warehouse and organization IDs are written as DBNull rather than as empty
            // strings.
            if (string.IsNullOrEmpty(this.fchrDeliveryWHID))
            {
                objRow["fchrCenterDeliveryID"] = System.DBNull.Value;
            }
            else
            {
                objRow["fchrCenterDeliveryID"] = this.fchrDeliveryWHID;
            }
            if (string.IsNullOrEmpty(this.fchrDeliveryOrgID))
            {
                objRow["fchrCenterDOrgID"] = DBNull.Value;
            }
            else
            {
                objRow["fchrCenterDOrgID"] = this.fchrDeliveryOrgID;
            }

            // The stored edit flag is written first, then forced to 0 for any voucher linked to an
            // e-commerce order through either ECOrderID or DRPECOrderID. The field itself keeps
            // its value.
            objRow["fbitModify"] = this.fbitModify;
            //网上单不允许翻单修改
            if (!string.IsNullOrEmpty(fchrECOrderID) || !string.IsNullOrEmpty(fchrDRPECOrderID))
            {
                objRow["fbitModify"] = 0;
            }

            objRow["fchrPostalCode"] = this.fchrPostalCode;
            objRow["fchrMobileNo"] = this.fchrMobileNo;
            objRow["fchrECTradeCode"] = fchrECTradeCode;
            objRow["fchrECOrderCode"] = fchrECOrderCode;
            objRow["fchrCoECOrderCode"] = fchrCoECOrderCode;
            objRow["fchrCoExpressCode"] = fchrCoExpressCode;
            objRow["fchrCoECOMobileNo"] = fchrCoECOMobileNo;

            // The e-commerce trade time uses the MinValue-means-null rule, like the custom dates.
            if (fdtmECTrade == DateTime.MinValue)
            {
                objRow["fdtmECTrade"] = DBNull.Value;
            }
            else
            {
                objRow["fdtmECTrade"] = this.fdtmECTrade.ToString("yyyy-MM-dd HH:mm:ss");
            }
            objRow["fbitECOrder"] = this.fbitECOrder;
            // The row constructor does not load fdtmshipmentdate, so a voucher rebuilt from a row
            // writes DBNull here unless ShipmentDate was set.
            if (fdtmshipmentdate == DateTime.MinValue)
            {
                objRow["fdtmshipmentdate"] = DBNull.Value;
            }
            else
            {
                objRow["fdtmshipmentdate"] = this.fdtmshipmentdate.ToString("yyyy-MM-dd HH:mm:ss");
            }
            objRow["fchrECOrderID"] = this.fchrECOrderID;
            objRow["fchrDRPECOrderID"] = this.fchrDRPECOrderID;
            objRow["fchrMemberNo"] = this.fchrMemberNo;

            // Only an ECOrderID triggers this. Because the fintECState field is never copied, the
            // column otherwise keeps its DBNull default. A DRPECOrderID alone leaves it DBNull.
            if (!string.IsNullOrEmpty(fchrECOrderID))
            {
                objRow["fintECState"] = 1;
            }

            // The change-number fields, pickup code and offline-point flag come only from their
            // properties; the row constructor never loads them.
            objRow["fbitChangeNo"] = this.fbitChangeNo;
            objRow["fchrChangeNoItemID"] = this.fchrChangeNoItemID;

            objRow["fchrPickupCode"] = this.fchrPickupCode;
            objRow["fbitOfflinePointed"] = this.fbitOfflinePointed;

            // The WeChat ID, OpenID and VIP phone columns are written only when the value is
            // non-empty, so an empty value leaves the column DBNull.
            if (!string.IsNullOrEmpty(WechatID))
            {
                objRow["fintWechatID"] = UFIDA.Retail.Common.Tools.GetIntColumnValue(WechatID);
            }
            objRow["fchrECGatheringMode"] =this.ECGatheringMode;
            if (!string.IsNullOrEmpty(OpenID))
            {
                objRow["fchrOpenID"] = UFIDA.Retail.Common.Tools.GetStringColumnValue(OpenID);
            }

            if (!string.IsNullOrEmpty(VIPMobilePhone))
            {
                objRow["fchrVIPMobilePhone"] = UFIDA.Retail.Common.Tools.GetStringColumnValue(VIPMobilePhone);
            }
            // When both cash-code fields are non-empty, the VIP mobile phone is written to
            // fchrYLStoredCardCode. The next check overwrites it if YLStoredCardCode is set, so
            // the stored-card code takes precedence.
            if (!string.IsNullOrEmpty(cashCode)  && !string.IsNullOrEmpty(cashCodeMobilePhone))
            {
                objRow["fchrYLStoredCardCode"] = UFIDA.Retail.Common.Tools.GetStringColumnValue(VIPMobilePhone);
            }
            if (!string.IsNullOrEmpty(YLStoredCardCode))
            {
                objRow["fchrYLStoredCardCode"] = this.YLStoredCardCode;
            }
            if (!string.IsNullOrEmpty(fchrWechatGiftToken))
            {
                objRow["fchrWechatGiftToken"] = fchrWechatGiftToken;
            }
			// The appointment columns follow the same write-only-if-non-empty rule as the optional
			// columns above.
			if (!string.IsNullOrEmpty(Appointdate))
            {
                objRow["fchrAppointdate"] = this.Appointdate;
            }

			if (!string.IsNullOrEmpty(Appointtime))
            {
                objRow["fchrAppointtime"] = this.Appointtime;
            }

            // The row is added only after every assignment, so the returned table holds exactly
            // this one filled row.
            objTable.Rows.Add(objRow);
            return objTable;
        }

        /// <summary>
        /// Builds an empty table whose columns define what GetRetailVouch may write. Names, types
        /// and order are fixed here. Most dates use DateTime columns, but fdtmPointPay and
        /// fdtmPlanShipmentDate are strings, and flotUH7 and flotUH16 are decimal while their
        /// fields are double?.
        /// </summary>
        public DataTable GetRetailVouchTableStruct()
        {
            DataTable objTable = new DataTable();
            DataColumn objColumn = new DataColumn();

            // Each entry needs a fresh DataColumn because a column object can belong to only one
            // table and can be added only once.
            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitExport";
            objColumn.DataType = typeof(bool);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitNegative";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrBackID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCoRetailVouchID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrDepartmentID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrDiscountCardCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrDiscountCardNo";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrGatheringVouchID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrMaker";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrRetailReportID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrRetailVouchID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrRetailVouchRelatingID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrSaleTypeCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrSquadID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrVerifier";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrWholeDiscountCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fdecvipdiscountrate";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            // fdtmDate is a DateTime column, so the row gets the field's DateTime value directly,
            // with no text formatting.
            objColumn.ColumnName = "fdtmDate";
            objColumn.DataType = typeof(DateTime);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fintVipLevel";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotDiscountCardRate";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotEffaceMoney";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotGatheringMoney";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotWholeDiscount";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotWholeDiscountRate";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fnarvipcardcode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "ftinItemModel";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrPromotionPloyID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrVIPCardClassID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);


            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrPromotionPloyIDList";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fdtmPlanShipmentDate";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrRemark";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fintPresellState";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrShipmentStoreID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "ftinPreSellType";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrPreSellStoreID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitRestore";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitAllowGiftToken";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitAllowStoreCard";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            // fchrOweCustID and fbitIsOwe are filled from the OweCustomer object rather than from
            // fields of their own names.
            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrOweCustID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitIsOwe";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            // Declared as a string, unlike the other date columns, because GetRetailVouch writes
            // the formatted text.
            objColumn = new DataColumn();
            objColumn.ColumnName = "fdtmPointPay";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotPointPay";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotPointPayMoney";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrVipConsumerID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrSaleTypeID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH1";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH2";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH3";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fdtmUH4";
            objColumn.DataType = typeof(DateTime);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fintUH5";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fdtmUH6";
            objColumn.DataType = typeof(DateTime);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotUH7";
            objColumn.DataType = typeof(decimal);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH8";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH9";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH10";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH11";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH12";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH13";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrUH14";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fintUH15";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotUH16";
            objColumn.DataType = typeof(decimal);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrdeliveradd";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrcusperson";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitMadeIn";
            objColumn.DataType = typeof(bool);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "flotPointBalance";
            objColumn.DataType = typeof(double);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fintOID";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrExpresscoID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrExpressCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrExpressName";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "ftinOffLine";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitSN";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "ftinCenterDelivery";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "ftinProfitTo";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCenterDeliveryID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCenterDOrgID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitModify";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrPostalCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrMobileNo";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrECTradeCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrECOrderCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCoECOrderCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCoExpressCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrCoECOMobileNo";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fdtmECTrade";
            objColumn.DataType = typeof(DateTime);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitECOrder";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fdtmshipmentdate";
            objColumn.DataType = typeof(DateTime);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrECOrderID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrDRPECOrderID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrMemberNo";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fintECState";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitChangeNo";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrChangeNoItemID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fbitOfflinePointed";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrPickupCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            // Declared as an int although the WechatID property is a string.
            objColumn = new DataColumn();
            objColumn.ColumnName = "fintWechatID";
            objColumn.DataType = typeof(int);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrECGatheringMode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrOpenID";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrVIPMobilePhone";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            // This column can be filled either from VIPMobilePhone in the cash-code branch or from
            // YLStoredCardCode, which wins when both apply.
            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrYLStoredCardCode";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrAppointdate";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrAppointtime";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            objColumn = new DataColumn();
            objColumn.ColumnName = "fchrWechatGiftToken";
            objColumn.DataType = typeof(string);
            objTable.Columns.Add(objColumn);

            return objTable;
        }

        #region 零售单-功能性属性

        /// <summary>
        /// The row constructor does not read the pickup code, but GetRetailVouch always writes it,
        /// as an empty string by default.
        /// </summary>
        private string fchrPickupCode = string.Empty;
        /// <summary>
        /// 提货码
        /// </summary>
        public string PickupCode
        {
            set
            {
                fchrPickupCode = value;
            }

            get
            {
                return fchrPickupCode;
            }
        }

        /// <summary>
        /// Defaults to 1 and is never loaded from a row, so a voucher rebuilt from a row still
        /// writes 1 unless OfflinePointed is changed.
        /// </summary>
        private int fbitOfflinePointed = 1;
        /// <summary>
        /// 离线积分标识
        /// </summary>
        public int OfflinePointed
        {
            set
            {
                fbitOfflinePointed = value;
            }

            get
            {
                return fbitOfflinePointed;
            }
        }

        /// <summary>
        /// Neither conversion method uses the group ID; it lives only on the object.
        /// </summary>
        private string fchrGroupID = string.Empty;

        /// <summary>
        /// 团购
        /// </summary>
        public string GroupID
        {
            set
            {
                fchrGroupID = value;
            }

            get
            {
                return fchrGroupID;
            }
        }

        /// <summary>
        /// Only ChangeNoItemID and IsChangeNo reach the output table. This change number is kept on
        /// the object only.
        /// </summary>
        private string fchrChangeNo = string.Empty;	// 换货编号
        /// <summary>
        /// 换货编号
        /// </summary>
        public string ChangeNo
        {
            set
            {
                fchrChangeNo = value;
            }

            get
            {
                return fchrChangeNo;
            }
        }

        /// <summary>
        /// 换货编号
        /// </summary>
        private string fchrChangeNoItemID = string.Empty;
        /// <summary>
        /// 换货编号
        /// </summary>
        public string ChangeNoItemID
        {
            set
            {
                fchrChangeNoItemID = value;
            }

            get
            {
                return fchrChangeNoItemID;
            }
        }

        /// <summary>
        /// 换货标识
        /// </summary>
        private int fbitChangeNo;
        /// <summary>
        /// 换货标识
        /// </summary>
        public int IsChangeNo
        {
            set
            {
                fbitChangeNo = value;
            }

            get
            {
                return fbitChangeNo;
            }
        }

        /// <summary>
        /// 导出标示
        /// </summary>
        private bool fbitExport;
        /// <summary>
        /// Stored in a bool column, unlike the int flags around it.
        /// </summary>
        public bool Export
        {
            set
            {
                fbitExport = value;
            }

            get
            {
                return fbitExport;
            }
        }

        /// <summary>
        /// 负单标示
        /// </summary>
        private int fbitNegative;
        /// <summary>
        /// 负单标示
        /// </summary>
        public int Negative
        {
            set
            {
                fbitNegative = value;
            }

            get
            {
                return fbitNegative;
            }
        }

        /// <summary>
        /// 备份编号
        /// </summary>
        private string fchrBackID = "";
        /// <summary>
        /// 备份编号
        /// </summary>
        public string BackID
        {
            set
            {
                fchrBackID = value;
            }

            get
            {
                return fchrBackID;
            }
        }

        /// <summary>
        /// Round-trips through the fchrPromotionPloyID column, like the semicolon-free list field
        /// below.
        /// </summary>
        private string fchrPromotionPloyID = string.Empty;
        /// <summary>
        /// 应用的活动促销策划单
        /// </summary>
        public string PromotionPloyID
        {
            set
            {
                fchrPromotionPloyID = value;
            }

            get
            {
                return fchrPromotionPloyID;
            }
        }

        /// <summary>
        /// 零售单编码
        /// </summary>
        private string fchrCode = "";
        /// <summary>
        /// 零售单编码
        /// </summary>
        public string Code
        {
            set
            {
                fchrCode = value;
            }

            get
            {
                return fchrCode;
            }
        }

        /// <summary>
        /// 冲单号
        /// </summary>
        private string fchrCoRetailVouchID = "";
        /// <summary>
        /// 冲单号
        /// </summary>
        public string CoRetailVouchID
        {
            set
            {
                fchrCoRetailVouchID = value;
            }

            get
            {
                return fchrCoRetailVouchID;
            }
        }

        /// <summary>
        /// 部门编码
        /// </summary>
        private string fchrDepartmentID = "";
        /// <summary>
        /// 部门编码
        /// </summary>
        public string DepartmentID
        {
            set
            {
                fchrDepartmentID = value;
            }

            get
            {
                return fchrDepartmentID;
            }
        }

        /// <summary>
        /// 折扣卡编码
        /// </summary>
        private string fchrDiscountCardCode = "";
        /// <summary>
        /// 折扣卡编码
        /// </summary>
        public string DiscountCardCode
        {
            set
            {
                fchrDiscountCardCode = value;
            }

            get
            {
                return fchrDiscountCardCode;
            }
        }

        /// <summary>
        /// 折扣卡Id
        /// </summary>
        private string fchrDiscountCardNo = "";
        /// <summary>
        /// 折扣卡Id
        /// </summary>
        public string DiscountCardNo
        {
            set
            {
                fchrDiscountCardNo = value;
            }

            get
            {
                return fchrDiscountCardNo;
            }
        }

        /// <summary>
        /// 折扣卡折
        /// </summary>
        private double flotDiscountCardRate = 100;
        /// <summary>
        /// 折扣卡折
        /// </summary>
        public double DiscountCardRate
        {
            // The backing field starts at 100 for a new voucher. The row constructor replaces that
            // with the converted flotDiscountCardRate column.
            set
            {
                flotDiscountCardRate = value;
            }

            get
            {
                return flotDiscountCardRate;
            }
        }

        /// <summary>
        /// 收款单编码
        /// </summary>
        private string fchrGatheringVouchID = "";
        /// <summary>
        /// 收款单编码
        /// </summary>
        public string GatheringVouchID
        {
            set
            {
                fchrGatheringVouchID = value;
            }

            get
            {
                return fchrGatheringVouchID;
            }
        }

        /// <summary>
        /// 制单人
        /// </summary>
        private string fchrMaker = "";
        /// <summary>
        /// 制单人
        /// </summary>
        public string Maker
        {
            set
            {
                fchrMaker = value;
            }

            get
            {
                return fchrMaker;
            }
        }

        /// <summary>
        /// Excel零售单的报表ID
        /// </summary>
        private string fchrRetailReportID = "";
        /// <summary>
        /// Excel零售单的报表ID
        /// </summary>
        public string RetailReportID
        {
            set
            {
                fchrRetailReportID = value;
            }

            get
            {
                return fchrRetailReportID;
            }
        }

        /// <summary>
        /// 零售单ID
        /// </summary>
        private string fchrRetailVouchID = "";
        /// <summary>
        /// 零售单ID
        /// </summary>
        public string RetailVouchID
        {
            set
            {
                fchrRetailVouchID = value;
            }

            get
            {
                return fchrRetailVouchID;
            }
        }

        /// <summary>
        /// 零售单关联ID
        /// </summary>
        private string fchrRetailVouchRelatingID = "";
        /// <summary>
        /// 零售单关联ID
        /// </summary>
        public string RetailVouchRelatingID
        {
            set
            {
                fchrRetailVouchRelatingID = value;
            }

            get
            {
                return fchrRetailVouchRelatingID;
            }
        }

        /// <summary>
        /// 活动促销策划单
        /// </summary>
        private string fchrPromotionPloyIDList = "";
        /// <summary>
        /// 活动促销策划单
        /// </summary>
        public string PromotionPloyIDList
        {
            set { fchrPromotionPloyIDList = value; }
            get { return fchrPromotionPloyIDList; }
        }

        /// <summary>
        /// 零售单类型ID
        /// </summary>
        private string fchrSaleTypeCode = "";
        /// <summary>
        /// 零售单类型ID
        /// </summary>
        public string SaleTypeCode
        {
            set
            {
                fchrSaleTypeCode = value;
            }

            get
            {
                return fchrSaleTypeCode;
            }
        }

        /// <summary>
        /// 班次
        /// </summary>
        private string fchrSquadID = "";
        /// <summary>
        /// 班次
        /// </summary>
        public string SquadID
        {
            set
            {
                fchrSquadID = value;
            }

            get
            {
                return fchrSquadID;
            }
        }

        /// <summary>
        /// 审核人
        /// </summary>
        private string fchrVerifier = "";
        /// <summary>
        /// 审核人
        /// </summary>
        public string Verifier
        {
            set
            {
                fchrVerifier = value;
            }

            get
            {
                return fchrVerifier;
            }
        }

        /// <summary>
        /// 整单折扣过滤编码
        /// </summary>
        private string fchrWholeDiscountCode = "";
        /// <summary>
        /// 整单折扣过滤编码
        /// </summary>
        public string WholeDiscountCode
        {
            set
            {
                fchrWholeDiscountCode = value;
            }

            get
            {
                return fchrWholeDiscountCode;
            }
        }

        /// <summary>
        /// 会员折扣折
        /// </summary>
        private string fdecvipdiscountrate = "";
        /// <summary>
        /// 会员折扣折
        /// </summary>
        public string vipdiscountrate
        {
            // Kept as text in a string column, unlike the double-typed card and whole-order rates.
            set
            {
                fdecvipdiscountrate = value;
            }

            get
            {
                return fdecvipdiscountrate;
            }
        }

        /// <summary>
        /// 日期
        /// </summary>
        private DateTime fdtmDate = SysPara.GetDateTime("LoginDate");
        /// <summary>
        /// 日期
        /// </summary>
        public DateTime Date
        {
            // The backing field's initializer reads the LoginDate system parameter on every
            // construction, before any constructor body runs. The row constructor replaces it and
            // falls back to DateTime.Now when the stored value cannot be converted.
            set
            {
                fdtmDate = value;
            }

            get
            {
                return fdtmDate;
            }
        }

        /// <summary>
        /// 会员等级
        /// </summary>
        private int fintVipLevel;
        /// <summary>
        /// 会员等级
        /// </summary>
        public int VipLevel
        {
            set
            {
                fintVipLevel = value;
            }

            get
            {
                return fintVipLevel;
            }
        }

        /// <summary>
        /// 抹零
        /// </summary>
        private double flotEffaceMoney;
        /// <summary>
        /// 抹零
        /// </summary>
        public double EffaceMoney
        {
            set
            {
                flotEffaceMoney = value;
            }

            get
            {
                return flotEffaceMoney;
            }
        }

        /// <summary>
        /// 现收款
        /// </summary>
        public double GatheringMoney
        {
            // GatheringMoney exposes flotGatheringMoney, which is declared after it and
            // round-trips through the flotGatheringMoney column.
            get
            {
                return flotGatheringMoney;
            }

            set
            {
                flotGatheringMoney = value;
            }
        }

        /// <summary>
        /// 原现收款
        /// </summary>
        private double flotGatheringMoney;

        /// <summary>
        /// 整单折扣金额
        /// </summary>
        private double flotWholeDiscount;
        /// <summary>
        /// 整单折扣金额
        /// </summary>
        public double WholeDiscount
        {
            set
            {
                flotWholeDiscount = value;
            }

            get
            {
                return flotWholeDiscount;
            }
        }

        /// <summary>
        /// 整单折扣折
        /// </summary>
        private double flotWholeDiscountRate = 100;
        /// <summary>
        /// 整单折扣折
        /// </summary>
        public double WholeDiscountRate
        {
            // Starts at 100 for a new voucher and is replaced from the row like the discount-card
            // rate.
            set
            {
                flotWholeDiscountRate = value;
            }

            get
            {
                return flotWholeDiscountRate;
            }
        }

        /// <summary>
        /// vip卡卡号
        /// </summary>
        private string fnarvipcardcode = "";
        /// <summary>
        /// vip卡卡号
        /// </summary>
        public string VipCardCode
        {
            set
            {
                fnarvipcardcode = value;
            }

            get
            {
                return fnarvipcardcode;
            }
        }

        /// <summary>
        /// 商品模式
        /// </summary>
        private int ftinItemModel = 1;
        /// <summary>
        /// 商品模式
        /// </summary>
        public int ItemModel
        {
            // Starts at 1 for a new voucher.
            set
            {
                ftinItemModel = value;
            }

            get
            {
                return ftinItemModel;
            }
        }

        /// <summary>
        /// vip卡级别
        /// </summary>
        private string fchrVIPCardClassID = "";

        /// <summary>
        /// vip卡级别
        /// </summary>
        public string VIPCardClassID
        {
            set
            {
                fchrVIPCardClassID = value;
            }

            get
            {
                return fchrVIPCardClassID;
            }
        }

        /// <summary>
        /// 计划发货日期
        /// </summary>
        private string fdtmPlanShipmentDate = "";
        /// <summary>
        /// 计划发货日期
        /// </summary>
        public string PlanShipmentDate
        {
            // Kept as text, matching its string column, so neither date parsing nor MinValue
            // handling applies.
            set
            {
                fdtmPlanShipmentDate = value;
            }

            get
            {
                return fdtmPlanShipmentDate;
            }
        }

        /// <summary>
        /// 备注
        /// </summary>
        private string fchrRemark = "";
        /// <summary>
        /// 备注
        /// </summary>
        public string Memo
        {
            // Memo stores its value in fchrRemark and round-trips through the fchrRemark column.
            set
            {
                fchrRemark = value;
            }

            get
            {
                return fchrRemark;
            }
        }

        /// <summary>
        /// 预售退货标示
        /// </summary>
        private int fintPresellState;
        /// <summary>
        /// 预售退货标示
        /// </summary>
        public int PresellState
        {
            set
            {
                fintPresellState = value;
            }

            get
            {
                return fintPresellState;
            }
        }

        /// <summary>
        /// GetRetailVouch may fill this itself from the StoreId system parameter, for store
        /// presales that have no shipment store and no delivery type.
        /// </summary>
        private string fchrShipmentStoreID = "";
        /// <summary>
        /// 发货仓库
        /// </summary>
        public string ShipmentStoreID
        {
            set
            {
                fchrShipmentStoreID = value;
            }

            get
            {
                return fchrShipmentStoreID;
            }
        }

        /// <summary>
        /// 预售类型，0=门店预售，1=总部预售
        /// </summary>
        private int ftinPreSellType;

        /// <summary>
        /// 预售类型，0=门店预售，1=总部预售
        /// </summary>
        public int PreSellType
        {
            // Only the value 0 lets GetRetailVouch fill in a missing shipment store.
            set
            {
                ftinPreSellType = value;
            }

            get
            {
                return ftinPreSellType;
            }
        }

        /// <summary>
        /// 预售门店
        /// </summary>
        private string fchrPreSellStoreID = "";
        /// <summary>
        /// 预售门店
        /// </summary>
        public string PreSellStoreID
        {
            set
            {
                fchrPreSellStoreID = value;
            }

            get
            {
                return fchrPreSellStoreID;
            }
        }

        /// <summary>
        /// 物流补发标示
        /// </summary>
        private int fbitRestore;
        /// <summary>
        /// 物流补发标示
        /// </summary>
        public int IsRestore
        {
            set
            {
                fbitRestore = value;
            }

            get
            {
                return fbitRestore;
            }
        }

        /// <summary>
        /// Both gift-token and store-card permissions default to 1 and are written as ints.
        /// </summary>
        private int fbitAllowGiftToken = 1;
        /// <summary>
        /// 是否允许赠送券参与
        /// </summary>
        public int IsAllowGiftToken
        {
            set
            {
                fbitAllowGiftToken = value;
            }

            get
            {
                return fbitAllowGiftToken;
            }
        }

        private int fbitAllowStoreCard = 1;
        /// <summary>
        /// 0不允许购物卡参与，1允许购物卡参与
        /// </summary>
        public int IsAllowStoreCard
        {
            set
            {
                fbitAllowStoreCard = value;
            }

            get
            {
                return fbitAllowStoreCard;
            }
        }


        /// <summary>
        /// Neither conversion method reads or writes this flag.
        /// </summary>
        private int fbitAllOwe;
        /// <summary>
        /// 整单赊销标识
        /// </summary>
        public int IsAllOwe
        {
            set
            {
                fbitAllOwe = value;
            }

            get
            {
                return fbitAllOwe;
            }
        }

        /// <summary>
        /// 1是欠款
        /// </summary>
        private int fbitIsOwe;
        /// <summary>
        /// 1 为欠款
        /// </summary>
        public int IsOwe
        {
            // Setting IsOwe does not change the output, because GetRetailVouch derives fbitIsOwe
            // from oweCustomer.
            set { fbitIsOwe = value; }
            get { return fbitIsOwe; }
        }

        /// <summary>
        /// 积分支付时间
        /// </summary>
        private DateTime fdtmPointPay;
        /// <summary>
        /// 积分支付时间
        /// </summary>
        public DateTime DatePointPay
        {
            set
            {
                fdtmPointPay = value;
            }

            get
            {
                return fdtmPointPay;
            }
        }

        /// <summary>
        /// 积分支付数量
        /// </summary>
        private double flotPointPay;
        /// <summary>
        /// 积分支付数量
        /// </summary>
        public double PointPay
        {
            set
            {
                flotPointPay = value;
            }

            get
            {
                return flotPointPay;
            }
        }


        /// <summary>
        /// Written unconditionally, unlike PointPay, which is dropped when vipConsumerID is empty.
        /// </summary>
        private double flotPointPayMoney;
        /// <summary>
        /// 积分支付的金额
        /// </summary>
        public double PointPayMoney
        {
            set
            {
                flotPointPayMoney = value;
            }

            get
            {
                return flotPointPayMoney;
            }
        }

        /// <summary>
        /// 欠款客户对象
        /// </summary>
        public OweCustomer oweCustomer;

        /// <summary>
        /// 是否有欠款客户
        /// </summary>
        public bool HasOweCustomer
        {
            // Applies the same test GetRetailVouch uses for fbitIsOwe, so this property is true
            // exactly when the output column gets 1.
            get
            {
                if (oweCustomer != null && !string.IsNullOrEmpty(oweCustomer.OweCustID))
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// 会员消费ID
        /// </summary>
        public string vipConsumerID = "";

        /// <summary>
        /// 赊销类型ID
        /// </summary>
        public string strSaleTypeID = "";

        /// <summary>
        /// 赊销类型ID
        /// </summary>
        public string SaleTypeID
        {
            // Shares the public strSaleTypeID field, so writes through either name hold the same
            // value. An empty value goes out as DBNull.
            set
            {
                strSaleTypeID = value;
            }

            get
            {
                return strSaleTypeID;
            }
        }

        /// <summary>
        /// 临时使用–用于UH数据转换－
        /// </summary>
        public string strReferSaleTypeID = "";

        /// <summary>
        /// 临时使用–用于UH数据转换－
        /// </summary>
        public string strReferSaleTypeCode = "";

        /// <summary>
        /// 是否保留面值
        /// </summary>
        public bool isReferVip = false;

        #region UH属性
        /// <summary>
        /// The text custom fields default to null. The dates use MinValue and the numbers use null
        /// as their "no value" markers, which GetRetailVouch maps to DBNull.
        /// </summary>
        private string fchrUH1;	// 自定义文本
        private string fchrUH2;	// 自定义文本
        private string fchrUH3;	// 自定义文本
        private DateTime fdtmUH4 = DateTime.MinValue;	// 自定义日期
        private System.Nullable<int> fintUH5 = null;	// 自定义数量
        private DateTime fdtmUH6 = DateTime.MinValue;	// 自定义日期
        private System.Nullable<double> flotUH7 = null;	// 自定义金额
        private string fchrUH8;	// 自定义文本
        private string fchrUH9;	// 自定义文本
        private string fchrUH10;	// 自定义文本
        private string fchrUH11;	// 自定义文本
        private string fchrUH12;	// 自定义文本
        private string fchrUH13;	// 自定义文本
        private string fchrUH14;	// 自定义文本
        private System.Nullable<int> fintUH15 = null;	// 自定义数量
        private System.Nullable<double> flotUH16 = null;	// 自定义金额
        #endregion

        /// <summary>
        /// 平台ERP参添加字段
        /// </summary>
        string fchrdeliveradd = "";
        /// <summary>
        /// Both delivery fields default to an empty string rather than null.
        /// </summary>
        string fchrcusperson = "";

        /// <summary>
        /// No property or method assigns this field, so GetRetailVouch always writes its initial
        /// value of 0.
        /// </summary>
        int fbitMadeIn = 0;	// 是否会员消费　0未入账，1已入账
        /// <summary>
        /// Backs EXPRESSOID and round-trips through the fintOID column.
        /// </summary>
        int fintOID = 0;

        /// <summary>
        /// Backs EXPRESSID and is read from and written to the fchrExpresscoID column.
        /// </summary>
        private string fchrExpressId = "";
        /// <summary>
        /// 快递公司Id（零售单发货字段）
        /// </summary>
        public int EXPRESSOID
        {
            set { fintOID = value; }
            get { return fintOID; }
        }

        public string EXPRESSID
        {
            get { return fchrExpressId; }
            set { fchrExpressId = value; }

        }
        /// <summary>
        /// Round-trips through fchrExpressName, with an empty-string default.
        /// </summary>
        private string fchrExpressName = "";

        public string EXPRESSNAME
        {
            get { return fchrExpressName; }
            set { fchrExpressName = value; }

        }

        /// <summary>
        /// Round-trips through fchrExpressCode, with an empty-string default.
        /// </summary>
        private string fchrExpressCode = "";

        public string EXPRESSCODE
        {
            get { return fchrExpressCode; }
            set { fchrExpressCode = value; }

        }

        public string UH1
        {
            set { fchrUH1 = value; }
            get { return fchrUH1; }
        }
        public string UH2
        {
            set { fchrUH2 = value; }
            get { return fchrUH2; }
        }
        public string UH3
        {
            set { fchrUH3 = value; }
            get { return fchrUH3; }
        }
        /// <summary>
        /// Returns DateTime.MinValue when no date is set. Assigning MinValue clears it, because
        /// GetRetailVouch writes that value as DBNull.
        /// </summary>
        public DateTime UH4
        {
            set { fdtmUH4 = value; }
            get { return fdtmUH4; }
        }
        /// <summary>
        /// Assigning null makes GetRetailVouch write DBNull; 0 is written as 0.
        /// </summary>
        public System.Nullable<int> UH5
        {
            set { fintUH5 = value; }
            get { return fintUH5; }
        }
        /// <summary>
        /// Follows the same MinValue rule as UH4.
        /// </summary>
        public DateTime UH6
        {
            set { fdtmUH6 = value; }
            get { return fdtmUH6; }
        }
        /// <summary>
        /// Follows the same null rule as UH5.
        /// </summary>
        public System.Nullable<double> UH7
        {
            set { flotUH7 = value; }
            get { return flotUH7; }
        }
        public string UH8
        {
            set { fchrUH8 = value; }
            get { return fchrUH8; }
        }
        public string UH9
        {
            set { fchrUH9 = value; }
            get { return fchrUH9; }
        }
        public string UH10
        {
            set { fchrUH10 = value; }
            get { return fchrUH10; }
        }
        public string UH11
        {
            set { fchrUH11 = value; }
            get { return fchrUH11; }
        }
        public string UH12
        {
            set { fchrUH12 = value; }
            get { return fchrUH12; }
        }
        public string UH13
        {
            set { fchrUH13 = value; }
            get { return fchrUH13; }
        }
        public string UH14
        {
            set { fchrUH14 = value; }
            get { return fchrUH14; }
        }
        public System.Nullable<int> UH15
        {
            set { fintUH15 = value; }
            get { return fintUH15; }
        }

        public System.Nullable<double> UH16
        {
            set { flotUH16 = value; }
            get { return flotUH16; }
        }

        /// <summary>
        /// 交货地址
        /// </summary>
        public string DELIVERADD
        {
            set { fchrdeliveradd = value; }
            get { return fchrdeliveradd; }
        }

        /// <summary>
        /// 客户联系人
        /// </summary>
        public string CUSPERSON
        {
            set { fchrcusperson = value; }
            get { return fchrcusperson; }
        }

        /// <summary>
        /// Written only when vipConsumerID is non-empty.
        /// </summary>
        private double flotPointBalance;
        /// <summary>
        /// 剩余积分
        /// </summary>
        public double PointBalance
        {
            set
            {
                flotPointBalance = value;
            }

            get
            {
                return flotPointBalance;
            }
        }

        /// <summary>
        /// 离线类型
        /// </summary>
        private int ftinOffLine;
        /// <summary>
        /// 离线类型
        /// </summary>
        public int OffLine
        {
            get { return ftinOffLine; }
            set { ftinOffLine = value; }
        }


        /// <summary>
        /// 序列号标示
        /// </summary>
        private int fbitSN;
        /// <summary>
        /// 序列号标示
        /// </summary>
        public int IsSN
        {
            get { return fbitSN; }
            set { fbitSN = value; }
        }

        /// <summary>
        /// 配送类别，1总仓配送，2是门店配送
        /// </summary>
        private int ftinCenterDelivery;
        /// <summary>
        /// Read from the fchrZXPS column but written as ftinCenterDelivery. A nonzero value stops
        /// GetRetailVouch from filling in the shipment store.
        /// </summary>
        public int CenterDelivery
        {
            set { ftinCenterDelivery = value; }

            get { return ftinCenterDelivery; }
        }

        /// <summary>
        /// Starts at 2 for a new voucher and is replaced from the row when loaded.
        /// </summary>
        private int ftinProfitTo = 2;
        /// <summary>
        /// 统计类型 1 向销售方利润统计 2 向需求方
        /// </summary>
        public int ProfitTo
        {
            set
            {
                ftinProfitTo = value;
            }
            get
            {
                return ftinProfitTo;
            }
        }

        /// <summary>
        /// Round-trips through fchrCenterDeliveryID, and an empty value goes out as DBNull.
        /// </summary>
        private string fchrDeliveryWHID = "";

        /// <summary>
        /// 总仓ID
        /// </summary>
        public string DeliveryWHID
        {
            set
            {
                fchrDeliveryWHID = value;
            }

            get
            {
                return fchrDeliveryWHID;
            }
        }

        /// <summary>
        /// Round-trips through fchrCenterDOrgID, with the same empty-to-DBNull rule.
        /// </summary>
        private string fchrDeliveryOrgID = "";

        /// <summary>
        /// 总仓OrgID
        /// </summary>
        public string DeliveryOrgID
        {
            set
            {
                fchrDeliveryOrgID = value;
            }

            get
            {
                return fchrDeliveryOrgID;
            }
        }

        /// <summary>
        /// The warehouse name and code are kept on the object only; neither conversion method reads
        /// or writes them.
        /// </summary>
        private string fchrDeliveryWHName = "";

        /// <summary>
        /// 总仓名称
        /// </summary>
        public string DeliveryWHName
        {
            set
            {
                fchrDeliveryWHName = value;
            }

            get
            {
                return fchrDeliveryWHName;
            }
        }

        private string fchrDeliveryWHCode = "";

        /// <summary>
        /// 总仓编码
        /// </summary>
        public string DeliveryWHCode
        {
            set
            {
                fchrDeliveryWHCode = value;
            }

            get
            {
                return fchrDeliveryWHCode;
            }
        }

        /// <summary>
        /// 翻单修改标识,0不可以，1可以
        /// </summary>
        private int fbitModify = 1;
        /// <summary>
        /// 翻单修改标识,0不可以，1可以
        /// </summary>
        public int CanModify
        {
            // The value returned here can differ from the written column, because GetRetailVouch
            // forces 0 for vouchers with an ECOrderID or DRPECOrderID.
            get { return fbitModify; }
            set { fbitModify = value; }
        }



        /// <summary>
        /// 预售交货方式（0=店内 1=门店 2=总仓）
        /// </summary>
        public int PreSellDeliverType { get; set; }

        /// <summary>
        /// 预售客户类型（0=门店 1=个人 2=团购交货）
        /// </summary>
        public int PreSellCusPersonType { get; set; }

        /// <summary>
        /// The postal code and mobile number round-trip unchanged through columns of the same
        /// names.
        /// </summary>
        private string fchrPostalCode = string.Empty;      // 快递单的邮政编码

        /// <summary>
        /// 快递单的邮政编码
        /// </summary>
        public string PostalCode
        {
            set
            {
                fchrPostalCode = value;
            }

            get
            {
                return fchrPostalCode;
            }
        }

        private string fchrMobileNo = string.Empty;      // 快递单的手机

        /// <summary>
        /// 快递单的手机
        /// </summary>
        public string MobileNo
        {
            set
            {
                fchrMobileNo = value;
            }

            get
            {
                return fchrMobileNo;
            }
        }

        /// <summary>
        /// The trade code and order code round-trip unchanged, with empty-string defaults.
        /// </summary>
        private string fchrECTradeCode = string.Empty;   // 电商交易号

        /// <summary>
        /// 电商交易号
        /// </summary>
        public string ECTradeCode
        {
            set
            {
                fchrECTradeCode = value;
            }

            get
            {
                return fchrECTradeCode;
            }
        }

        private string fchrECOrderCode = string.Empty;   // 电商订单号

        /// <summary>
        /// 电商订单号
        /// </summary>
        public string ECOrderCode
        {
            set
            {
                fchrECOrderCode = value;
            }

            get
            {
                return fchrECOrderCode;
            }
        }

        private string fchrCoECOrderCode = string.Empty;       // 源电商订单编码

        /// <summary>
        /// 源电商订单编码
        /// </summary>
        public string CoECOrderCode
        {
            set
            {
                fchrCoECOrderCode = value;
            }

            get
            {
                return fchrCoECOrderCode;
            }
        }

        //冲单电商单的物流单号
        private string fchrCoExpressCode = string.Empty;

        /// <summary>
        /// CoExpressCode and CoECOMobileNo round-trip through fchrCoExpressCode and
        /// fchrCoECOMobileNo.
        /// </summary>
        public string CoExpressCode
        {
            set { fchrCoExpressCode = value; }
            get { return fchrCoExpressCode; }
        }

        //冲单电商单的Mobileno
        private string fchrCoECOMobileNo = string.Empty;

        public string CoECOMobileNo
        {
            set { this.fchrCoECOMobileNo = value; }
            get { return fchrCoECOMobileNo; }
        }


        /// <summary>
        /// MinValue means "no trade time" and is written as DBNull; the row constructor also falls
        /// back to it.
        /// </summary>
        private DateTime fdtmECTrade = DateTime.MinValue;       // 电商交易时间

        /// <summary>
        /// 电商交易时间
        /// </summary>
        public DateTime ECTradeTime
        {
            set
            {
                fdtmECTrade = value;
            }

            get
            {
                return fdtmECTrade;
            }
        }

        /// <summary>
        /// Copied through as is. The derived outputs look at ECOrderID, not at this flag.
        /// </summary>
        private int fbitECOrder = 0;
        /// <summary>
        /// 是否电商订单true,false（大于0为true）
        /// </summary>
        public int IsECOrder
        {
            set
            {
                fbitECOrder = value;
            }

            get
            {
                return fbitECOrder;
            }
        }



        /// <summary>
        /// Never loaded from a row, so it stays MinValue, and is written as DBNull, unless
        /// ShipmentDate is set.
        /// </summary>
        private DateTime fdtmshipmentdate = DateTime.MinValue;
        public DateTime ShipmentDate
        {
            set { fdtmshipmentdate = value; }
            get { return fdtmshipmentdate; }
        }
        /// <summary>
        /// Whether this ID is empty drives two outputs in GetRetailVouch: a non-empty ID forces
        /// fbitModify to 0 and writes fintECState as 1.
        /// </summary>
        private string fchrECOrderID = string.Empty;

        /// <summary>
        /// ECOrderID
        /// </summary>
        public string ECOrderID
        {
            get
            {
                return fchrECOrderID;
            }

            set
            {
                fchrECOrderID = value;
            }
        }


        /// <summary>
        /// Not loaded by the row constructor. When set, it also forces fbitModify to 0 in the
        /// output, but it does not set fintECState.
        /// </summary>
        private string fchrDRPECOrderID = string.Empty;
        /// <summary>
        /// DRPOrderID
        /// </summary>
        public string DRPECOrderID
        {
            get
            {
                return fchrDRPECOrderID;
            }
            set
            {
                fchrDRPECOrderID = value;
            }
        }




        /// <summary>
        /// Exposed as ECMemberNo and round-trips through the fchrMemberNo column.
        /// </summary>
        private string fchrMemberNo = string.Empty;     // 电商会员编号

        /// <summary>
        /// 电商会员编号
        /// </summary>
        public string ECMemberNo
        {
            set
            {
                fchrMemberNo = value;
            }

            get
            {
                return fchrMemberNo;
            }
        }

        /// <summary>
        /// Loaded from the row but never written by GetRetailVouch. The output column is 1 only
        /// when ECOrderID is set and DBNull otherwise.
        /// </summary>
        private int fintECState = 0;
        /// <summary>
        /// 零售单电商状态
        /// </summary>
        public int ECState
        {
            set
            {
                fintECState = value;
            }

            get
            {
                return fintECState;
            }
        }

        /// <summary>
        /// Defaults to "0" and is replaced only when the source row has the fchrECGatheringMode
        /// column. GetRetailVouch always writes it, even when it is empty.
        /// </summary>
        private string ecGatheringMode = "0";//微信电商单付款方式(默认为现金)
        /// <summary>
        /// 微信电商单付款方式(0现金，1微信，2支付宝)
        /// </summary>
        public string ECGatheringMode
        {
            set
            {
                ecGatheringMode = value;
            }

            get
            {
                return ecGatheringMode;
            }
        }

        #endregion
    }
}

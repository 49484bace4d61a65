/*
 * Holds one tier of a promotion's best-offer detail: thresholds, step sizes, reward amounts and
 * range SQL strings. Initialize copies these from a DataRow, but only after a VIP gate that
 * compares the row's member rule with IsVIPUser, so callers must set IsVIPUser first. IsExistStep
 * reports whether the gate passed and the row was loaded. ItemAllQuantity and ItemAllMoney are
 * never loaded from the row; callers fill them from the selected items. All other values are
 * exposed as plain read/write properties, and promotion classes overwrite some of them with
 * computed totals.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 最优优惠方式的细节表的具体作业构成
    /// </summary>
    public class ModelPreferentialQuomodoDetail
    {
        /// <summary>
        /// 0:未设置,1:只针对会员,2:只针对非会员
        /// </summary>
        private int blOnlyVip;

        /// <summary>
        /// Stays false until Initialize gets past the VIP gate; a rejected row leaves it false.
        /// </summary>
        private bool isExistStep = false;

        /// <summary>
        ///  满M下限
        /// </summary>
        private double dbMLowerLimit;
        /// <summary>
        ///  满N下限
        /// </summary>
        private double dbNLowerLimit;

        /// <summary>
        /// 折扣率
        /// </summary>
        private double dbDiscounRatio = -1;

        /// <summary>
        /// 折扣金额
        /// </summary>
        private double dbDiscounMoney;

        /// <summary>
        /// 参与判断的商品数量
        /// </summary>
        private double dbItemAllQuantity;
        /// <summary>
        /// 参与判断的商品金额
        /// </summary>
        private double dbItemAllMoney;
        /// <summary>
        /// 是否会员参与
        /// </summary>
        private bool blIsVIPUser;

        /// <summary>
        /// 递增数量
        /// </summary>
        private double dbAddQuantity;
        /// <summary>
        /// 递增金额
        /// </summary>
        private double dbAddMoney;

        /// <summary>
        /// 满M减N已经参与的最优数量
        /// </summary>
        private double flotLargessQuantity = 0;
        /// <summary>
        /// 满M减N已经参与的最优金额
        /// </summary>
        private double flotLargessAddMoney = 0;
        
        /// <summary>
        /// 赠送已经参与的最优数量
        /// </summary>
        private double flotGiftTokenQuantity;
        /// <summary>
        /// 赠送已经参与的最优金额
        /// </summary>
        private double flotGiftTokenAddMoney;

        /// <summary>
        /// 满M减N参加活动的范围（享折）
        /// </summary>
        private string fchrLargessAreaSQL = "";
        /// <summary>
        /// 满M减N参加活动的范围（免折）
        /// </summary>
        private string fchrLargessFreeAreaSQL = "";
        /// <summary>
        /// 满M减N参加活动的范围描述（享折）
        /// </summary>
        private string fchrLargessAreaDescription = "";

        /// <summary>
        /// 满M减N满足参加活动的范围（享折）
        /// </summary>
        private string fchrContItemRangeSQL = "";
        /// <summary>
        /// 送赠券参加活动的范围描述
        /// </summary>
        private string fchrGiftTokenAreaDescription = "";

        /// <summary>
        /// 赠券参加活动的范围（享折）
        /// </summary>
        private string fchrGiftTokenAreaSQL = "";
        /// <summary>
        /// 赠券参加活动的范围（免折）
        /// </summary>
        private string fchrGiftTokenFreeAreaSQL = "";

        /// <summary>
        /// 是否选中赠品
        /// </summary>
        public bool IsSelectLargess = false;

        /// <summary>
        /// Every field keeps its default here. DiscRatio starts at -1, and the Largess amounts and
        /// range strings start at zero or empty.
        /// </summary>
        public ModelPreferentialQuomodoDetail()
        {
        }
        /// <summary>
        /// 初始化最优优惠方式的细节类数据
        /// </summary>
        public void Initialize(System.Data.DataRow objRow)
        {
            #region 填充 最优优惠方式的细节应该包含的 属性
            // The member rule is stored before the gate is checked, so OnlyVip holds the row's
            // value even when nothing else is loaded.
            blOnlyVip = Common.Tools.GetIntColumnValue(objRow["fbitOnlyVip"].ToString());

            //判断当前的用户是否是VIP用户
            if (blOnlyVip == 1
                && !blIsVIPUser)
            {
                // A members-only row for a non-member leaves every other field at its default and
                // IsExistStep false.
                return;
            }
            if (blOnlyVip == 2
                && blIsVIPUser)
            {
                // A non-members-only row for a member is rejected the same way. A rule value of 0
                // passes both checks.
                return;
            }

            // flotMinMoney becomes MLowerLimit and flotMinQuantity becomes NLowerLimit; the step
            // sizes come from flotStepMoney and flotStepQuantity.
            dbMLowerLimit = Common.Tools.GetDblColumnValue(objRow["flotMinMoney"].ToString());
            dbNLowerLimit = Common.Tools.GetDblColumnValue(objRow["flotMinQuantity"].ToString());
            // This replaces the -1 default, so DiscRatio is -1 only when the row was rejected or
            // never loaded.
            dbDiscounRatio = Common.Tools.GetDblColumnValue(objRow["flotDiscountRate"].ToString());
            dbDiscounMoney = Common.Tools.GetDblColumnValue(objRow["flotDiscount"].ToString());

            //赠品数量递增金额
            dbAddMoney = Common.Tools.GetDblColumnValue(objRow["flotStepMoney"]);
            //赠品数量递增数量
            dbAddQuantity = Common.Tools.GetDblColumnValue(objRow["flotStepQuantity"]);

            //满M减N参与的赠品最优金额
            flotLargessAddMoney = Common.Tools.GetDblColumnValue(objRow["flotAddMoney"]); ;
            //满M减N参与的赠品最优数量
            flotLargessQuantity = Common.Tools.GetDblColumnValue(objRow["flotPresentNum"]);
            //享折参与促销的范围
            fchrLargessAreaSQL = objRow["fchrPresentRangeSQLNoUserDef"].ToString();
            //免折参与促销的范围
            fchrLargessFreeAreaSQL = objRow["fchrPresentRangeSQL"].ToString();
            //参与促销范围的描述
            fchrLargessAreaDescription = objRow["fchrPresentRangeSQLText"].ToString();


            //赠送优惠券参与最优金额
            flotGiftTokenAddMoney = Common.Tools.GetDblColumnValue(objRow["flotAddMoney"]); ;
            //赠送优惠券参与最优数量
            flotGiftTokenQuantity = Common.Tools.GetDblColumnValue(objRow["flotPresentNum"]);
            //赠送优惠券参与促销的范围
            fchrGiftTokenAreaSQL = objRow["fchrPresentRangeSQLNoUserDef"].ToString();
            //赠送优惠券参与促销的范围
            fchrGiftTokenFreeAreaSQL = objRow["fchrPresentRangeSQL"].ToString();
            //优惠券参与促销范围的描述
            fchrGiftTokenAreaDescription = objRow["fchrPresentRangeSQLText"].ToString();

            // The columns flotAddMoney, flotPresentNum and the three range columns fill both the
            // Largess fields and the GiftToken fields, so each pair matches right after loading.
            // The flag is set before ContItemRangeSQL is resolved, so it is already true while
            // that resolution runs.
            isExistStep = true;

            //得到满金额和满数量的范围描述
            //直接取得用户自定义的满足促销条件范围

            #region 获得入口条件
            fchrContItemRangeSQL = Business.Common.Actions.FormulaResolver.GetFormulaResolvedBy(
                objRow["fchrContItemRangeSQL"].ToString(), Business.Common.Actions.FormulaType.UserDefined);
            #endregion
            #endregion
        }

        #region 属性

        /// <summary>
        /// Callers can also set this directly; setting it does not load or clear any other field.
        /// </summary>
        public bool IsExistStep
        {
            get { return isExistStep; }
            set { isExistStep = value; }
        }

        /// <summary>
        /// 参与判断的商品数量
        /// </summary>
        public double ItemAllQuantity
        {
            // Not filled by Initialize. GiftNLowerLimitAddN sets it to the quantity of the items
            // selected within the promotion range.
            get { return dbItemAllQuantity; }
            set { dbItemAllQuantity = value; }
        }
        /// <summary>
        /// 参与判断的商品金额
        /// </summary>
        public double ItemAllMoney
        {
            // Not filled by Initialize. GiftNLowerLimitAddN sets it from
            // Utility.FactSellMoneyTotal over the selected items.
            get { return dbItemAllMoney; }
            set { dbItemAllMoney = value; }
        }
        /// <summary>
        /// 折扣率
        /// </summary>
        public double DiscRatio
        {
            get
            {
                // Returns -1 when no row was loaded, since that is the field's starting value.
                return dbDiscounRatio;
            }
            set { dbDiscounRatio = value; }
        }

        /// <summary>
        /// 折扣金额
        /// </summary>
        public double DiscMoney
        {
            // Loaded from the flotDiscount column.
            get { return dbDiscounMoney; }
            set { dbDiscounMoney = value; }
        }

        /// <summary>
        /// 递增金额
        /// </summary>
        public double AddMoney
        {
            // Loaded from flotStepMoney.
            get { return dbAddMoney; }
            set { dbAddMoney = value; }
        }
        /// <summary>
        /// 递增数量
        /// </summary>
        public double AddQuantity
        {
            // Loaded from flotStepQuantity. GiftNLowerLimitAddN divides by this value and stops
            // when it is zero.
            get { return dbAddQuantity; }
            set { dbAddQuantity = value; }
        }
        /// <summary>
        /// 只针对会员        
        /// 0:未设置,1:只针对会员,2:只针对非会员
        /// </summary>
        public int OnlyVip
        {
            // Changing this after Initialize does not run the VIP gate again.
            get { return blOnlyVip; }
            set { blOnlyVip = value; }
        }

        /// <summary>
        /// 是否会员参与
        /// </summary>
        public bool IsVIPUser
        {
            // Initialize reads this in its gate, so set it before calling Initialize.
            get { return blIsVIPUser; }
            set { blIsVIPUser = value; }
        }

        /// <summary>
        /// 满N下限
        /// </summary>
        public double NLowerLimit
        {
            // GiftNLowerLimitAddN subtracts this from the selected quantity before counting steps.
            get { return dbNLowerLimit; }
            set { dbNLowerLimit = value; }
        }
        /// <summary>
        /// 满M下限
        /// </summary>
        public double MLowerLimit
        {
            // Loaded from flotMinMoney.
            get { return dbMLowerLimit; }
            set { dbMLowerLimit = value; }
        }


        /// <summary>
        /// 满M减N参加活动的范围描述（享折）
        /// </summary>
        public string LargessAreaDescription
        {
            // Loaded from fchrPresentRangeSQLText, the same column as GiftTokenAreaDescription.
            get { return fchrLargessAreaDescription; }
            set { fchrLargessAreaDescription = value; }
        }

        /// <summary>
        /// 满M减N参加活动的范围（享折）
        /// </summary>
        public string LargessAreaSQL
        {
            // Loaded from fchrPresentRangeSQLNoUserDef and copied as-is, without formula
            // resolution.
            get { return fchrLargessAreaSQL; }
            set { fchrLargessAreaSQL = value; }
        }

        /// <summary>
        /// 满M减N参加活动的范围（免折）
        /// </summary>
        public string LargessFreeAreaSQL
        {
            // Loaded from fchrPresentRangeSQL, the same column as GiftTokenFreeAreaSQL.
            get { return fchrLargessFreeAreaSQL; }
            set { fchrLargessFreeAreaSQL = value; }
        }

        /// <summary>
        /// 满M减N参与的赠品数量
        /// </summary>
        public double LargessQuantity
        {
            // Loaded from flotPresentNum. It is a separate field from GiftTokenQuantity, so
            // setting one does not change the other.
            get { return flotLargessQuantity; }
            set { flotLargessQuantity = value; }
        }

        /// <summary>
        /// 满M减N参与的赠品金额
        /// </summary>
        public double LargessAddMoney
        {
            // Loaded from flotAddMoney, the same column as GiftTokenAddMoney.
            get { return flotLargessAddMoney; }
            set { flotLargessAddMoney = value; }
        }

        /// <summary>
        /// 满足活动的范围
        /// </summary>
        public string ContItemRangeSQL
        {
            // Unlike the other SQL strings, this one goes through FormulaResolver with the
            // user-defined formula type.
            get { return fchrContItemRangeSQL; }
            set { fchrContItemRangeSQL = value; }
        }

        /// <summary>
        /// 送赠券参加活动的范围描述
        /// </summary>
        public string GiftTokenAreaDescription
        {
            // Loaded from fchrPresentRangeSQLText.
            get { return fchrGiftTokenAreaDescription; }
            set { fchrGiftTokenAreaDescription = value; }
        }

        /// <summary>
        /// 赠送优惠券参与促销的范围
        /// </summary>
        public string GiftTokenAreaSQL
        {
            // Loaded from fchrPresentRangeSQLNoUserDef.
            get { return fchrGiftTokenAreaSQL; }
            set { fchrGiftTokenAreaSQL = value; }
        }

        /// <summary>
        /// 送优惠券参加活动的范围（免折）
        /// </summary>
        public string GiftTokenFreeAreaSQL
        {
            // Loaded from fchrPresentRangeSQL.
            get { return fchrGiftTokenFreeAreaSQL; }
            set { fchrGiftTokenFreeAreaSQL = value; }
        }

        /// <summary>
        /// 赠送券数量
        /// </summary>
        public double GiftTokenQuantity
        {
            // GiftNLowerLimitAddN reads this as the per-step count, then overwrites it with the
            // scaled total.
            get { return flotGiftTokenQuantity; }
            set { flotGiftTokenQuantity = value; }
        }

        /// <summary>
        /// 赠送优惠券金额
        /// </summary>
        public double GiftTokenAddMoney
        {
            // This works like GiftTokenQuantity: it holds the per-step money first, then the
            // scaled total.
            get { return flotGiftTokenAddMoney; }
            set { flotGiftTokenAddMoney = value; }
        }
        #endregion
    }
}

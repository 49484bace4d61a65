/*
 * Shows six receipt amounts (goods total, discount, rounding-off, promotion, on-site discount and
 * card discount) in a two-column, three-row grid of caption/value label controls built by
 * InitializeComponent. Each property setter keeps the exact double in a backing field and writes a
 * two-decimal string into its label. So the getter returns the unrounded number while the screen
 * shows the rounded one. The constructor must call InitializeComponent before ApplyUIText, since
 * the latter writes captions onto labels the former creates.
 */
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 功能：UserControl,在收款界面和储值界面上显示卡号卡类等信息
    /// </summary>
    public partial class UControlInfo : UserControl
    {
        /// <summary>
        /// Backing fields start at 0.0, matching the "0.00" the designer puts in every label,
        /// though the designer sets the labels directly, not through these properties.
        /// </summary>
        private double mTotalMoney = 0.0;
        private double mTotalDiscount = 0.0;
        private double mEffaceMoney = 0.0;
        private double mLocalDiscount = 0.0;
        private double mPromotionDiscount = 0.0;
        private double mCardDiscount = 0.0;
        /// <summary>
        /// Keeps at least one integer digit and exactly two decimals with no grouping, e.g.
        /// 1234.567 becomes "1234.57" and 0.5 becomes "0.50"; the decimal separator follows the
        /// current culture.
        /// </summary>
        private string strFormat = "#0.00";

        /// <summary>
        /// 默认构造函数
        /// </summary>
        public UControlInfo()
        {
            InitializeComponent();
            // Replaces the designer's fixed captions with resource strings; values keep their
            // designer defaults until a property is set.
            ApplyUIText();
        }


        #region 设置属性


        /// <summary>
        /// 属性:货款总额
        /// </summary>
        public double TotalMoney
        {
            get { return mTotalMoney; }
            set
            {
                mTotalMoney = value;
                // Setting the same value again still rewrites the label, since nothing checks for
                // a change.
                this.labInfo1.Value = mTotalMoney.ToString(this.strFormat); ;
            }//end set
        }//end TotalMoney

        /// <summary>
        /// 属性:折扣金额
        /// </summary>
        public double TotalDiscount
        {
            get { return mTotalDiscount; }
            set
            {
                mTotalDiscount = value;
                this.labInfo2.Value = mTotalDiscount.ToString(this.strFormat); ;
            }//end set
        }//end TotalDiscount

        /// <summary>
        /// 属性:抹零金额
        /// </summary>
        public double EffaceMoney
        {
            get { return mEffaceMoney; }
            set
            {
                mEffaceMoney = value;
                this.labInfo3.Value = mEffaceMoney.ToString(this.strFormat); ;
            }//end set
        }//end
        /// <summary>
        /// 属性:现场折扣
        /// </summary>
        public double LocalDiscount
        {
            get { return mLocalDiscount; }
            set
            {
                mLocalDiscount = value;
                this.labInfo5.Value = mLocalDiscount.ToString(this.strFormat); ;
            }//end set
        }//end LocalDiscount

        /// <summary>
        /// 属性:促销优惠
        /// </summary>
        public double PromotionDiscount
        {
            get { return mPromotionDiscount; }
            set
            {
                mPromotionDiscount = value;
                // Promotion goes to labInfo4, at the top of the right column; label numbers run
                // down the left column (1 to 3) and then the right (4 to 6), not in property
                // order.
                this.labInfo4.Value = mPromotionDiscount.ToString(this.strFormat);
            }//end set
        }//end PromotionDiscount

        /// <summary>
        /// 卡类折扣
        /// </summary>
        public double CardDiscount
        {
            get { return mCardDiscount; }
            set
            {
                mCardDiscount = value;
                this.labInfo6.Value = mCardDiscount.ToString(this.strFormat);
            }//end set
        }//end CardDiscount

        #endregion

        /// <summary>
        /// Each label gets its caption from the resource entry named after it, so the order of
        /// these assignments does not matter.
        /// </summary>
        private void ApplyUIText()
        {
            this.labInfo6.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlInfo_labInfo6_Caption;
            this.labInfo3.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlInfo_labInfo3_Caption;
            this.labInfo5.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlInfo_labInfo5_Caption;
            this.labInfo2.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlInfo_labInfo2_Caption;
            this.labInfo4.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlInfo_labInfo4_Caption;
            this.labInfo1.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UControlInfo_labInfo1_Caption;
        }
    }
}

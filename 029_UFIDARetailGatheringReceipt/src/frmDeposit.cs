/*
 * Holds the declared state of a Windows Forms deposit form, one part of a partial class: its
 * labels, buttons, text boxes, reference pickers, status strip, timer, a data grid and eleven grid
 * columns, plus member details, decimal totals, flags and card-reader handles. Member strings
 * start empty, decimals at zero, flags false and object references null, so other parts of the
 * class must set them before relying on them. Two public static values, a promotion total and a
 * give count, are shared by every instance of the form and keep their values across instances.
 * Dispose releases the components container and then the base form.
 */
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class frmDeposit : System.Windows.Forms.Form
    {
        #region 控件
        /// <summary>
        /// Container for designer-created components; it is null-checked in Dispose because it is
        /// only created when such components exist.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label lblLine;
        private UFIDA.Retail.Components.RefControl refEmployee;
        private System.Windows.Forms.Panel palSubShow;
        private System.Windows.Forms.TableLayoutPanel tablePanelShow;
        private System.Windows.Forms.Label labRealMoneyValue;
        private System.Windows.Forms.Label labRealMoneyText;
        /// <summary>
        /// Public, unlike most controls here, so code holding a reference to the form can read or
        /// change it directly; the same holds for tableLayoutPanel1, chk_IsSell and label1.
        /// </summary>
        public System.Windows.Forms.Label labEffectMoneyValue;
        private System.Windows.Forms.Panel panel1;
        public System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label labOwnMoneyText;
        private System.Windows.Forms.StatusStrip myStatus;
        private System.Windows.Forms.ToolStripStatusLabel staSquad;
        private System.Windows.Forms.ToolStripStatusLabel staOpertor;
        private System.Windows.Forms.ToolStripStatusLabel staStoreType;
        private System.Windows.Forms.ToolStripStatusLabel staNetwork;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label lblBalanceSum;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Button btnOK;
        private UFIDA.Retail.Components.ExNumbericText txtBalance;
        private UFIDA.Retail.Components.ExNumbericText txtRechargeAmount;
        private UFIDA.Retail.Components.ExNumbericText txtSettlementAmount;
        private UFIDA.Retail.Components.ExTextBox txt_cardcode;
        private System.Windows.Forms.Timer timer1;
        public System.Windows.Forms.CheckBox chk_IsSell;
        public System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label5;
        private UFIDA.Retail.Components.RefControl refPos;
        private UFIDA.Retail.Components.ExTextBox txtComment;
        private System.Windows.Forms.Button btnLargess;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.Button btnDelete;
        private System.Windows.Forms.DataGridView dgDetail;
        private System.Windows.Forms.Label lblRechargeAmount;
        private System.Windows.Forms.Label lblBeforBalanceMoney;
        private System.Windows.Forms.Label lab_cartnumber;
        private UFIDA.Retail.Components.ExTextBox txtVip;
        private System.Windows.Forms.Button btnPromo;
        private UFIDA.Retail.Components.ExNumbericText txtGivePoint;
        /// <summary>
        /// Eleven grid columns; isSell is the only check-box column, the rest are text columns.
        /// </summary>
        private System.Windows.Forms.DataGridViewTextBoxColumn itemID;
        private System.Windows.Forms.DataGridViewTextBoxColumn storedCardCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn rechargeMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn beforeBalanceMoney;
        private System.Windows.Forms.DataGridViewTextBoxColumn settlementAmount;
        private System.Windows.Forms.DataGridViewTextBoxColumn setGivePoint;
        private System.Windows.Forms.DataGridViewTextBoxColumn employeeID;
        private System.Windows.Forms.DataGridViewTextBoxColumn employee;
        private System.Windows.Forms.DataGridViewCheckBoxColumn isSell;
        private System.Windows.Forms.DataGridViewTextBoxColumn positionID;
        private System.Windows.Forms.DataGridViewTextBoxColumn position;
        #endregion

        #region 成员变量
        /// <summary>
        /// 会员信息
        /// </summary>
        string vipName = string.Empty;
        /// <summary>
        /// Member fields start as empty strings rather than null, so calls such as Length or Trim
        /// on them do not throw before a member is chosen.
        /// </summary>
        string vipConsumerID = string.Empty;
        string vipCardCode = string.Empty;
        string vipCardClassID = string.Empty;
        string vipAddPointRuleID = string.Empty;
        string vipOpenid = string.Empty;
        string vipWechatID = string.Empty;
        string vipMobilephone = string.Empty;
        decimal vipGivePoint = 0;//会员的赠送积分，于应付时使用

        /// <summary>
        /// 上次会员的内码；当选择了一个会员，删除时需要用到
        /// </summary>
        string lastvipConsumerID = string.Empty;

        /// <summary>
        /// Both references start null, so any use must first check that the form was created.
        /// </summary>
        frmMain formLargess = null;
        frmMain formPromo = null;

        /// <summary>
        /// 客显
        /// </summary>
        private UFIDA.Retail.NPos.ILineDisplayControlExt disPlayControl;
        /// <summary>
        /// Starts false and is not set within this part of the class.
        /// </summary>
        private bool isok = false;
        /// <summary>
        /// The totals are decimals, so adding currency amounts such as 0.10 ten times gives exactly
        /// 1.00 without binary rounding error.
        /// </summary>
        private decimal dcmRechargeAmountTotal = 0; //充值金额总计
        private decimal dcmSettlementAmountTotal = 0; //结算金额总计；结算金额的总计，不参与优惠
        private decimal dcmRechargeDisAmountTotal = 0; //充值优惠金额总计
        private bool bCardSaleStatus = false;
        private bool fbitSerialNo = false;
        private string fchrRetailVouchID = string.Empty;
        /// <summary>
        /// Both reader references start null and isopenReadEquipment starts false, so no reading
        /// device counts as open until one is created and the flag is set.
        /// </summary>
        ReadCardBaseFactory cardcom = null;
        IReadCardBase Icardcom = null;
        private bool isopenReadEquipment = false;
        bool TimerTranFlag = false;
        /// <summary>
        /// Defaults to OperateType.SingleRecharge until another mode is assigned.
        /// </summary>
        private OperateType rechargeOperator = OperateType.SingleRecharge;
        /// <summary>
        /// 是否需要作废对应的赠券
        /// </summary>
        private bool bNeedCancelGift = false;

        /// <summary>
        /// 是否需要作废对应的过渡卡
        /// </summary>
        private bool bNeedCancelCard = false;

        private bool bHasPromo = false; //是否有促销活动
        /// <summary>
        /// 是否可以享受促销活动（如果零售单上存在会员消费单，则不能享受促销：因为活动只能享受一次）
        /// </summary>
        private bool bEnjoyPromo = false;

        /// <summary>
        /// 是否有销售，如果没销售，结算金额列会显示为0
        /// </summary>
        private bool bHasSell = false;


        /// <summary>
        /// 促销活动优惠金额总计
        /// </summary>
        public static decimal dcmPromoAmountTotal = 0;

        /// <summary>
        /// 赠送券的张数
        /// </summary>
        public static int intGiveNumber = 0;

        /// <summary>
        /// These four flags have no initializer and so start false, the default for bool fields.
        /// </summary>
        private bool isToeInvoice;
        private bool CardChange;
        private bool VipChange;
        private bool isRead;

        #endregion

        /// <summary>
        /// disposing is true on an explicit Dispose call and false when called from the finalizer;
        /// only in the first case is it valid to release other managed objects such as the
        /// components container.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // Runs in both cases and after the components, so the form's own window handle and
            // resources are freed last.
            base.Dispose(disposing);
        }


    }
}

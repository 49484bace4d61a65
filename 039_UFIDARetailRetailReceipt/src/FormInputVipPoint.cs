/*
 * Dialog for offsetting a payment with member points: the caller sets M, N, MaxPoint and MaxMoney
 * before showing it and reads UsePoint and UseMoney after DialogResult.OK. On Load, Init turns
 * those limits into a proposed point count that is a multiple of M, plus the money it buys, keeps
 * them in iRealMaxPoint and iRealMaxMoney, and disables the money box. Pressing Enter in the point
 * box, leaving it, and clicking OK each parse the points, restore the proposal when they exceed
 * iRealMaxPoint or are not a multiple of M, and otherwise set the money to (points / M) * N.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.RetailReceipt;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// FormInputVipPoint窗体类。
    /// 录入会员积分的窗体
    /// </summary>
    public partial class FormInputVipPoint : UFIDA.Retail.Components.UFormBase
    {

        private FormRetail formRetail;

        public FormRetail FormRetail
        {
            get { return formRetail; }
            set { formRetail = value; }
        }

        /// <summary>
        /// 会员编码
        /// </summary>
        public string VipCode
        {
            get { return strVipCode; }
            set { strVipCode = value; }
        }

        private string strVipCode = "";

        /// <summary>
        /// ID
        /// </summary>
        public string VipID
        {
            get { return strVipID; }
            set { strVipID = value; }
        }

        private string strVipID = "";

        private string strItemSQL = "";

        //最大积分
        private int iMaxPoint;

        /// <summary>
        /// 最大积分
        /// </summary>
        public int MaxPoint
        {
            get { return iMaxPoint; }
            set { iMaxPoint = value; }
        }

        //最大金额
        private decimal iMaxMoney;

        /// <summary>
        /// 最大金额
        /// </summary>
        public decimal MaxMoney
        {
            get { return iMaxMoney; }
            set { iMaxMoney = value; }
        }

        //已抵款金额
        private decimal iUseMoney;

        /// <summary>
        /// 已抵款金额
        /// </summary>
        public decimal UseMoney
        {
            // UseMoney and UsePoint are backed by fields that every input handler overwrites, so
            // they hold the dialog's result only after DialogResult.OK.
            get { return iUseMoney; }
            set { iUseMoney = value; }
        }

        //已抵款积分数
        private int iUsePoint;

        /// <summary>
        /// 已抵款积分数
        /// </summary>
        public int UsePoint
        {
            get { return iUsePoint; }
            set { iUsePoint = value; }
        }

        /// <summary>
        /// 每次抵款的积分单位数
        /// </summary>
        public int M;

        /// <summary>
        /// 每个积分单位的价值
        /// </summary>
        public decimal N;

        /// <summary>
        /// 错误信息
        /// </summary>
        public string strMsg = "";


        /// <summary>
        /// 界面的初始化变量
        /// </summary>
        public int iRealMaxPoint;
        /// <summary>
        /// Filled by Init and fixed afterwards; every later check uses iRealMaxPoint as the
        /// ceiling, and both values are what the boxes are reset to when input is rejected.
        /// </summary>
        public decimal iRealMaxMoney;

        public FormInputVipPoint()
            : base()
        {
            InitializeComponent();

            // This replaces the designer's two-decimal format with the money format parameter;
            // Init sets it again.
            numMoney.Format = SysPara.FormatMoney();
            ApplyUIText();
            // Init runs on Load rather than here, so the caller can set M, N, MaxPoint and
            // MaxMoney between construction and showing. M and N must be non-zero by then, because
            // Init divides by both.
            this.Load += new EventHandler(FormInputVipPoint_Load);
        }

        private void FormInputVipPoint_Load(object sender, EventArgs e)
        {
            Init();
            numPoint.Focus();
        }

        private void Init()
        {
            // strMsg is formatted with M, M, 2M and 3M, and it is reused as the message for
            // rejected input on the Enter and OK paths.
            lblInfo.Text = String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0018, M, N);
            strMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0019, M, M, M * 2, M * 3);

            #region 根据系统参数的设置来设置  积分数和金额
            // The overflow branch runs only when PointPayAllowOverflow is set and MaxMoney is not
            // a whole number of N units. It rounds up to one more point unit than MaxMoney covers.
            // Example: M=100, N=1, MaxMoney=12.5 gives 100*(1+12)=1300 points.
            if (SysPara.GetBoolean("PointPayAllowOverflow") && (iMaxMoney % N) != 0)
            {
                int PointInputed = M * (1 + (int)(this.iMaxMoney / N));

                // MaxPoint is truncated down to a multiple of M, e.g. 1234 with M=100 becomes
                // 1200, so the proposal always keeps the multiple-of-M rule.
                int PointMaximun = iMaxPoint / M * M;

                if (PointInputed < PointMaximun)
                {
                    iUsePoint = PointInputed;
                }
                else
                {
                    iUsePoint = PointMaximun;
                }


                //抵款金额
                if (System.Convert.ToDecimal(Decimal.Multiply((decimal)(iUsePoint / M), N)) > iMaxMoney)
                {
                    // Rounding up can buy more than MaxMoney, so the money is capped: 1300 points
                    // with M=100 and N=1 would buy 13, but only 12.5 is used.
                    iUseMoney = iMaxMoney;
                }
                else
                {
                    iUseMoney = System.Convert.ToDecimal(Decimal.Multiply((decimal)(iUsePoint / M), N));
                }

                iRealMaxPoint = iUsePoint;
                iRealMaxMoney = iUseMoney;
                numMoney.ControlValue = iUseMoney.ToString();
                numPoint.ControlValue = iUsePoint.ToString();

                // Money is derived only from points, so its box is disabled. The control limits
                // are widened to all non-negative values because the handlers check the range
                // themselves against iRealMaxPoint.
                numMoney.Enabled = false;
                numMoney.MaxValue = double.MaxValue;
                numPoint.MaxValue = double.MaxValue;
                numMoney.MinValue = 0;
                numPoint.MinValue = 0;
                numPoint.Format = "#0";
                numMoney.Format = SysPara.FormatMoney();
            }
            else
            {
                // Without overflow, points are rounded down to the whole units that MaxMoney
                // covers: M=100, N=1, MaxMoney=12.5 gives 100*12=1200 points and 12 of money, so
                // no cap is needed.
                int PointInputed = M * (int)(iMaxMoney / N);

                int PointMaximun = iMaxPoint / M * M;

                if (PointInputed < PointMaximun)
                {
                    iUsePoint = PointInputed;
                }
                else
                {
                    iUsePoint = PointMaximun;
                }

                //抵款金额
                iUseMoney = System.Convert.ToDecimal(Decimal.Multiply((decimal)(iUsePoint / M), N));

                iRealMaxPoint = iUsePoint;
                iRealMaxMoney = iUseMoney;
                numMoney.ControlValue = iUseMoney.ToString();
                numPoint.ControlValue = iUsePoint.ToString();

                numMoney.Enabled = false;
                numMoney.MaxValue = double.MaxValue;
                numPoint.MaxValue = double.MaxValue;
                numMoney.MinValue = 0;
                numPoint.MinValue = 0;
                numPoint.Format = "#0";
                numMoney.Format = SysPara.FormatMoney();
            }
            #endregion
            // The Enter handler is attached to the inner text box only after the limits it checks
            // against exist.
            this.numPoint.TextBox.KeyDown += new KeyEventHandler(numPoint_KeyDown);
        }

        private void numPoint_KeyDown(object sender, KeyEventArgs e)
        {

            // int.TryParse writes directly into iUsePoint, the field behind UsePoint, and sets it
            // to 0 when parsing fails. Keys other than Enter, non-numbers and negative values are
            // ignored here.
            if (e.KeyCode == Keys.Enter && int.TryParse(numPoint.ControlValue, out this.iUsePoint) && iUsePoint >= 0)
            {
                // Each rejection restores the proposal from Init and selects the text so the user
                // can type over it.
                if (iUsePoint > iRealMaxPoint)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0020 + iRealMaxPoint);
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    numPoint.TextBox.TextBox.SelectAll();
                    return;
                }
                if ((iUsePoint) % M != 0)
                {
                    RetailMessageBox.ShowInformation(strMsg);
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    numPoint.TextBox.TextBox.SelectAll();
                    return;
                }
                
                //抵款金额
                if (((decimal)iUsePoint / (decimal)M) * N > iRealMaxMoney)
                {//抵款金额不能大于实付金额
                    UseMoney = iRealMaxMoney;
                    numMoney.ControlValue = UseMoney.ToString();

                }
                else
                {
                    // Passing the product through the money format string and back with
                    // Convert.ToDecimal rounds it to that format's precision.
                    this.UseMoney = System.Convert.ToDecimal(Decimal.Multiply((decimal)(this.iUsePoint / M), N).ToString(SysPara.FormatMoney()));
                    numMoney.ControlValue = UseMoney.ToString();
                }

            }
        }

        /// <summary>
        /// This applies the same checks as the Enter handler, but it shows no message and does not
        /// cap the money.
        /// </summary>
        private void numPoint_Leave(object sender, EventArgs e)
        {
            if (int.TryParse(numPoint.ControlValue, out this.iUsePoint) && iUsePoint >= 0)
            {
                if (iUsePoint > iRealMaxPoint)
                {
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    numPoint.TextBox.TextBox.SelectAll();
                    return;
                }
                if ((iUsePoint) % M != 0)
                {
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    numPoint.TextBox.TextBox.SelectAll();
                    return;
                }
                this.UseMoney = System.Convert.ToDecimal(Decimal.Multiply((decimal)(this.iUsePoint / M), N).ToString(SysPara.FormatMoney()));

                numMoney.ControlValue = UseMoney.ToString();
            }
        }

        private void TextBox_Leave(object sender, EventArgs e)
        {

        }

        private void TextBox_Validated(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// 取消
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // UsePoint and UseMoney are left as the handlers last set them, so they do not
            // describe a cancelled dialog.
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// 确认
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // OK repeats the Enter checks, so a value typed without pressing Enter is still
            // validated. Only this path sets DialogResult.OK and closes the form.
            if (int.TryParse(numPoint.ControlValue, out this.iUsePoint) && iUsePoint >= 0)
            {
                if (iUsePoint > iRealMaxPoint)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0020 + iRealMaxPoint);
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    numPoint.TextBox.TextBox.SelectAll();
                    return;
                }
                if ((iUsePoint) % M != 0)
                {
                    RetailMessageBox.ShowInformation(strMsg);
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    numPoint.TextBox.TextBox.SelectAll();
                    return;
                }
                
                //抵款金额
                if (((decimal)iUsePoint / (decimal)M) * N > iRealMaxMoney)
                {//抵款金额不能大于实付金额
                    UseMoney = iRealMaxMoney;
                    numMoney.ControlValue = UseMoney.ToString();

                }
                else
                {
                    this.UseMoney = System.Convert.ToDecimal(Decimal.Multiply((decimal)(this.iUsePoint / M), N).ToString(SysPara.FormatMoney()));
                    numMoney.ControlValue = UseMoney.ToString();
                }

                this.UsePoint = iUsePoint;
                this.DialogResult = DialogResult.OK;

                this.Close();
            }
            else
            {
                // Non-numeric or negative input shows strMsg, restores the proposal and leaves the
                // form open.
                RetailMessageBox.ShowInformation( strMsg);
                numPoint.ControlValue = iRealMaxPoint.ToString();
                numMoney.ControlValue = iRealMaxMoney.ToString();
                numPoint.TextBox.Focus();
                numPoint.TextBox.TextBox.SelectAll();
            }
        }

        private void TextBox_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
        }

        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_btnOK_Text;
            this.numMoney.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_numMoney_Caption;
            this.numMoney.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_numMoney_ToolTips;
            this.numPoint.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_numPoint_Caption;
            this.numPoint.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_numPoint_ToolTips;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputVipPoint_Text;
        }

        private void FormInputVipPoint_Shown(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                System.Drawing.Point location = this.Location;
                // The keyboard opens in numeric mode just below the form's bottom-left corner. The
                // handle added here is removed in FormInputVipPoint_FormClosed under the same
                // parameter.
                UFIDA.Retail.TouchKeys.KeyboardControl.OpenKeyboard(location.X, this.Location.Y + this.Height, true, UFIDA.Retail.TouchKeys.InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                UFIDA.Retail.TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        private void FormInputVipPoint_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
                UFIDA.Retail.TouchKeys.KeyboardControl.RemoveParentHandle(this.Handle);
        }

        /// <summary>
        /// Runs on the control's TextLeave event, which the designer wires. It warns with fixed
        /// texts instead of the resource messages and restores the proposal, but it does not select
        /// the text.
        /// </summary>
        private void numPoint_TextLeave(object sender, gerenalEventAgrs e)
        {
            if (int.TryParse(numPoint.ControlValue, out this.iUsePoint) && iUsePoint >= 0)
            {
                if (iUsePoint > iRealMaxPoint)
                {
                    RetailMessageBox.ShowWarning("待抵款积分不符合要求，请重新输入！");
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    return;
                }
                if ((iUsePoint) % M != 0)
                {
                    RetailMessageBox.ShowWarning("待抵款积分不符合要求，请重新输入！");
                    numPoint.ControlValue = iRealMaxPoint.ToString();
                    numMoney.ControlValue = iRealMaxMoney.ToString();
                    numPoint.TextBox.Focus();
                    return;
                }
                
                //抵款金额
                this.UseMoney = System.Convert.ToDecimal(Decimal.Multiply((decimal)(this.iUsePoint / M), N).ToString(SysPara.FormatMoney()));
                numMoney.ControlValue = UseMoney.ToString();
            }
            else
            {
                // Non-numeric or negative input leaves the money box unchanged and returns focus
                // to the point box; iUsePoint is already 0 from the failed parse.
                RetailMessageBox.ShowWarning("积分输入错误，请重新输入！");
                numPoint.TextBox.Focus();
            }
        }
    }

}

/*
 * Dialog that lets the user pick a position through a reference control and hands the choice back
 * through RefName, RefNo and RefID. The constructor points the control at the position reference
 * template and sets the captions. OK copies the control's three values into those properties, sets
 * DialogResult.OK and closes; Cancel only closes, which for a modal dialog yields
 * DialogResult.Cancel. When the IsTouchPanel parameter is on, an on-screen keyboard opens under
 * the form when it is shown, and the form's handle stays registered with it until the form closes.
 */
using System;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.RetailReceipt;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// FormInputPos窗体类。
    /// 录入岗位的窗体
    /// </summary>
    public partial class FormInputPos : UFIDA.Retail.Components.UFormBase
    {

        //默认岗位值
        private string m_sRefName = "";
        private string m_sRefNo = "";
        private string m_sRefID = "";

        /// <summary>
        /// 默认岗位值
        /// </summary>
        public string RefName
        {
            get { return m_sRefName; }
            set { m_sRefName = value; }
        }
        public string RefNo
        {
            get { return m_sRefNo; }
            set { m_sRefNo = value; }
        }
        public string RefID
        {
            get { return m_sRefID; }
            set { m_sRefID = value; }
        }

        /// <summary>
        /// 岗位参照模板
        /// </summary>
        public string TempalteID
        {
            get { return this.refControl.TempalteID; }
            set { this.refControl.TempalteID = value; }
        }

        private bool isAllowNull = true;
        /// <summary>
        /// 是否允许空值
        /// </summary>
        public bool AllowNull
        {
            get { return isAllowNull; }
            set { isAllowNull = value; }
        }


        public FormInputPos()
            : base()
        {
            InitializeComponent();
            ApplyUIText();
            // The title and caption are set after ApplyUIText, so they replace the caption it
            // assigned from resources.
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0246;
            TempalteID = "Ref_Position";
            this.refControl.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0247;
            this.StartPosition = FormStartPosition.CenterScreen;

            // The width is saved before RetailTools.SetRefControlType, which takes the field by
            // ref, and written back afterwards, so the control keeps the designer width whatever
            // that call changes.
            int oldWidth = this.refControl.Width;
            RetailTools.SetRefControlType(ref this.refControl);
            this.refControl.Width = oldWidth;
        }

        /// <summary>
        /// 确认
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Values are read from the control only on OK; after Cancel the properties keep
            // whatever the caller set before showing the form.
            RefName = refControl.RefName;
            RefNo = refControl.RefNo;
            RefID = refControl.RefID;
            this.DialogResult = DialogResult.OK;

            this.Close();
        }

        public System.Drawing.Image getImage(string ImageName)
        {
            // The file is looked up in an Images folder inside the parent of the startup
            // directory. A missing or unreadable file makes the Bitmap constructor throw, and the
            // returned image is new, so the caller must dispose it.
            DirectoryInfo dirinfo = new DirectoryInfo(Application.StartupPath);
            string ImageFileName = System.IO.Path.Combine(System.IO.Path.Combine(dirinfo.Parent.FullName, "Images"), ImageName);
            System.Drawing.Image tmpImage = new System.Drawing.Bitmap(ImageFileName);
            return tmpImage;
        }

        private void ApplyUIText()
        {
            this.refControl.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputPos_refControl_Caption;
            this.refControl.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputPos_refControl_ToolTips;
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputPos_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputPos_btnOK_Text;
        }

        private void Cancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void FormInputPos_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
                UFIDA.Retail.TouchKeys.KeyboardControl.RemoveParentHandle(this.Handle);
        }

        private void FormInputPos_Shown(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                System.Drawing.Point location = this.Location;
                // The keyboard is placed at the form's left edge just below its bottom, in English
                // input mode.
                UFIDA.Retail.TouchKeys.KeyboardControl.OpenKeyboard(location.X, this.Location.Y + this.Height, true, UFIDA.Retail.TouchKeys.InputMode.English, SysPara.GetBoolean("IspopVirtkeyboard"));
                UFIDA.Retail.TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
        }
    }
}

/*
 * A dialog in which the user picks a reference entry through refControl, which is bound to the
 * "Ref_BackNotes" template. On OK the chosen name, number and ID are copied into RefName, RefNo
 * and RefID, and a row pairing RetailVouchID with that ID is written to RetailVouchBackIDTemp,
 * which is created first if it is absent; then the form closes. While the system parameter
 * BackNotesMustInput is on, closing is cancelled as long as refControl has no ID selected. On
 * touch-panel setups the closing handler also detaches the form's handle from the on-screen
 * keyboard.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 表示通用输入框的类
    /// </summary>
    public partial class FormInputRef : UFIDA.Retail.Components.UFormBase
    {
        /// <summary>
        /// 构造函数
        /// </summary>
        public FormInputRef()
        {
            this.InitializeComponent();
            this.ApplyUIText();
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0017;

            this.TempalteID = "Ref_BackNotes";
            RetailTools.SetRefControlType(ref this.refControl);
            // These run after ApplyUIText, so they replace the caption and tooltip it has just
            // set.
            refControl.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0248;
            refControl.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0248;

            this.StartPosition = FormStartPosition.CenterScreen;
            FormClosing += new FormClosingEventHandler(FormInputRef_FormClosing);
        }

        private void FormInputRef_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (Tools.GetBoolSysPara("BackNotesMustInput"))
            {
                // The check reads refControl directly rather than the RefID property, so it also
                // applies when the form is closed without pressing OK.
                if (string.IsNullOrEmpty(this.refControl.RefID))
                {
                    ItemData.MessageBox("预订", "YD0055");
                    // Cancelling keeps the dialog open, so the user must pick an entry before it
                    // can close.
                    e.Cancel = true;
                }
            }
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                TouchKeys.KeyboardControl.RemoveParentHandle(Handle);
            }
        }

        private string strRetailVouchID;
        /// <summary>
        /// 零售单ID
        /// </summary>
        public string RetailVouchID
        {
            get { return strRetailVouchID; }
            set { strRetailVouchID = value; }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            this.RefName = refControl.RefName;
            this.RefNo = refControl.RefNo;
            this.RefID = refControl.RefID;
            //处理退货后续操作时，赋值预电脑单ID给零售单的预订单ID;
            System.Text.StringBuilder sbSQL = new System.Text.StringBuilder();
            // Because of the existence check, the table is created only once; later clicks just
            // insert, and each click adds a new row without checking for earlier ones.
            sbSQL.Append("IF NOT EXISTS (SELECT * FROM dbo.sysobjects WHERE id = object_id(N'[dbo].[RetailVouchBackIDTemp]') AND OBJECTPROPERTY(id, N'IsTable') = 1) ");
            sbSQL.Append(" BEGIN CREATE TABLE [dbo].[RetailVouchBackIDTemp]( [fchrRetailVouchID] [uniqueidentifier] NOT NULL,[fchrBackID] [uniqueidentifier] NULL) END ");
            // A null RetailVouchID becomes an empty string, single quotes are doubled for the SQL
            // literal, and an empty RefID is written as NULL; for example RefID ab'c is inserted
            // as 'ab''c'.
            sbSQL.AppendFormat(" INSERT INTO [dbo].[RetailVouchBackIDTemp] VALUES('{0}',{1}) ", (this.RetailVouchID ?? "").Replace("'", "''"), string.IsNullOrEmpty(this.RefID) ? "NULL" : ("'" + this.RefID.Replace("'", "''") + "'"));
            // Exceptions from the insert are not caught here, so the form stays open if it throws.
            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sbSQL.ToString());
            this.Close();
        }

        private void ApplyUIText()
        {
            this.refControl.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputRef_refControl_Caption;
            this.refControl.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputRef_refControl_ToolTips;
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputRef_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormInputRef_btnOK_Text;
        }
    }
}

/*
 * A voucher entry form that adds digital-scale wiring on top of FrmVoucher. Readings are forwarded
 * to DigitalScaleDataChangeHandler only while the form is active. Activation opens the scale if
 * needed, subscribes to it and zeroes the net weight, and deactivation unsubscribes. Both steps
 * run only when openDigitalScale is set and a scale object has been assigned.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.NPos.DigitalScale;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 单据主窗体：按 DataPath\xml\Receipt\模板.xml 建立的单据录入窗体（FrmVoucher）。
    /// 模板的窗体事件在 /Data/Events/frmMain 下，控件事件按 MainControl 查找。
    /// </summary>
    public class frmMain : FrmVoucher
    {
        public frmMain(Form parentForm, string templateID)
            : base(parentForm, templateID)
        {
            Activated += frm_Activated;
            Deactivate += frm_Deactivate;
        }

        /// <summary>
        /// 电子秤：模板的 FormInitialized 事件设 OpenDigitalScale 时由录入回调打开；
        /// 窗体激活时称重读数交给 DigitalScaleDataChangeHandler（写入当前行的数量）
        /// </summary>
        public IDigitalScale digitalScale;
        public bool openDigitalScale;
        public frmDetail.DigitalScaleDataChangeDelegate DigitalScaleDataChangeHandler;

        /// <summary>
        /// 单据表格
        /// </summary>
        public ExUltraGrid ParentGrid
        {
            get { return this.Init.DGrid; }
        }

        private void frm_Activated(object sender, EventArgs e)
        {
            if (openDigitalScale && digitalScale != null)
            {
                if (!digitalScale.IsOpen)
                    digitalScale.Open();
                // Activated and Deactivate alternate, so this subscription is removed again in
                // frm_Deactivate and is not added twice.
                digitalScale.DigitalScaleDataChangeEvent += DigitalScaleDataChangeEvent;
                // The net weight is reset to zero on every activation.
                digitalScale.NetWeight = 0.000M;
            }
        }

        private void frm_Deactivate(object sender, EventArgs e)
        {
            if (openDigitalScale && digitalScale != null)
            {
                digitalScale.DigitalScaleDataChangeEvent -= DigitalScaleDataChangeEvent;
            }
        }

        private void DigitalScaleDataChangeEvent(object sender, DigitalScaleEventArgs e)
        {
            // Invoke runs the handler on the form's UI thread and needs a window handle, which is
            // why IsHandleCreated is checked first. A reading that arrives while the handler is
            // unset is dropped.
            if (IsHandleCreated && DigitalScaleDataChangeHandler != null)
                Invoke(DigitalScaleDataChangeHandler, new object[] { sender, e });
        }

        /// <summary>
        /// 单据引擎
        /// </summary>
        public Init init
        {
            get { return this.Init; }
        }

        /// <summary>
        /// 单据模板号
        /// </summary>
        public string GetTemplateID
        {
            get { return this.sTemplateID; }
        }
    }
}

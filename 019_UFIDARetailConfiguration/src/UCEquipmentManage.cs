/*
 * Shows three on/off settings read with Tools.GetSetting and saves them with Tools.UpdateSetting
 * as "1" or "0". The loaded field links the two steps. If loading throws, the check boxes are
 * disabled and Configure returns true without writing anything, so the wizard can move past the
 * page. Reset loads the settings again.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Configuration
{
    /// <summary>
    /// 外设管理：触摸屏、屏幕键盘和客户显示屏（第二个显示器）是否使用。这些是门店数据库
    /// Setting 表中的设置（IsTouchPanel、IspopVirtkeyboard、IsSupportDualview），数据库连不上时
    /// 本页不可用。
    /// </summary>
    public class UCEquipmentManage : UserControl, IConfigurationControl
    {
        private GroupBox groupBoxEquipment;
        private CheckBox checkBoxTouchPanel;
        private CheckBox checkBoxVirtKeyboard;
        private CheckBox checkBoxDualView;
        /// <summary>
        /// True only after the last LoadConfiguration read all three settings; Configure writes
        /// only in that case.
        /// </summary>
        private bool loaded;

        public UCEquipmentManage()
        {
            InitializeComponent();
            ApplyUIText();
        }

        private void InitializeComponent()
        {
            this.groupBoxEquipment = new System.Windows.Forms.GroupBox();
            this.checkBoxTouchPanel = new System.Windows.Forms.CheckBox();
            this.checkBoxVirtKeyboard = new System.Windows.Forms.CheckBox();
            this.checkBoxDualView = new System.Windows.Forms.CheckBox();
            this.groupBoxEquipment.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBoxEquipment
            // 
            this.groupBoxEquipment.Controls.Add(this.checkBoxTouchPanel);
            this.groupBoxEquipment.Controls.Add(this.checkBoxVirtKeyboard);
            this.groupBoxEquipment.Controls.Add(this.checkBoxDualView);
            this.groupBoxEquipment.Location = new System.Drawing.Point(13, 10);
            this.groupBoxEquipment.Name = "groupBoxEquipment";
            this.groupBoxEquipment.Size = new System.Drawing.Size(360, 110);
            this.groupBoxEquipment.TabIndex = 0;
            this.groupBoxEquipment.TabStop = false;
            this.groupBoxEquipment.Text = "外设";
            // 
            // checkBoxTouchPanel
            // 
            this.checkBoxTouchPanel.Location = new System.Drawing.Point(15, 22);
            this.checkBoxTouchPanel.Name = "checkBoxTouchPanel";
            this.checkBoxTouchPanel.Size = new System.Drawing.Size(330, 20);
            this.checkBoxTouchPanel.TabIndex = 0;
            this.checkBoxTouchPanel.Text = "使用触摸屏";
            // 
            // checkBoxVirtKeyboard
            // 
            this.checkBoxVirtKeyboard.Location = new System.Drawing.Point(15, 50);
            this.checkBoxVirtKeyboard.Name = "checkBoxVirtKeyboard";
            this.checkBoxVirtKeyboard.Size = new System.Drawing.Size(330, 20);
            this.checkBoxVirtKeyboard.TabIndex = 1;
            this.checkBoxVirtKeyboard.Text = "弹出屏幕键盘";
            // 
            // checkBoxDualView
            // 
            this.checkBoxDualView.Location = new System.Drawing.Point(15, 78);
            this.checkBoxDualView.Name = "checkBoxDualView";
            this.checkBoxDualView.Size = new System.Drawing.Size(330, 20);
            this.checkBoxDualView.TabIndex = 2;
            this.checkBoxDualView.Text = "使用客户显示屏（第二个显示器）";
            // 
            // UCEquipmentManage
            // 
            this.Controls.Add(this.groupBoxEquipment);
            this.Name = "UCEquipmentManage";
            this.Size = new System.Drawing.Size(389, 273);
            this.groupBoxEquipment.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        private void ApplyUIText()
        {
            this.groupBoxEquipment.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCEquipmentManage_groupBoxEquipment_Text;
            this.checkBoxTouchPanel.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCEquipmentManage_checkBoxTouchPanel_Text;
            this.checkBoxVirtKeyboard.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCEquipmentManage_checkBoxVirtKeyboard_Text;
            this.checkBoxDualView.Text = UFIDA_Retail_Configuration.RES_STR_CONTROL_UCEquipmentManage_checkBoxDualView_Text;
        }

        /// <summary>
        /// "1" or "true" in any letter case count as on. "0", "yes" or null count as off, since
        /// both comparisons fail for them.
        /// </summary>
        private static bool IsTrue(string value)
        {
            return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
        }

        #region IConfigurationControl 成员

        public string Title
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0050; }
        }

        public string HelpText
        {
            get { return UFIDA_Retail_Configuration.RES_STR_INFO_0051; }
        }

        public void LoadConfiguration()
        {
            try
            {
                // Runs before the reads on every load; an exception from it or from any read goes
                // to the catch below.
                SysPara.LoadAppConfig();
                this.checkBoxTouchPanel.Checked = IsTrue(Tools.GetSetting("IsTouchPanel"));
                this.checkBoxVirtKeyboard.Checked = IsTrue(Tools.GetSetting("IspopVirtkeyboard"));
                this.checkBoxDualView.Checked = IsTrue(Tools.GetSetting("IsSupportDualview"));
                loaded = true;
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the check boxes keep whatever values they had
                // before.
                Logger.WriteLine(ex.Message);
                loaded = false;
            }
            // Disables the whole group after a failed load, so values that were never read can't
            // be edited.
            this.groupBoxEquipment.Enabled = loaded;
        }

        public bool Configure()
        {
            if (!loaded)
            {
                return true;
            }
            try
            {
                // The settings are written one after another; if a later write throws, the earlier
                // ones are not undone here.
                Tools.UpdateSetting("IsTouchPanel", this.checkBoxTouchPanel.Checked ? "1" : "0");
                Tools.UpdateSetting("IspopVirtkeyboard", this.checkBoxVirtKeyboard.Checked ? "1" : "0");
                Tools.UpdateSetting("IsSupportDualview", this.checkBoxDualView.Checked ? "1" : "0");
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Configuration.RES_STR_INFO_0023 + ex.Message);
                // Returning false keeps the wizard on this page after the error is shown.
                return false;
            }
            return true;
        }

        public void Reset()
        {
            LoadConfiguration();
        }

        #endregion
    }
}

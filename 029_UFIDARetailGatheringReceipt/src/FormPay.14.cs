/*
 * Builds the payment dialog's layout, with header panels at the top, the settlement grid, and
 * totals and buttons at the bottom, and wires control events to the form's handlers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.WebServiceAgent;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        /// <summary>
        /// Top-docked panels stack in reverse of the order they were added, so panel2 (added last)
        /// sits at the top and palGrid (added first) fills what remains. Layout stays suspended
        /// until every control is configured.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof (FormPay));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle6 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            this.palOweCustomer = new System.Windows.Forms.Panel();
            this.refOweCustomer = new UFIDA.Retail.Components.URefControl();
            this.panelEmpty = new System.Windows.Forms.Panel();
            this.palHead = new System.Windows.Forms.Panel();
            this.palTop = new System.Windows.Forms.Panel();
            this.txtMemo = new UFIDA.Retail.Components.UTextInfo();
            this.refRetailVouch = new UFIDA.Retail.Components.URefControl();
            this.PlShipmentDateTime = new System.Windows.Forms.Panel();
            this.txtPlanShipmentDateTiem = new UFIDA.Retail.Components.UTextInfo();
            this.txtShipmentDate = new UFIDA.Retail.Components.UTextInfo();
            this.label3 = new System.Windows.Forms.Label();
            this.plPresell = new System.Windows.Forms.Panel();
            this.txtGatheringMoney = new UFIDA.Retail.Components.UTextInfo();
            this.txtAllFactSellMoney = new UFIDA.Retail.Components.UTextInfo();
            this.SettlePanel = new System.Windows.Forms.Panel();
            this.SettleLayoutPanel = new System.Windows.Forms.FlowLayoutPanel();
            this.palGrid = new System.Windows.Forms.Panel();
            this.myGridView = new UControlDataGrid();
            this.fchrGatheringVouchDetailID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitVipNoPoint = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitIsStoredCard = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitIsGiftToken = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colCash = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.colDefault = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.colUserInterface = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colSettleID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colStyleName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.flotOverflowMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitStoredCardTopUp = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.fbitSaleGathering = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.colBankName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colBankCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colBillNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitBank = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitAllinPayBank = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitAllinPayWT = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitWXPay = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fbitPaypal = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.fintPayType = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tablePanelShow = new System.Windows.Forms.TableLayoutPanel();
            this.labOwnMoneyText = new UControlLable();
            this.labOwnMoneyValue = new UControlLable();
            this.labEffectMoneyText = new UControlLable();
            this.labEffectMoneyValue = new UControlLable();
            this.labRealMoneyText = new UControlLable();
            this.labRealMoneyValue = new UControlLable();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnOwnMoney = new UFIDA.Retail.Components.UButton();
            this.dataGridViewButtonColumn1 = new System.Windows.Forms.DataGridViewButtonColumn();
            this.btnBank = new UFIDA.Retail.Components.UButton();
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnConfirm = new UFIDA.Retail.Components.UButton();
            this.chbxEInvoice = new System.Windows.Forms.CheckBox();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.palOweCustomer.SuspendLayout();
            this.palHead.SuspendLayout();
            this.palTop.SuspendLayout();
            this.PlShipmentDateTime.SuspendLayout();
            this.plPresell.SuspendLayout();
            this.SettlePanel.SuspendLayout();
            this.palGrid.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.myGridView)).BeginInit();
            this.tablePanelShow.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(236)))), ((int)(((byte)(244)))), ((int)(((byte)(249)))));
            this.MainPanel.Controls.Add(this.palGrid);
            this.MainPanel.Controls.Add(this.SettlePanel);
            this.MainPanel.Controls.Add(this.plPresell);
            this.MainPanel.Controls.Add(this.PlShipmentDateTime);
            this.MainPanel.Controls.Add(this.palHead);
            this.MainPanel.Controls.Add(this.palOweCustomer);
            this.MainPanel.Controls.Add(this.panelEmpty);
            this.MainPanel.Controls.Add(this.panel2);
            this.MainPanel.Margin = new System.Windows.Forms.Padding(4);
            this.MainPanel.Size = new System.Drawing.Size(547, 558);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(493, 0);
            this.btnClose.Margin = new System.Windows.Forms.Padding(4);
            this.btnClose.MouseDownBackgroundImage = ((System.Drawing.Image)(resources.GetObject("btnClose.MouseDownBackgroundImage")));
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.btnBank);
            this.BottomPanel.Controls.Add(this.btnConfirm);
            this.BottomPanel.Controls.Add(this.chbxEInvoice);
            this.BottomPanel.Controls.Add(this.tablePanelShow);
            this.BottomPanel.Controls.Add(this.btnOwnMoney);
            this.BottomPanel.Location = new System.Drawing.Point(0, 586);
            this.BottomPanel.Margin = new System.Windows.Forms.Padding(5);
            this.BottomPanel.Size = new System.Drawing.Size(555, 150);
            this.BottomPanel.Controls.SetChildIndex(this.btnOwnMoney, 0);
            this.BottomPanel.Controls.SetChildIndex(this.tablePanelShow, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK, 0);
            this.BottomPanel.Controls.SetChildIndex(this.chbxEInvoice, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnConfirm, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnBank, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(465, 30);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(5, 4, 5, 4);
            this.btnCancel.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnCancel.Size = new System.Drawing.Size(80, 39);
            this.btnCancel.TabIndex = 8;
            this.btnCancel.Text = "取消(&Esc)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(251)))), ((int)(((byte)(246)))), ((int)(((byte)(216)))));
            this.btnOK.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(246)))), ((int)(((byte)(176)))), ((int)(((byte)(109)))));
            this.btnOK.Font = new System.Drawing.Font("微软雅黑", 15F, System.Drawing.FontStyle.Bold);
            this.btnOK.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(158)))), ((int)(((byte)(52)))));
            this.btnOK.HightLightFont = new System.Drawing.Font("微软雅黑", 15F, System.Drawing.FontStyle.Bold);
            this.btnOK.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(158)))), ((int)(((byte)(52)))));
            this.btnOK.Location = new System.Drawing.Point(360, 61);
            this.btnOK.Margin = new System.Windows.Forms.Padding(5, 4, 5, 4);
            this.btnOK.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(251)))), ((int)(((byte)(246)))), ((int)(((byte)(216)))));
            this.btnOK.MouseDownFont = new System.Drawing.Font("微软雅黑", 15F, System.Drawing.FontStyle.Bold);
            this.btnOK.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(252)))), ((int)(((byte)(158)))), ((int)(((byte)(52)))));
            this.btnOK.Size = new System.Drawing.Size(154, 89);
            this.btnOK.TabIndex = 7;
            this.btnOK.Text = "结算(&F2)";
            this.btnOK.Visible = false;
            // 
            // palOweCustomer
            // 
            this.palOweCustomer.BackColor = System.Drawing.Color.White;
            this.palOweCustomer.Controls.Add(this.refOweCustomer);
            this.palOweCustomer.Dock = System.Windows.Forms.DockStyle.Top;
            this.palOweCustomer.Location = new System.Drawing.Point(0, 34);
            this.palOweCustomer.Margin = new System.Windows.Forms.Padding(0);
            this.palOweCustomer.Name = "palOweCustomer";
            this.palOweCustomer.Size = new System.Drawing.Size(547, 40);
            this.palOweCustomer.TabIndex = 31;
            this.palOweCustomer.Visible = false;
            this.palOweCustomer.VisibleChanged += new System.EventHandler(this.palOweCustomer_VisibleChanged);
            // 
            // refOweCustomer
            // 
            this.refOweCustomer.AllowExclude = false;
            this.refOweCustomer.AllowNull = false;
            this.refOweCustomer.AlwaysShowSelForm = false;
            this.refOweCustomer.AutoCaptionWidth = false;
            this.refOweCustomer.AutoTrim = true;
            this.refOweCustomer.BackText = "";
            this.refOweCustomer.Caption = "赊销客户";
            this.refOweCustomer.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.refOweCustomer.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.refOweCustomer.ClearTextWhenLeave = "true";
            this.refOweCustomer.ColSpan = 1;
            this.refOweCustomer.ControlValue = "";
            this.refOweCustomer.CustomDataGridDoubleClick = false;
            this.refOweCustomer.CustomSQL = null;
            this.refOweCustomer.CustomWhereCondition = null;
            this.refOweCustomer.EnableControl = "True";
            this.refOweCustomer.FillControlOnTextLeave = true;
            this.refOweCustomer.FocusOnFilter = false;
            this.refOweCustomer.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.refOweCustomer.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.refOweCustomer.Format = null;
            this.refOweCustomer.FormatType = null;
            this.refOweCustomer.IgnoreTextChange = false;
            this.refOweCustomer.InincludedSQL = "";
            this.refOweCustomer.InitControlValueSQL = null;
            this.refOweCustomer.IsChangeSize = false;
            this.refOweCustomer.IsExclude = false;
            this.refOweCustomer.IsGetNameByID = false;
            this.refOweCustomer.IsShowType = false;
            this.refOweCustomer.IsTouchPanelStyle = false;
            this.refOweCustomer.LMark = "";
            this.refOweCustomer.Location = new System.Drawing.Point(10, 5);
            this.refOweCustomer.Margin = new System.Windows.Forms.Padding(0);
            this.refOweCustomer.MaxSelectCount = 2147483647;
            this.refOweCustomer.MultiSelect = 0;
            this.refOweCustomer.Name = "refOweCustomer";
            this.refOweCustomer.Operator = "";
            this.refOweCustomer.PageNumber = null;
            this.refOweCustomer.ParentCondition = "";
            this.refOweCustomer.ParserParentCondition = "";
            this.refOweCustomer.QueryValue = "{##}{##}";
            this.refOweCustomer.RefElementHeight = 60;
            this.refOweCustomer.RefElementWidth = 80;
            this.refOweCustomer.RefID = "";
            this.refOweCustomer.RefName = "";
            this.refOweCustomer.RefNo = "";
            this.refOweCustomer.ResultXMl = "";
            this.refOweCustomer.RMark = "";
            this.refOweCustomer.SelectedDataSet = null;
            this.refOweCustomer.SelectedPanelHeight = 100;
            this.refOweCustomer.SelectedPanelVisible = false;
            this.refOweCustomer.SelectForm = null;
            this.refOweCustomer.SelectFormHeight = 480;
            this.refOweCustomer.SelectFormWidth = 640;
            this.refOweCustomer.ShowBtnClear = false;
            this.refOweCustomer.ShowFilterCondition = true;
            this.refOweCustomer.ShowSelectForm = true;
            this.refOweCustomer.Size = new System.Drawing.Size(264, 33);
            this.refOweCustomer.TabIndex = 1;
            this.refOweCustomer.TempalteID = "Ref_OweCustomer";
            this.refOweCustomer.TextMaxLen = "256";
            this.refOweCustomer.ToolTips = "赊销客户：";
            this.refOweCustomer.TypeTemplateID = "";
            this.refOweCustomer.UseTextValue = false;
            // 
            // panelEmpty
            // 
            this.panelEmpty.BackColor = System.Drawing.Color.White;
            this.panelEmpty.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelEmpty.Location = new System.Drawing.Point(0, 10);
            this.panelEmpty.Margin = new System.Windows.Forms.Padding(0);
            this.panelEmpty.Name = "panelEmpty";
            this.panelEmpty.Size = new System.Drawing.Size(547, 24);
            this.panelEmpty.TabIndex = 46;
            // 
            // palHead
            // 
            this.palHead.BackColor = System.Drawing.Color.White;
            this.palHead.Controls.Add(this.palTop);
            this.palHead.Controls.Add(this.refRetailVouch);
            this.palHead.Dock = System.Windows.Forms.DockStyle.Top;
            this.palHead.Location = new System.Drawing.Point(0, 74);
            this.palHead.Margin = new System.Windows.Forms.Padding(0);
            this.palHead.Name = "palHead";
            this.palHead.Size = new System.Drawing.Size(547, 40);
            this.palHead.TabIndex = 32;
            // 
            // palTop
            // 
            this.palTop.BackColor = System.Drawing.Color.White;
            this.palTop.Controls.Add(this.txtMemo);
            this.palTop.Location = new System.Drawing.Point(286, 0);
            this.palTop.Name = "palTop";
            this.palTop.Size = new System.Drawing.Size(258, 40);
            this.palTop.TabIndex = 32;
            // 
            // txtMemo
            // 
            this.txtMemo.AllowChars = "";
            this.txtMemo.AllowSpace = false;
            this.txtMemo.AutoCaptionWidth = false;
            this.txtMemo.AutoTitleWidth = "False";
            this.txtMemo.BackText = null;
            this.txtMemo.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtMemo.Caption = "备注(F4)";
            this.txtMemo.CaptionBackColor = System.Drawing.Color.White;
            this.txtMemo.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtMemo.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtMemo.ColSpan = 1;
            this.txtMemo.DenyChars = "";
            this.txtMemo.EnableControl = "True";
            this.txtMemo.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtMemo.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtMemo.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(181)))), ((int)(((byte)(181)))), ((int)(((byte)(181)))));
            this.txtMemo.InincludedSQL = "";
            this.txtMemo.Location = new System.Drawing.Point(10, 2);
            this.txtMemo.Margin = new System.Windows.Forms.Padding(0);
            this.txtMemo.Name = "txtMemo";
            this.txtMemo.QueryValue = "";
            this.txtMemo.Size = new System.Drawing.Size(246, 33);
            this.txtMemo.TabIndex = 3;
            this.txtMemo.TextDataType = "text";
            this.txtMemo.TextFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtMemo.TextImeMode = "NoControl";
            this.txtMemo.TextMaxLen = "200";
            this.txtMemo.ToolTips = "备注(F4)";
            this.txtMemo.Validation = false;
            this.txtMemo.TextKeyDown += new UFIDA.Retail.Components.CustomEventHandler(this.txtMemo_KeyDown);
            // 
            // refRetailVouch
            // 
            this.refRetailVouch.AllowExclude = false;
            this.refRetailVouch.AllowNull = false;
            this.refRetailVouch.AlwaysShowSelForm = false;
            this.refRetailVouch.AutoCaptionWidth = false;
            this.refRetailVouch.AutoTrim = true;
            this.refRetailVouch.BackText = "";
            this.refRetailVouch.Caption = "零售单号";
            this.refRetailVouch.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.refRetailVouch.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.refRetailVouch.ClearTextWhenLeave = "true";
            this.refRetailVouch.ColSpan = 1;
            this.refRetailVouch.ControlValue = "";
            this.refRetailVouch.CustomDataGridDoubleClick = false;
            this.refRetailVouch.CustomSQL = null;
            this.refRetailVouch.CustomWhereCondition = null;
            this.refRetailVouch.EnableControl = "True";
            this.refRetailVouch.FillControlOnTextLeave = true;
            this.refRetailVouch.FocusOnFilter = false;
            this.refRetailVouch.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.refRetailVouch.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.refRetailVouch.Format = null;
            this.refRetailVouch.FormatType = null;
            this.refRetailVouch.IgnoreTextChange = false;
            this.refRetailVouch.InincludedSQL = "";
            this.refRetailVouch.InitControlValueSQL = null;
            this.refRetailVouch.IsChangeSize = false;
            this.refRetailVouch.IsExclude = false;
            this.refRetailVouch.IsGetNameByID = false;
            this.refRetailVouch.IsShowType = false;
            this.refRetailVouch.IsTouchPanelStyle = false;
            this.refRetailVouch.LMark = "";
            this.refRetailVouch.Location = new System.Drawing.Point(10, 5);
            this.refRetailVouch.Margin = new System.Windows.Forms.Padding(0);
            this.refRetailVouch.MaxSelectCount = 2147483647;
            this.refRetailVouch.MultiSelect = 0;
            this.refRetailVouch.Name = "refRetailVouch";
            this.refRetailVouch.Operator = "";
            this.refRetailVouch.PageNumber = null;
            this.refRetailVouch.ParentCondition = "";
            this.refRetailVouch.ParserParentCondition = "";
            this.refRetailVouch.QueryValue = "{##}{##}";
            this.refRetailVouch.RefElementHeight = 60;
            this.refRetailVouch.RefElementWidth = 80;
            this.refRetailVouch.RefID = "";
            this.refRetailVouch.RefName = "";
            this.refRetailVouch.RefNo = "";
            this.refRetailVouch.ResultXMl = "";
            this.refRetailVouch.RMark = "";
            this.refRetailVouch.SelectedDataSet = null;
            this.refRetailVouch.SelectedPanelHeight = 100;
            this.refRetailVouch.SelectedPanelVisible = false;
            this.refRetailVouch.SelectForm = null;
            this.refRetailVouch.SelectFormHeight = 480;
            this.refRetailVouch.SelectFormWidth = 640;
            this.refRetailVouch.ShowBtnClear = false;
            this.refRetailVouch.ShowFilterCondition = true;
            this.refRetailVouch.ShowSelectForm = true;
            this.refRetailVouch.Size = new System.Drawing.Size(265, 33);
            this.refRetailVouch.TabIndex = 2;
            this.refRetailVouch.TempalteID = "ReferRetailVouchForPay";
            this.refRetailVouch.TextMaxLen = "256";
            this.refRetailVouch.ToolTips = "零售单号：";
            this.refRetailVouch.TypeTemplateID = "";
            this.refRetailVouch.UseTextValue = false;
            this.refRetailVouch.FillControl += new UFIDA.Retail.Components.CustomEventHandler(this.refRetailVouch_FillControl);
            this.refRetailVouch.ContentClear += new UFIDA.Retail.Components.CustomEventHandler(this.refRetailVouch_ContentClear);
            this.refRetailVouch.SelectFormOpenning += new UFIDA.Retail.Components.CustomEventHandler(this.refRetailVouch_SelectFormOpenning);
            // 
            // PlShipmentDateTime
            // 
            this.PlShipmentDateTime.BackColor = System.Drawing.Color.White;
            this.PlShipmentDateTime.Controls.Add(this.txtPlanShipmentDateTiem);
            this.PlShipmentDateTime.Controls.Add(this.txtShipmentDate);
            this.PlShipmentDateTime.Controls.Add(this.label3);
            this.PlShipmentDateTime.Dock = System.Windows.Forms.DockStyle.Top;
            this.PlShipmentDateTime.Location = new System.Drawing.Point(0, 114);
            this.PlShipmentDateTime.Margin = new System.Windows.Forms.Padding(0);
            this.PlShipmentDateTime.Name = "PlShipmentDateTime";
            this.PlShipmentDateTime.Size = new System.Drawing.Size(547, 40);
            this.PlShipmentDateTime.TabIndex = 42;
            this.PlShipmentDateTime.Visible = false;
            this.PlShipmentDateTime.VisibleChanged += new System.EventHandler(this.PlShipmentDateTime_VisibleChanged);
            // 
            // txtPlanShipmentDateTiem
            // 
            this.txtPlanShipmentDateTiem.AllowChars = "";
            this.txtPlanShipmentDateTiem.AllowSpace = false;
            this.txtPlanShipmentDateTiem.AutoCaptionWidth = true;
            this.txtPlanShipmentDateTiem.AutoTitleWidth = "True";
            this.txtPlanShipmentDateTiem.BackText = null;
            this.txtPlanShipmentDateTiem.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtPlanShipmentDateTiem.Caption = "希望交货日期";
            this.txtPlanShipmentDateTiem.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtPlanShipmentDateTiem.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtPlanShipmentDateTiem.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtPlanShipmentDateTiem.ColSpan = 1;
            this.txtPlanShipmentDateTiem.ControlValue = "0.0";
            this.txtPlanShipmentDateTiem.DenyChars = "";
            this.txtPlanShipmentDateTiem.EnableControl = "True";
            this.txtPlanShipmentDateTiem.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtPlanShipmentDateTiem.ForeColor = System.Drawing.Color.Black;
            this.txtPlanShipmentDateTiem.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(181)))), ((int)(((byte)(181)))), ((int)(((byte)(181)))));
            this.txtPlanShipmentDateTiem.InincludedSQL = "";
            this.txtPlanShipmentDateTiem.Location = new System.Drawing.Point(10, 5);
            this.txtPlanShipmentDateTiem.Margin = new System.Windows.Forms.Padding(0);
            this.txtPlanShipmentDateTiem.Name = "txtPlanShipmentDateTiem";
            this.txtPlanShipmentDateTiem.QueryValue = "0.0";
            this.txtPlanShipmentDateTiem.Size = new System.Drawing.Size(265, 33);
            this.txtPlanShipmentDateTiem.TabIndex = 45;
            this.txtPlanShipmentDateTiem.TabStop = false;
            this.txtPlanShipmentDateTiem.Text = "0.0";
            this.txtPlanShipmentDateTiem.TextDataType = "text";
            this.txtPlanShipmentDateTiem.TextFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtPlanShipmentDateTiem.TextImeMode = "NoControl";
            this.txtPlanShipmentDateTiem.TextMaxLen = "256";
            this.txtPlanShipmentDateTiem.ToolTips = "希望交货日期";
            this.txtPlanShipmentDateTiem.Validation = false;
            // 
            // txtShipmentDate
            // 
            this.txtShipmentDate.AllowChars = "";
            this.txtShipmentDate.AllowSpace = false;
            this.txtShipmentDate.AutoCaptionWidth = true;
            this.txtShipmentDate.AutoTitleWidth = "True";
            this.txtShipmentDate.BackText = null;
            this.txtShipmentDate.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtShipmentDate.Caption = "实际交货日期";
            this.txtShipmentDate.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtShipmentDate.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtShipmentDate.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtShipmentDate.ColSpan = 1;
            this.txtShipmentDate.ControlValue = "0.0";
            this.txtShipmentDate.DenyChars = "";
            this.txtShipmentDate.EnableControl = "True";
            this.txtShipmentDate.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtShipmentDate.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtShipmentDate.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtShipmentDate.InincludedSQL = "";
            this.txtShipmentDate.Location = new System.Drawing.Point(296, 5);
            this.txtShipmentDate.Margin = new System.Windows.Forms.Padding(0);
            this.txtShipmentDate.Name = "txtShipmentDate";
            this.txtShipmentDate.QueryValue = "0.0";
            this.txtShipmentDate.Size = new System.Drawing.Size(246, 33);
            this.txtShipmentDate.TabIndex = 43;
            this.txtShipmentDate.TabStop = false;
            this.txtShipmentDate.Text = "0.0";
            this.txtShipmentDate.TextDataType = "text";
            this.txtShipmentDate.TextFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtShipmentDate.TextImeMode = "NoControl";
            this.txtShipmentDate.TextMaxLen = "256";
            this.txtShipmentDate.ToolTips = "实际交货日期";
            this.txtShipmentDate.Validation = false;
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("微软雅黑", 9F);
            this.label3.Location = new System.Drawing.Point(361, 42);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(110, 24);
            this.label3.TabIndex = 42;
            this.label3.Text = "已收款的金额：";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // plPresell
            // 
            this.plPresell.BackColor = System.Drawing.Color.White;
            this.plPresell.Controls.Add(this.txtGatheringMoney);
            this.plPresell.Controls.Add(this.txtAllFactSellMoney);
            this.plPresell.Dock = System.Windows.Forms.DockStyle.Top;
            this.plPresell.Location = new System.Drawing.Point(0, 154);
            this.plPresell.Name = "plPresell";
            this.plPresell.Size = new System.Drawing.Size(547, 40);
            this.plPresell.TabIndex = 43;
            this.plPresell.Visible = false;
            this.plPresell.VisibleChanged += new System.EventHandler(this.plPresell_VisibleChanged);
            // 
            // txtGatheringMoney
            // 
            this.txtGatheringMoney.AllowChars = "";
            this.txtGatheringMoney.AllowSpace = false;
            this.txtGatheringMoney.AutoCaptionWidth = true;
            this.txtGatheringMoney.AutoTitleWidth = "True";
            this.txtGatheringMoney.BackText = null;
            this.txtGatheringMoney.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtGatheringMoney.Caption = "已收款的金额";
            this.txtGatheringMoney.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtGatheringMoney.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtGatheringMoney.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtGatheringMoney.ColSpan = 1;
            this.txtGatheringMoney.ControlValue = "0.0";
            this.txtGatheringMoney.DenyChars = "";
            this.txtGatheringMoney.EnableControl = "True";
            this.txtGatheringMoney.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtGatheringMoney.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtGatheringMoney.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(181)))), ((int)(((byte)(181)))), ((int)(((byte)(181)))));
            this.txtGatheringMoney.InincludedSQL = "";
            this.txtGatheringMoney.Location = new System.Drawing.Point(296, 5);
            this.txtGatheringMoney.Margin = new System.Windows.Forms.Padding(0);
            this.txtGatheringMoney.Name = "txtGatheringMoney";
            this.txtGatheringMoney.QueryValue = "0.0";
            this.txtGatheringMoney.Size = new System.Drawing.Size(246, 33);
            this.txtGatheringMoney.TabIndex = 41;
            this.txtGatheringMoney.TabStop = false;
            this.txtGatheringMoney.Text = "0.0";
            this.txtGatheringMoney.TextDataType = "text";
            this.txtGatheringMoney.TextFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtGatheringMoney.TextImeMode = "NoControl";
            this.txtGatheringMoney.TextMaxLen = "256";
            this.txtGatheringMoney.ToolTips = "已收款的金额";
            this.txtGatheringMoney.Validation = false;
            // 
            // txtAllFactSellMoney
            // 
            this.txtAllFactSellMoney.AllowChars = "";
            this.txtAllFactSellMoney.AllowSpace = false;
            this.txtAllFactSellMoney.AutoCaptionWidth = false;
            this.txtAllFactSellMoney.AutoTitleWidth = "False";
            this.txtAllFactSellMoney.BackText = null;
            this.txtAllFactSellMoney.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtAllFactSellMoney.Caption = "货款总额";
            this.txtAllFactSellMoney.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtAllFactSellMoney.CaptionFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtAllFactSellMoney.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtAllFactSellMoney.ColSpan = 1;
            this.txtAllFactSellMoney.ControlValue = "0.0";
            this.txtAllFactSellMoney.DenyChars = "";
            this.txtAllFactSellMoney.EnableControl = "True";
            this.txtAllFactSellMoney.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtAllFactSellMoney.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(95)))), ((int)(((byte)(95)))));
            this.txtAllFactSellMoney.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(181)))), ((int)(((byte)(181)))), ((int)(((byte)(181)))));
            this.txtAllFactSellMoney.InincludedSQL = "";
            this.txtAllFactSellMoney.Location = new System.Drawing.Point(10, 5);
            this.txtAllFactSellMoney.Margin = new System.Windows.Forms.Padding(0);
            this.txtAllFactSellMoney.Name = "txtAllFactSellMoney";
            this.txtAllFactSellMoney.QueryValue = "0.0";
            this.txtAllFactSellMoney.Size = new System.Drawing.Size(265, 33);
            this.txtAllFactSellMoney.TabIndex = 43;
            this.txtAllFactSellMoney.TabStop = false;
            this.txtAllFactSellMoney.Text = "0.0";
            this.txtAllFactSellMoney.TextDataType = "text";
            this.txtAllFactSellMoney.TextFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtAllFactSellMoney.TextImeMode = "NoControl";
            this.txtAllFactSellMoney.TextMaxLen = "256";
            this.txtAllFactSellMoney.ToolTips = "货款总额";
            this.txtAllFactSellMoney.Validation = false;
            // 
            // SettlePanel
            // 
            this.SettlePanel.BackColor = System.Drawing.Color.White;
            this.SettlePanel.Controls.Add(this.SettleLayoutPanel);
            this.SettlePanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.SettlePanel.Location = new System.Drawing.Point(0, 194);
            this.SettlePanel.Margin = new System.Windows.Forms.Padding(0);
            this.SettlePanel.Name = "SettlePanel";
            this.SettlePanel.Size = new System.Drawing.Size(547, 131);
            this.SettlePanel.TabIndex = 44;
            // 
            // SettleLayoutPanel
            // 
            this.SettleLayoutPanel.BackColor = System.Drawing.Color.White;
            this.SettleLayoutPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.SettleLayoutPanel.Location = new System.Drawing.Point(2, 8);
            this.SettleLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.SettleLayoutPanel.Name = "SettleLayoutPanel";
            this.SettleLayoutPanel.Size = new System.Drawing.Size(404, 114);
            this.SettleLayoutPanel.TabIndex = 4;
            // 
            // palGrid
            // 
            this.palGrid.BackColor = System.Drawing.Color.White;
            this.palGrid.Controls.Add(this.myGridView);
            this.palGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palGrid.Location = new System.Drawing.Point(0, 325);
            this.palGrid.Margin = new System.Windows.Forms.Padding(0);
            this.palGrid.Name = "palGrid";
            this.palGrid.Size = new System.Drawing.Size(547, 233);
            this.palGrid.TabIndex = 45;
            // 
            // myGridView
            // 
            this.myGridView.AllowPlus = true;
            this.myGridView.AllowTab = false;
            this.myGridView.AllowUserToAddRows = false;
            this.myGridView.AllowUserToDeleteRows = false;
            this.myGridView.AllowUserToResizeRows = false;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(249)))), ((int)(((byte)(251)))), ((int)(((byte)(253)))));
            dataGridViewCellStyle1.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(251)))), ((int)(((byte)(246)))), ((int)(((byte)(216)))));
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            this.myGridView.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.myGridView.BackgroundColor = System.Drawing.Color.White;
            this.myGridView.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable;
            this.myGridView.ColumnHeaderBackgroudImage = null;
            this.myGridView.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.myGridView.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.myGridView.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            dataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.myGridView.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.myGridView.ColumnHeadersHeight = 39;
            this.myGridView.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.fchrGatheringVouchDetailID,
            this.fbitVipNoPoint,
            this.fbitIsStoredCard,
            this.fbitIsGiftToken,
            this.colCash,
            this.colDefault,
            this.colUserInterface,
            this.colSettleID,
            this.colStyleName,
            this.flotMoney,
            this.flotOverflowMoney,
            this.fbitStoredCardTopUp,
            this.fbitSaleGathering,
            this.colBankName,
            this.colBankCode,
            this.colBillNo,
            this.fbitBank,
            this.fbitAllinPayBank,
            this.fbitAllinPayWT,
            this.fbitWXPay,
            this.fbitPaypal,
            this.fintPayType});
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.myGridView.DefaultCellStyle = dataGridViewCellStyle3;
            this.myGridView.EnableHeadersVisualStyles = false;
            this.myGridView.GridColor = System.Drawing.Color.Gainsboro;
            this.myGridView.IsFormRetail = true;
            this.myGridView.IsShowRowHead = true;
            this.myGridView.Location = new System.Drawing.Point(8, 0);
            this.myGridView.Margin = new System.Windows.Forms.Padding(0);
            this.myGridView.MultiSelect = false;
            this.myGridView.Name = "myGridView";
            this.myGridView.OweMoney = 0D;
            this.myGridView.RowCellHighLightBackgroundImage = null;
            this.myGridView.RowHeaderBackgroundImage = null;
            this.myGridView.RowHeaderFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.myGridView.RowHeaderForeColor = System.Drawing.Color.White;
            this.myGridView.RowHeaderHighLightBackgroundImage = null;
            this.myGridView.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle4.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.White;
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.myGridView.RowHeadersDefaultCellStyle = dataGridViewCellStyle4;
            this.myGridView.RowHeadersVisible = false;
            dataGridViewCellStyle5.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle5.Font = new System.Drawing.Font("微软雅黑", 10.5F);
            dataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(252)))), ((int)(((byte)(234)))));
            dataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(60)))), ((int)(((byte)(112)))), ((int)(((byte)(183)))));
            this.myGridView.RowsDefaultCellStyle = dataGridViewCellStyle5;
            this.myGridView.RowTemplate.Height = 28;
            this.myGridView.ScrollBars = System.Windows.Forms.ScrollBars.None;
            this.myGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.myGridView.ShowEditingIcon = false;
            this.myGridView.Size = new System.Drawing.Size(530, 200);
            this.myGridView.StandardTab = true;
            this.myGridView.TabIndex = 4;
            this.myGridView.CellBeginEdit += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.myGridView_CellBeginEdit);
            this.myGridView.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.myGridView_CellDoubleClick);
            this.myGridView.Paint += new System.Windows.Forms.PaintEventHandler(this.myGridView_Paint);
            this.myGridView.DataBindingComplete += new System.Windows.Forms.DataGridViewBindingCompleteEventHandler(this.myGridView_DataBindingComplete);
            this.myGridView.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.myGridView_KeyPress);
            this.myGridView.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.myGridView_CellContentClick);
            // 
            // fchrGatheringVouchDetailID
            // 
            this.fchrGatheringVouchDetailID.DataPropertyName = "fchrGatheringVouchDetailID";
            this.fchrGatheringVouchDetailID.HeaderText = "fchrGatheringVouchDetailID";
            this.fchrGatheringVouchDetailID.Name = "fchrGatheringVouchDetailID";
            this.fchrGatheringVouchDetailID.Visible = false;
            // 
            // fbitVipNoPoint
            // 
            this.fbitVipNoPoint.DataPropertyName = "fbitVipNoPoint";
            this.fbitVipNoPoint.HeaderText = "fbitVipNoPoint";
            this.fbitVipNoPoint.Name = "fbitVipNoPoint";
            this.fbitVipNoPoint.Visible = false;
            // 
            // fbitIsStoredCard
            // 
            this.fbitIsStoredCard.DataPropertyName = "fbitIsStoredCard";
            this.fbitIsStoredCard.HeaderText = "fbitIsStoredCard";
            this.fbitIsStoredCard.Name = "fbitIsStoredCard";
            this.fbitIsStoredCard.Visible = false;
            // 
            // fbitIsGiftToken
            // 
            this.fbitIsGiftToken.DataPropertyName = "fbitIsGiftToken";
            this.fbitIsGiftToken.HeaderText = "fbitIsGiftToken";
            this.fbitIsGiftToken.Name = "fbitIsGiftToken";
            this.fbitIsGiftToken.Visible = false;
            // 
            // colCash
            // 
            this.colCash.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.colCash.DataPropertyName = "fbitCash";
            this.colCash.HeaderText = "Cash";
            this.colCash.Name = "colCash";
            this.colCash.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.colCash.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.colCash.Visible = false;
            this.colCash.Width = 69;
            // 
            // colDefault
            // 
            this.colDefault.DataPropertyName = "fbitDefault";
            this.colDefault.HeaderText = "Default";
            this.colDefault.Name = "colDefault";
            this.colDefault.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.colDefault.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.colDefault.Visible = false;
            // 
            // colUserInterface
            // 
            this.colUserInterface.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.colUserInterface.DataPropertyName = "varUserInterface";
            this.colUserInterface.HeaderText = "UserInterface";
            this.colUserInterface.Name = "colUserInterface";
            this.colUserInterface.Visible = false;
            this.colUserInterface.Width = 60;
            // 
            // colSettleID
            // 
            this.colSettleID.DataPropertyName = "fchrSettleID";
            this.colSettleID.HeaderText = "SettleID";
            this.colSettleID.Name = "colSettleID";
            this.colSettleID.ReadOnly = true;
            this.colSettleID.Visible = false;
            // 
            // colStyleName
            // 
            this.colStyleName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colStyleName.DataPropertyName = "fchrSettleName";
            this.colStyleName.HeaderText = "结算方式";
            this.colStyleName.MinimumWidth = 100;
            this.colStyleName.Name = "colStyleName";
            this.colStyleName.ReadOnly = true;
            this.colStyleName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // flotMoney
            // 
            this.flotMoney.DataPropertyName = "flotMoney";
            dataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.flotMoney.DefaultCellStyle = dataGridViewCellStyle6;
            this.flotMoney.HeaderText = "金额";
            this.flotMoney.MaxInputLength = 16;
            this.flotMoney.Name = "flotMoney";
            this.flotMoney.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.flotMoney.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.flotMoney.Width = 120;
            // 
            // flotOverflowMoney
            // 
            this.flotOverflowMoney.DataPropertyName = "flotOverflowMoney";
            dataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.flotOverflowMoney.DefaultCellStyle = dataGridViewCellStyle7;
            this.flotOverflowMoney.HeaderText = "溢收金额";
            this.flotOverflowMoney.Name = "flotOverflowMoney";
            this.flotOverflowMoney.ReadOnly = true;
            this.flotOverflowMoney.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.flotOverflowMoney.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.flotOverflowMoney.Width = 120;
            // 
            // fbitStoredCardTopUp
            // 
            this.fbitStoredCardTopUp.DataPropertyName = "fbitStoredCardTopUp";
            this.fbitStoredCardTopUp.HeaderText = "fbitStoredCardTopUp";
            this.fbitStoredCardTopUp.Name = "fbitStoredCardTopUp";
            this.fbitStoredCardTopUp.ReadOnly = true;
            this.fbitStoredCardTopUp.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.fbitStoredCardTopUp.Visible = false;
            // 
            // fbitSaleGathering
            // 
            this.fbitSaleGathering.DataPropertyName = "fbitSaleGathering";
            this.fbitSaleGathering.HeaderText = "fbitSaleGathering";
            this.fbitSaleGathering.Name = "fbitSaleGathering";
            this.fbitSaleGathering.ReadOnly = true;
            this.fbitSaleGathering.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.fbitSaleGathering.Visible = false;
            // 
            // colBankName
            // 
            this.colBankName.DataPropertyName = "fchrBankName";
            this.colBankName.HeaderText = "付款银行";
            this.colBankName.MaxInputLength = 100;
            this.colBankName.MinimumWidth = 2;
            this.colBankName.Name = "colBankName";
            this.colBankName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.colBankName.Visible = false;
            this.colBankName.Width = 140;
            // 
            // colBankCode
            // 
            this.colBankCode.DataPropertyName = "fchrBankAccNo";
            this.colBankCode.HeaderText = "付款账号";
            this.colBankCode.MaxInputLength = 50;
            this.colBankCode.MinimumWidth = 2;
            this.colBankCode.Name = "colBankCode";
            this.colBankCode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.colBankCode.Visible = false;
            this.colBankCode.Width = 156;
            // 
            // colBillNo
            // 
            this.colBillNo.DataPropertyName = "fchrNotesNo";
            this.colBillNo.HeaderText = "票据号";
            this.colBillNo.MaxInputLength = 30;
            this.colBillNo.MinimumWidth = 2;
            this.colBillNo.Name = "colBillNo";
            this.colBillNo.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.colBillNo.Visible = false;
            this.colBillNo.Width = 155;
            // 
            // fbitBank
            // 
            this.fbitBank.DataPropertyName = "fbitBank";
            this.fbitBank.HeaderText = "fbitBank";
            this.fbitBank.Name = "fbitBank";
            this.fbitBank.ReadOnly = true;
            this.fbitBank.Visible = false;
            // 
            // fbitAllinPayBank
            // 
            this.fbitAllinPayBank.DataPropertyName = "fbitAllinPayBank";
            this.fbitAllinPayBank.HeaderText = "fbitAllinPayBank";
            this.fbitAllinPayBank.Name = "fbitAllinPayBank";
            this.fbitAllinPayBank.ReadOnly = true;
            this.fbitAllinPayBank.Visible = false;
            // 
            // fbitAllinPayWT
            // 
            this.fbitAllinPayWT.DataPropertyName = "fbitAllinPayWT";
            this.fbitAllinPayWT.HeaderText = "fbitAllinPayWT";
            this.fbitAllinPayWT.Name = "fbitAllinPayWT";
            this.fbitAllinPayWT.ReadOnly = true;
            this.fbitAllinPayWT.Visible = false;
            // 
            // fbitWXPay
            // 
            this.fbitWXPay.DataPropertyName = "fbitWXPay";
            this.fbitWXPay.HeaderText = "fbitWXPay";
            this.fbitWXPay.Name = "fbitWXPay";
            this.fbitWXPay.ReadOnly = true;
            this.fbitWXPay.Visible = false;
            // 
            // fbitPaypal
            // 
            this.fbitPaypal.DataPropertyName = "fbitPaypal";
            this.fbitPaypal.HeaderText = "fbitPaypal";
            this.fbitPaypal.Name = "fbitPaypal";
            this.fbitPaypal.ReadOnly = true;
            this.fbitPaypal.Visible = false;
            // 
            // fintPayType
            // 
            this.fintPayType.DataPropertyName = "fintPayType";
            this.fintPayType.HeaderText = "fintPayType";
            this.fintPayType.Name = "fintPayType";
            this.fintPayType.ReadOnly = true;
            this.fintPayType.Visible = false;
            // 
            // tablePanelShow
            // 
            this.tablePanelShow.ColumnCount = 2;
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 42.55F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 57.45F));
            this.tablePanelShow.Controls.Add(this.labOwnMoneyText, 0, 0);
            this.tablePanelShow.Controls.Add(this.labOwnMoneyValue, 1, 0);
            this.tablePanelShow.Controls.Add(this.labEffectMoneyText, 0, 3);
            this.tablePanelShow.Controls.Add(this.labEffectMoneyValue, 1, 3);
            this.tablePanelShow.Controls.Add(this.labRealMoneyText, 0, 1);
            this.tablePanelShow.Controls.Add(this.labRealMoneyValue, 1, 1);
            this.tablePanelShow.Controls.Add(this.pictureBox1, 0, 2);
            this.tablePanelShow.Location = new System.Drawing.Point(10, 0);
            this.tablePanelShow.Margin = new System.Windows.Forms.Padding(1, 8, 2, 8);
            this.tablePanelShow.Name = "tablePanelShow";
            this.tablePanelShow.Padding = new System.Windows.Forms.Padding(2);
            this.tablePanelShow.RowCount = 5;
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 19.74892F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 19.74892F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 17.47623F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 19.74892F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 23.27701F));
            this.tablePanelShow.Size = new System.Drawing.Size(343, 180);
            this.tablePanelShow.TabIndex = 5;
            // 
            // labOwnMoneyText
            // 
            this.labOwnMoneyText.BackColor = System.Drawing.Color.Transparent;
            this.labOwnMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labOwnMoneyText.Font = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labOwnMoneyText.ForeColor = System.Drawing.Color.Black;
            this.labOwnMoneyText.Location = new System.Drawing.Point(5, 2);
            this.labOwnMoneyText.Name = "labOwnMoneyText";
            this.labOwnMoneyText.Size = new System.Drawing.Size(138, 34);
            this.labOwnMoneyText.TabIndex = 0;
            this.labOwnMoneyText.Text = "应收金额";
            this.labOwnMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labOwnMoneyValue
            // 
            this.labOwnMoneyValue.AutoEllipsis = true;
            this.labOwnMoneyValue.BackColor = System.Drawing.Color.Transparent;
            this.labOwnMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labOwnMoneyValue.Font = new System.Drawing.Font("微软雅黑", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labOwnMoneyValue.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(17)))));
            this.labOwnMoneyValue.Location = new System.Drawing.Point(149, 2);
            this.labOwnMoneyValue.Name = "labOwnMoneyValue";
            this.labOwnMoneyValue.Size = new System.Drawing.Size(189, 34);
            this.labOwnMoneyValue.TabIndex = 1;
            this.labOwnMoneyValue.Text = "0.00";
            this.labOwnMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // labEffectMoneyText
            // 
            this.labEffectMoneyText.BackColor = System.Drawing.Color.Transparent;
            this.labEffectMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labEffectMoneyText.Font = new System.Drawing.Font("微软雅黑", 21.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labEffectMoneyText.ForeColor = System.Drawing.Color.Black;
            this.labEffectMoneyText.Location = new System.Drawing.Point(5, 100);
            this.labEffectMoneyText.Name = "labEffectMoneyText";
            this.tablePanelShow.SetRowSpan(this.labEffectMoneyText, 2);
            this.labEffectMoneyText.Size = new System.Drawing.Size(138, 78);
            this.labEffectMoneyText.TabIndex = 3;
            this.labEffectMoneyText.Text = "找零";
            // 
            // labEffectMoneyValue
            // 
            this.labEffectMoneyValue.BackColor = System.Drawing.Color.Transparent;
            this.labEffectMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labEffectMoneyValue.Font = new System.Drawing.Font("微软雅黑", 22F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labEffectMoneyValue.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(17)))));
            this.labEffectMoneyValue.Location = new System.Drawing.Point(149, 100);
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.tablePanelShow.SetRowSpan(this.labEffectMoneyValue, 2);
            this.labEffectMoneyValue.Size = new System.Drawing.Size(189, 78);
            this.labEffectMoneyValue.TabIndex = 4;
            this.labEffectMoneyValue.Text = "0.00";
            this.labEffectMoneyValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // labRealMoneyText
            // 
            this.labRealMoneyText.BackColor = System.Drawing.Color.Transparent;
            this.labRealMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyText.Font = new System.Drawing.Font("微软雅黑", 14F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labRealMoneyText.ForeColor = System.Drawing.Color.Black;
            this.labRealMoneyText.Location = new System.Drawing.Point(5, 36);
            this.labRealMoneyText.Name = "labRealMoneyText";
            this.labRealMoneyText.Size = new System.Drawing.Size(138, 34);
            this.labRealMoneyText.TabIndex = 5;
            this.labRealMoneyText.Text = "实收金额";
            this.labRealMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labRealMoneyValue
            // 
            this.labRealMoneyValue.BackColor = System.Drawing.Color.Transparent;
            this.labRealMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyValue.Font = new System.Drawing.Font("微软雅黑", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labRealMoneyValue.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(17)))));
            this.labRealMoneyValue.Location = new System.Drawing.Point(149, 36);
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labRealMoneyValue.Size = new System.Drawing.Size(189, 34);
            this.labRealMoneyValue.TabIndex = 6;
            this.labRealMoneyValue.Text = "0.00";
            this.labRealMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackColor = System.Drawing.Color.LightGray;
            this.tablePanelShow.SetColumnSpan(this.pictureBox1, 2);
            this.pictureBox1.Location = new System.Drawing.Point(5, 73);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(333, 1);
            this.pictureBox1.TabIndex = 7;
            this.pictureBox1.TabStop = false;
            // 
            // panel1
            // 
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(200, 100);
            this.panel1.TabIndex = 0;
            // 
            // btnOwnMoney
            // 
            this.btnOwnMoney.AutoSizeWithBackgroudImage = false;
            this.btnOwnMoney.BackColor = System.Drawing.Color.White;
            this.btnOwnMoney.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnOwnMoney.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(153)))), ((int)(((byte)(153)))), ((int)(((byte)(153)))));
            this.btnOwnMoney.BorderSize = 1F;
            this.btnOwnMoney.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnOwnMoney.DisableBackColor = System.Drawing.SystemColors.Control;
            this.btnOwnMoney.DisableBorderColor = System.Drawing.SystemColors.Control;
            this.btnOwnMoney.DisabledBackgroundImage = null;
            this.btnOwnMoney.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnOwnMoney.DisableForeColor = System.Drawing.SystemColors.ControlText;
            this.btnOwnMoney.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOwnMoney.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(181)))), ((int)(((byte)(40)))));
            this.btnOwnMoney.GroupName = "";
            this.btnOwnMoney.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOwnMoney.HightLightBackgroundImage = null;
            this.btnOwnMoney.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOwnMoney.HightLightFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOwnMoney.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(181)))), ((int)(((byte)(40)))));
            this.btnOwnMoney.Image = null;
            this.btnOwnMoney.IsHightLight = false;
            this.btnOwnMoney.IsLinearGradientBack = false;
            this.btnOwnMoney.IsRoundCorner = false;
            this.btnOwnMoney.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOwnMoney.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOwnMoney.LinearGradientScale = 1F;
            this.btnOwnMoney.Location = new System.Drawing.Point(411, 41);
            this.btnOwnMoney.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOwnMoney.MouseDownBackColor = System.Drawing.Color.White;
            this.btnOwnMoney.MouseDownBackgroundImage = null;
            this.btnOwnMoney.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.btnOwnMoney.MouseDownFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnOwnMoney.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(240)))), ((int)(((byte)(181)))), ((int)(((byte)(40)))));
            this.btnOwnMoney.MouseEnterBackgroundImage = null;
            this.btnOwnMoney.Name = "btnOwnMoney";
            this.btnOwnMoney.Size = new System.Drawing.Size(76, 39);
            this.btnOwnMoney.TabIndex = 5;
            this.btnOwnMoney.Text = "金额(&+)";
            this.btnOwnMoney.TextImagePadding = 0;
            this.btnOwnMoney.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnOwnMoney.TextWrap = true;
            this.btnOwnMoney.Title = "";
            this.btnOwnMoney.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnOwnMoney.ToolTips = "";
            this.btnOwnMoney.Visible = false;
            this.btnOwnMoney.VKCode = ((short)(0));
            this.btnOwnMoney.Click += new System.EventHandler(this.btnOwnMoney_Click);
            // 
            // dataGridViewButtonColumn1
            // 
            this.dataGridViewButtonColumn1.HeaderText = "删除";
            this.dataGridViewButtonColumn1.Name = "dataGridViewButtonColumn1";
            this.dataGridViewButtonColumn1.ReadOnly = true;
            this.dataGridViewButtonColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.dataGridViewButtonColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.dataGridViewButtonColumn1.UseColumnTextForButtonValue = true;
            // 
            // btnBank
            // 
            this.btnBank.AutoSizeWithBackgroudImage = false;
            this.btnBank.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnBank.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(96)))), ((int)(((byte)(195)))), ((int)(((byte)(235)))));
            this.btnBank.BorderSize = 1F;
            this.btnBank.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnBank.DisableBackColor = System.Drawing.SystemColors.Control;
            this.btnBank.DisableBorderColor = System.Drawing.SystemColors.Control;
            this.btnBank.DisabledBackgroundImage = null;
            this.btnBank.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnBank.DisableForeColor = System.Drawing.SystemColors.ControlText;
            this.btnBank.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnBank.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(132)))), ((int)(((byte)(209)))), ((int)(((byte)(238)))));
            this.btnBank.GroupName = "";
            this.btnBank.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnBank.HightLightBackgroundImage = null;
            this.btnBank.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnBank.HightLightFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnBank.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(132)))), ((int)(((byte)(209)))), ((int)(((byte)(238)))));
            this.btnBank.Image = null;
            this.btnBank.IsHightLight = false;
            this.btnBank.IsLinearGradientBack = true;
            this.btnBank.IsRoundCorner = true;
            this.btnBank.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnBank.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnBank.LinearGradientScale = 1F;
            this.btnBank.Location = new System.Drawing.Point(375, 30);
            this.btnBank.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnBank.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(216)))), ((int)(((byte)(229)))), ((int)(((byte)(242)))));
            this.btnBank.MouseDownBackgroundImage = null;
            this.btnBank.MouseDownBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(233)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
            this.btnBank.MouseDownFont = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold);
            this.btnBank.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(102)))), ((int)(((byte)(108)))), ((int)(((byte)(116)))));
            this.btnBank.MouseEnterBackgroundImage = null;
            this.btnBank.Name = "btnBank";
            this.btnBank.Size = new System.Drawing.Size(80, 39);
            this.btnBank.TabIndex = 9;
            this.btnBank.Text = "票据(&F3)";
            this.btnBank.TextImagePadding = 0;
            this.btnBank.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnBank.TextWrap = true;
            this.btnBank.Title = "";
            this.btnBank.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnBank.ToolTips = "";
            this.btnBank.VKCode = ((short)(0));
            this.btnBank.Click += new System.EventHandler(this.btnBank_Click);
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.Color.White;
            this.panel2.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(547, 10);
            this.panel2.TabIndex = 46;
            // 
            // btnConfirm
            // 
            this.btnConfirm.AutoSizeWithBackgroudImage = false;
            this.btnConfirm.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(251)))), ((int)(((byte)(246)))), ((int)(((byte)(216)))));
            this.btnConfirm.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(246)))), ((int)(((byte)(176)))), ((int)(((byte)(109)))));
            this.btnConfirm.BorderSize = 1F;
            this.btnConfirm.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnConfirm.DisableBackColor = System.Drawing.SystemColors.Control;
            this.btnConfirm.DisableBorderColor = System.Drawing.SystemColors.Control;
            this.btnConfirm.DisabledBackgroundImage = null;
            this.btnConfirm.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnConfirm.DisableForeColor = System.Drawing.SystemColors.ControlText;
            this.btnConfirm.Font = new System.Drawing.Font("微软雅黑", 22F, System.Drawing.FontStyle.Bold);
            this.btnConfirm.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(246)))), ((int)(((byte)(176)))), ((int)(((byte)(109)))));
            this.btnConfirm.GroupName = "";
            this.btnConfirm.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnConfirm.HightLightBackgroundImage = null;
            this.btnConfirm.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnConfirm.HightLightFont = new System.Drawing.Font("微软雅黑", 22F, System.Drawing.FontStyle.Bold);
            this.btnConfirm.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(246)))), ((int)(((byte)(176)))), ((int)(((byte)(109)))));
            this.btnConfirm.Image = null;
            this.btnConfirm.IsHightLight = false;
            this.btnConfirm.IsLinearGradientBack = false;
            this.btnConfirm.IsRoundCorner = true;
            this.btnConfirm.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnConfirm.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnConfirm.LinearGradientScale = 1F;
            this.btnConfirm.Location = new System.Drawing.Point(375, 73);
            this.btnConfirm.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnConfirm.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(251)))), ((int)(((byte)(246)))), ((int)(((byte)(216)))));
            this.btnConfirm.MouseDownBackgroundImage = null;
            this.btnConfirm.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.btnConfirm.MouseDownFont = new System.Drawing.Font("微软雅黑", 22F, System.Drawing.FontStyle.Bold);
            this.btnConfirm.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(246)))), ((int)(((byte)(176)))), ((int)(((byte)(109)))));
            this.btnConfirm.MouseEnterBackgroundImage = null;
            this.btnConfirm.Name = "btnConfirm";
            this.btnConfirm.Size = new System.Drawing.Size(170, 76);
            this.btnConfirm.TabIndex = 10;
            this.btnConfirm.Text = "结算(F2)";
            this.btnConfirm.TextImagePadding = 0;
            this.btnConfirm.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnConfirm.TextWrap = true;
            this.btnConfirm.Title = "";
            this.btnConfirm.TitleFont = new System.Drawing.Font("微软雅黑", 9F);
            this.btnConfirm.ToolTips = "";
            this.btnConfirm.VKCode = ((short)(0));
            this.btnConfirm.Click += new System.EventHandler(this.btnConfirm_Click);
            // 
            // chbxEInvoice
            // 
            this.chbxEInvoice.AutoSize = true;
            this.chbxEInvoice.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.chbxEInvoice.Location = new System.Drawing.Point(375, 4);
            this.chbxEInvoice.Name = "chbxEInvoice";
            this.chbxEInvoice.Size = new System.Drawing.Size(172, 25);
            this.chbxEInvoice.TabIndex = 11;
            this.chbxEInvoice.Text = "开电子发票(&F5)       ";
            this.chbxEInvoice.UseVisualStyleBackColor = true;
            this.chbxEInvoice.CheckedChanged += new System.EventHandler(this.chbxEInvoice_CheckedChanged);
            // 
            // FormPay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.White;
            this.BackgroundImage = null;
            this.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(181)))), ((int)(((byte)(181)))), ((int)(((byte)(181)))));
            this.ClientSize = new System.Drawing.Size(555, 736);
            this.ControlBox = false;
            this.IsLowRendering = true;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.Name = "FormPay";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "FormPayNew";
            this.Load += new System.EventHandler(this.FormPay_Load);
            this.Shown += new System.EventHandler(this.FormPay_Shown);
            this.Activated += new System.EventHandler(this.FormPay_Activated);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.Form_FormClosed);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FormPay_FormClosing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FormPay_KeyDown);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.BottomPanel.PerformLayout();
            this.palOweCustomer.ResumeLayout(false);
            this.palHead.ResumeLayout(false);
            this.palTop.ResumeLayout(false);
            this.PlShipmentDateTime.ResumeLayout(false);
            this.plPresell.ResumeLayout(false);
            this.SettlePanel.ResumeLayout(false);
            this.palGrid.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.myGridView)).EndInit();
            this.tablePanelShow.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
        }
    }
}

/*
 * Shows a picker dialog for returned online orders. It downloads the orders that match the filters
 * and shows them as a header grid linked to a detail grid. When the user picks one, it returns a
 * detached copy of that order, with item attributes refreshed from the local Item table. The
 * constructor sets up the defaults, the extra detail columns and the event wiring. Load reads the
 * owning retail form's current VIP state, so the caller must set formRetail before showing the
 * dialog. A query fills the shared ds field. btnOK_Click reads ds, can push member data into
 * formRetail through LoadVipConsumer, builds OrderSelected and closes with DialogResult.OK.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.WebServiceAgent;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 线上订单退货
    /// </summary>
    public class FormECOrderBack : UFormBase
    {
        /// <summary>
        /// Designer component container; Dispose releases it only when it has been set.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Lines of the order that is current in gridMain; it is bound to detailSource, which
        /// follows the relation on fchrECOrderID.
        /// </summary>
        private UFIDA.Retail.Components.UDataGridView gridDetail;
        /// <summary>
        /// One row per order header; bound to mainSource, and its current row drives gridDetail and
        /// the arrow-key handling in ProcessCmdKey.
        /// </summary>
        private UFIDA.Retail.Components.UDataGridView gridMain;
        /// <summary>
        /// Panel1 holds the filter inputs and Panel2 the two grids; btnOK_Click refuses to continue
        /// while Panel2 is collapsed.
        /// </summary>
        private System.Windows.Forms.SplitContainer splitContainer1;
        /// <summary>
        /// Trimmed text goes to the query's tradeCode.
        /// </summary>
        private UFIDA.Retail.Components.UTextInfo txtTradeNo;
        /// <summary>
        /// Trimmed text goes to the query's backWaybillCode.
        /// </summary>
        private UFIDA.Retail.Components.UTextInfo txtWaybillCode;
        /// <summary>
        /// TextBox_KeyPress limits typed input to digits; the trimmed text goes to the query's
        /// mobileNo.
        /// </summary>
        private UFIDA.Retail.Components.UTextInfo txtMobileNo;
        /// <summary>
        /// Its ControlValue holds "start{##}end", which btnQuery_Click splits into startDate and
        /// endDate.
        /// </summary>
        private UFIDA.Retail.Components.ExDatePickerRang dateOrder;
        private System.Windows.Forms.DataGridViewTextBoxColumn colCoECOrderCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECTradeCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECExpressCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECPickupCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colECTradeTime;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMemberNo;
        private System.Windows.Forms.DataGridViewTextBoxColumn colCusPerson;
        private System.Windows.Forms.DataGridViewTextBoxColumn colDeliverAdd;
        private System.Windows.Forms.DataGridViewTextBoxColumn colPostalCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMobileNo;
        private System.Windows.Forms.DataGridViewTextBoxColumn colQuantitySum;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMoneySum;
        private System.Windows.Forms.DataGridViewTextBoxColumn colGatheringMoney;
        /// <summary>
        /// Hidden column with the Name "fchrECOrderID", which lets btnOK_Click read the selected
        /// order id through Cells["fchrECOrderID"].
        /// </summary>
        private System.Windows.Forms.DataGridViewTextBoxColumn colECOrderIDMain;
        private UFIDA.Retail.Components.UButton btnQuery;
        private System.Windows.Forms.DataGridViewTextBoxColumn colItemCode;
        private System.Windows.Forms.DataGridViewTextBoxColumn colItemName;
        private System.Windows.Forms.DataGridViewTextBoxColumn colUnit;
        private System.Windows.Forms.DataGridViewTextBoxColumn colQuantity;
        private System.Windows.Forms.DataGridViewTextBoxColumn colMoney;
        /// <summary>
        /// Hidden detail column bound to the same order id as the header grid.
        /// </summary>
        private System.Windows.Forms.DataGridViewTextBoxColumn colECOrderIDDetail;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            // Managed components are released only on an explicit Dispose, not when called from a
            // finalizer.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // The base form's cleanup always runs, whatever the branch above does.
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle7 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormECOrderBack));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle8 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle9 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle10 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle11 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle12 = new System.Windows.Forms.DataGridViewCellStyle();
            this.gridMain = new UFIDA.Retail.Components.UDataGridView();
            this.colECOrderIDMain = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECOrderIDDetail = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colCoECOrderCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECTradeCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECExpressCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colECTradeTime = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMemberNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colCusPerson = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDeliverAdd = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colPostalCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMobileNo = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colQuantitySum = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMoneySum = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colGatheringMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.gridDetail = new UFIDA.Retail.Components.UDataGridView();
            this.colItemCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colItemName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colUnit = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colQuantity = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.txtTradeNo = new UFIDA.Retail.Components.UTextInfo();
            this.txtWaybillCode = new UFIDA.Retail.Components.UTextInfo();
            this.txtMobileNo = new UFIDA.Retail.Components.UTextInfo();
            this.dateOrder = new UFIDA.Retail.Components.ExDatePickerRang();
            this.btnQuery = new UFIDA.Retail.Components.UButton();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridMain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridDetail)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.splitContainer1);
            this.MainPanel.Size = new System.Drawing.Size(407, 394);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(353, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(255, 16);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(168, 16);
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.btnQuery);
            this.BottomPanel.Location = new System.Drawing.Point(0, 422);
            this.BottomPanel.Size = new System.Drawing.Size(415, 57);
            this.BottomPanel.Controls.SetChildIndex(this.btnQuery, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnOK, 0);
            this.BottomPanel.Controls.SetChildIndex(this.btnCancel, 0);
            // 
            // gridMain
            // 
            this.gridMain.AllowUserToAddRows = false;
            this.gridMain.AutoGenerateColumns = false;
            this.gridMain.AllowUserToOrderColumns = true;
            this.gridMain.AllowUserToResizeRows = false;
            dataGridViewCellStyle7.BackColor = System.Drawing.Color.WhiteSmoke;
            this.gridMain.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle7;
            this.gridMain.BackgroundColor = System.Drawing.Color.White;
            this.gridMain.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.gridMain.ColumnHeaderBackgroudImage = ((System.Drawing.Image)(resources.GetObject("gridMain.ColumnHeaderBackgroudImage")));
            this.gridMain.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(176)))), ((int)(((byte)(243)))));
            this.gridMain.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(148)))), ((int)(((byte)(183)))), ((int)(((byte)(241)))));
            dataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle8.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle8.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle8.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            dataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridMain.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle8;
            this.gridMain.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridMain.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colCoECOrderCode,
            this.colECTradeTime,
            this.colMemberNo,
            this.colECTradeCode,
            this.colECExpressCode,
            this.colMobileNo,
            this.colQuantitySum,
            this.colMoneySum,
            this.colECOrderIDMain});                        
            dataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle9.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle9.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridMain.DefaultCellStyle = dataGridViewCellStyle9;
            this.gridMain.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.gridMain.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(210)))), ((int)(((byte)(224)))), ((int)(((byte)(235)))));
            this.gridMain.IsShowRowHead = true;
            this.gridMain.Location = new System.Drawing.Point(10, 5);
            this.gridMain.MultiSelect = false;
            this.gridMain.Name = "gridMain";
            this.gridMain.RowCellHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridMain.RowCellHighLightBackgroundImage")));
            this.gridMain.RowHeaderBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridMain.RowHeaderBackgroundImage")));
            this.gridMain.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.gridMain.RowHeaderForeColor = System.Drawing.Color.White;
            this.gridMain.RowHeaderHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridMain.RowHeaderHighLightBackgroundImage")));
            this.gridMain.RowHeadersWidth = 40;
            this.gridMain.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.gridMain.RowTemplate.Height = 23;
            this.gridMain.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridMain.Size = new System.Drawing.Size(423, 125);
            this.gridMain.TabIndex = 6;
            // 
            // colCoECOrderCode
            // 
            this.colCoECOrderCode.DataPropertyName = "fchrCoECOrderCode";
            this.colCoECOrderCode.HeaderText = "电商退款单号";
            this.colCoECOrderCode.Name = "colCoECOrderCode";
            this.colCoECOrderCode.ReadOnly = true;
            // 
            // colECTradeTime
            // 
            this.colECTradeTime.DataPropertyName = "fdtmECTrade";
            this.colECTradeTime.HeaderText = "申请日期";
            this.colECTradeTime.Name = "colECTradeTime";
            this.colECTradeTime.ReadOnly = true;
            // 
            // colMemberNo
            // 
            this.colMemberNo.DataPropertyName = "fchrMemberNo";
            this.colMemberNo.HeaderText = "买家会员号";
            this.colMemberNo.Name = "colMemberNo";
            this.colMemberNo.ReadOnly = true;
            // 
            // colECTradeCode
            // 
            this.colECTradeCode.DataPropertyName = "fchrECTradeCode";
            this.colECTradeCode.HeaderText = "交易编号";
            this.colECTradeCode.Name = "colECTradeCode";
            this.colECTradeCode.ReadOnly = true;
            // 
            // colECExpressCode
            // 
            this.colECExpressCode.DataPropertyName = "fchrCoExpressCode";
            this.colECExpressCode.HeaderText = "退货运单号";
            this.colECExpressCode.Name = "colECTradeCode";
            this.colECExpressCode.ReadOnly = true;
            // 
            // colCusPerson
            // 
            this.colCusPerson.DataPropertyName = "fchrcusperson";
            this.colCusPerson.HeaderText = "收货人姓名";
            this.colCusPerson.Name = "colCusPerson";
            this.colCusPerson.ReadOnly = true;
            // 
            // colDeliverAdd
            // 
            this.colDeliverAdd.DataPropertyName = "fchrdeliveradd";
            this.colDeliverAdd.HeaderText = "收货人详细地址";
            this.colDeliverAdd.Name = "colDeliverAdd";
            this.colDeliverAdd.ReadOnly = true;
            // 
            // colPostalCode
            // 
            this.colPostalCode.DataPropertyName = "fchrPostalCode";
            this.colPostalCode.HeaderText = "收货人邮编";
            this.colPostalCode.Name = "colPostalCode";
            this.colPostalCode.ReadOnly = true;
            // 
            // colMobileNo
            // 
            this.colMobileNo.DataPropertyName = "fchrMobileNo";
            this.colMobileNo.HeaderText = "原单收货人手机号";
            this.colMobileNo.Name = "colMobileNo";
            this.colMobileNo.Width = 150;
            this.colMobileNo.ReadOnly = true;
            // 
            // colQuantitySum
            // 
            this.colQuantitySum.DataPropertyName = "flotQuantitySum";
            this.colQuantitySum.HeaderText = "整单退货数量";
            this.colQuantitySum.Name = "colQuantitySum";
            this.colQuantitySum.ReadOnly = true;
            // 
            // colMoneySum
            // 
            this.colMoneySum.DataPropertyName = "flotMoneySum";
            this.colMoneySum.HeaderText = "整单退款金额";
            this.colMoneySum.Name = "colMoneySum";
            this.colMoneySum.ReadOnly = true;
            // 
            // colGatheringMoney
            // 
            this.colGatheringMoney.DataPropertyName = "flotGatheringMoney";
            this.colGatheringMoney.HeaderText = "实付金额";
            this.colGatheringMoney.Name = "colGatheringMoney";
            this.colGatheringMoney.ReadOnly = true;
            // 
            // colECOrderIDMain
            // 
            this.colECOrderIDMain.DataPropertyName = "fchrECOrderID";
            this.colECOrderIDMain.HeaderText = "电商订单ID";
            this.colECOrderIDMain.Name = "fchrECOrderID";
            this.colECOrderIDMain.ReadOnly = true;
            this.colECOrderIDMain.Visible = false;
            // 
            // colECOrderIDDetail
            // 
            this.colECOrderIDDetail.DataPropertyName = "fchrECOrderID";
            this.colECOrderIDDetail.HeaderText = "实付金额";
            this.colECOrderIDDetail.Name = "fchrECOrderID";
            this.colECOrderIDDetail.ReadOnly = true;
            this.colECOrderIDDetail.Visible = false;
            // 
            // gridDetail
            // 
            this.gridDetail.AllowUserToAddRows = false;
            this.gridDetail.AutoGenerateColumns = false;
            this.gridDetail.AllowUserToOrderColumns = true;
            this.gridDetail.AllowUserToResizeRows = false;
            dataGridViewCellStyle10.BackColor = System.Drawing.Color.WhiteSmoke;
            this.gridDetail.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle10;
            this.gridDetail.BackgroundColor = System.Drawing.Color.White;
            this.gridDetail.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.gridDetail.ColumnHeaderBackgroudImage = ((System.Drawing.Image)(resources.GetObject("gridDetail.ColumnHeaderBackgroudImage")));
            this.gridDetail.ColumnHeaderBorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(100)))), ((int)(((byte)(176)))), ((int)(((byte)(243)))));
            this.gridDetail.ColumnHeaderBorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(148)))), ((int)(((byte)(183)))), ((int)(((byte)(241)))));
            dataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle11.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle11.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle11.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            dataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridDetail.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle11;
            this.gridDetail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridDetail.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colItemCode,
            this.colItemName,
            this.colQuantity,
            this.colMoney,
            this.colECOrderIDDetail});            
            dataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle12.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle12.Font = new System.Drawing.Font("宋体", 9F);
            dataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.gridDetail.DefaultCellStyle = dataGridViewCellStyle12;
            this.gridDetail.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.gridDetail.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(210)))), ((int)(((byte)(224)))), ((int)(((byte)(235)))));
            this.gridDetail.IsShowRowHead = true;
            this.gridDetail.Location = new System.Drawing.Point(10, 144);
            this.gridDetail.MultiSelect = false;
            this.gridDetail.Name = "gridDetail";
            this.gridDetail.RowCellHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridDetail.RowCellHighLightBackgroundImage")));
            this.gridDetail.RowHeaderBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridDetail.RowHeaderBackgroundImage")));
            this.gridDetail.RowHeaderFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.gridDetail.RowHeaderForeColor = System.Drawing.Color.White;
            this.gridDetail.RowHeaderHighLightBackgroundImage = ((System.Drawing.Image)(resources.GetObject("gridDetail.RowHeaderHighLightBackgroundImage")));
            this.gridDetail.RowHeadersWidth = 40;
            this.gridDetail.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.gridDetail.RowTemplate.Height = 23;
            this.gridDetail.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gridDetail.Size = new System.Drawing.Size(423, 125);
            this.gridDetail.TabIndex = 6;
            // 
            // colItemCode
            // 
            this.colItemCode.DataPropertyName = "存货编码";
            this.colItemCode.HeaderText = "商品编码";
            this.colItemCode.Name = "colItemCode";
            this.colItemCode.ReadOnly = true;
            // 
            // colItemName
            // 
            this.colItemName.DataPropertyName = "存货名称";
            this.colItemName.HeaderText = "商品名称";
            this.colItemName.Name = "colItemName";
            this.colItemName.ReadOnly = true;
            // 
            // colUnit
            // 
            this.colUnit.DataPropertyName = "计量单位";
            this.colUnit.HeaderText = "计量单位";
            this.colUnit.Name = "colUnit";
            this.colUnit.ReadOnly = true;
            // 
            // colQuantity
            // 
            this.colQuantity.DataPropertyName = "flotQuantity";
            this.colQuantity.HeaderText = "退货数量";
            this.colQuantity.Name = "colQuantity";
            this.colQuantity.ReadOnly = true;
            // 
            // colMoney
            // 
            this.colMoney.DataPropertyName = "flotMoney";
            this.colMoney.HeaderText = "退货金额";
            this.colMoney.Name = "colMoney";
            this.colMoney.ReadOnly = true;
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.txtTradeNo);
            this.splitContainer1.Panel1.Controls.Add(this.txtWaybillCode);
            this.splitContainer1.Panel1.Controls.Add(this.txtMobileNo);
            this.splitContainer1.Panel1.Controls.Add(this.dateOrder);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.gridMain);
            this.splitContainer1.Panel2.Controls.Add(this.gridDetail);
            this.splitContainer1.Panel2Collapsed = true;
            this.splitContainer1.Size = new System.Drawing.Size(407, 394);
            this.splitContainer1.SplitterDistance = 382;
            this.splitContainer1.TabIndex = 7;
            // 
            // txtTradeNo
            // 
            this.txtTradeNo.AllowChars = "";
            this.txtTradeNo.AllowSpace = false;
            this.txtTradeNo.AutoCaptionWidth = false;
            this.txtTradeNo.AutoTitleWidth = "False";
            this.txtTradeNo.BackText = null;
            this.txtTradeNo.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtTradeNo.Caption = "交   易   编  号";
            this.txtTradeNo.ColSpan = 1;
            this.txtTradeNo.DenyChars = "";
            this.txtTradeNo.EnableControl = "True";
            this.txtTradeNo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtTradeNo.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtTradeNo.InincludedSQL = "";
            this.txtTradeNo.Location = new System.Drawing.Point(27, 52);
            this.txtTradeNo.Name = "txtTradeNo";
            this.txtTradeNo.QueryValue = "";
            this.txtTradeNo.Size = new System.Drawing.Size(350, 35);
            this.txtTradeNo.TabIndex = 12;
            this.txtTradeNo.TextDataType = "text";
            this.txtTradeNo.TextImeMode = "NoControl";
            this.txtTradeNo.TextMaxLen = "256";
            this.txtTradeNo.ToolTips = "交易编号";
            this.txtTradeNo.Validation = false;
            // 
            // txtWaybillCode
            // 
            this.txtWaybillCode.AllowChars = "";
            this.txtWaybillCode.AllowSpace = false;
            this.txtWaybillCode.AutoCaptionWidth = false;
            this.txtWaybillCode.AutoTitleWidth = "False";
            this.txtWaybillCode.BackText = null;
            this.txtWaybillCode.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtWaybillCode.Caption = "退 货  运  单 号";
            this.txtWaybillCode.ColSpan = 1;
            this.txtWaybillCode.DenyChars = "";
            this.txtWaybillCode.EnableControl = "True";
            this.txtWaybillCode.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtWaybillCode.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtWaybillCode.InincludedSQL = "";
            this.txtWaybillCode.Location = new System.Drawing.Point(27, 93);
            this.txtWaybillCode.Name = "txtWaybillCode";
            this.txtWaybillCode.QueryValue = "";
            this.txtWaybillCode.Size = new System.Drawing.Size(350, 35);
            this.txtWaybillCode.TabIndex = 12;
            this.txtWaybillCode.TextDataType = "text";
            this.txtWaybillCode.TextImeMode = "NoControl";
            this.txtWaybillCode.TextMaxLen = "256";
            this.txtWaybillCode.ToolTips = "退货运单号";
            this.txtWaybillCode.Validation = false;
            // 
            // txtMobileNo
            // 
            this.txtMobileNo.AllowChars = "";
            this.txtMobileNo.AllowSpace = false;
            this.txtMobileNo.AutoCaptionWidth = false;
            this.txtMobileNo.AutoTitleWidth = "False";
            this.txtMobileNo.BackText = null;
            this.txtMobileNo.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(140)))), ((int)(((byte)(166)))), ((int)(((byte)(201)))));
            this.txtMobileNo.Caption = "原单收货人手机号";
            this.txtMobileNo.ColSpan = 1;
            this.txtMobileNo.DenyChars = "";
            this.txtMobileNo.EnableControl = "True";
            this.txtMobileNo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtMobileNo.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(144)))), ((int)(((byte)(0)))));
            this.txtMobileNo.InincludedSQL = "";
            this.txtMobileNo.Location = new System.Drawing.Point(27, 134);
            this.txtMobileNo.Name = "txtMobileNo";
            this.txtMobileNo.QueryValue = "";
            this.txtMobileNo.Size = new System.Drawing.Size(350, 35);
            this.txtMobileNo.TabIndex = 10;
            this.txtMobileNo.TextDataType = "text";
            this.txtMobileNo.TextImeMode = "NoControl";
            this.txtMobileNo.TextMaxLen = "256";
            this.txtMobileNo.ToolTips = "原单收货人手机号";
            this.txtMobileNo.Validation = false;
            // 
            // dateOrder
            // 
            this.dateOrder.Caption = "日期范围        ";
            this.dateOrder.ControlValue = "2014-05-26{##}2014-05-26";
            this.dateOrder.DateFormat = "yyyy-MM-dd";
            this.dateOrder.EnableControl = "True";
            this.dateOrder.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.dateOrder.Location = new System.Drawing.Point(27, 21);
            this.dateOrder.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.dateOrder.Name = "dateOrder";
            this.dateOrder.QueryValue = "2014-05-26{##}2014-05-26";
            this.dateOrder.ReturnValueFormat = "";
            this.dateOrder.Size = new System.Drawing.Size(350, 23);
            this.dateOrder.TabIndex = 8;
            this.dateOrder.TextMaxLen = "";
            this.dateOrder.ToolTips = "日期范围";
            // 
            // btnQuery
            // 
            this.btnQuery.AutoSizeWithBackgroudImage = true;
            this.btnQuery.BackColor = System.Drawing.Color.Transparent;
            this.btnQuery.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.formBtn;
            this.btnQuery.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuery.BorderSize = 1F;
            this.btnQuery.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnQuery.DisabledBackgroundImage = null;
            this.btnQuery.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnQuery.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnQuery.GroupName = "";
            this.btnQuery.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnQuery.HightLightBackgroundImage = null;
            this.btnQuery.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnQuery.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuery.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnQuery.Image = null;
            this.btnQuery.IsHightLight = false;
            this.btnQuery.IsLinearGradientBack = true;
            this.btnQuery.IsRoundCorner = false;
            this.btnQuery.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnQuery.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnQuery.LinearGradientScale = 1F;
            this.btnQuery.Location = new System.Drawing.Point(81, 16);
            this.btnQuery.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnQuery.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnQuery.MouseDownBackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.formBtn_a;
            this.btnQuery.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnQuery.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnQuery.MouseEnterBackgroundImage = null;
            this.btnQuery.Name = "btnQuery";
            this.btnQuery.Size = new System.Drawing.Size(78, 37);
            this.btnQuery.TabIndex = 1;
            this.btnQuery.Text = "查询(&Q)";
            this.btnQuery.TextImagePadding = 0;
            this.btnQuery.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnQuery.TextWrap = true;
            this.btnQuery.Title = "";
            this.btnQuery.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnQuery.ToolTips = "";
            this.btnQuery.VKCode = ((short)(0));
            this.btnQuery.Load += new System.EventHandler(this.btnQuery_Load);
            this.btnQuery.Click += new System.EventHandler(this.btnQuery_Click);
            // 
            // FormECOrderBack
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(415, 479);
            this.Name = "FormECOrderBack";
            this.Text = "线上订单退货";
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridMain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridDetail)).EndInit();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        #region 自定义成员

        /// <summary>
        /// 选中的订单数据
        /// </summary>
        public DataSet OrderSelected
        { 
            get
            {
                // Stays null until btnOK_Click succeeds; it then holds a "Main" table with one
                // header row and a "DTDetail" table with that order's lines.
                return this.orderSelected;
            }
        }

        /// <summary>
        /// 主表数据源
        /// </summary>
        BindingSource mainSource = new BindingSource();

        /// <summary>
        /// 明细表数据源
        /// </summary>
        BindingSource detailSource = new BindingSource();

        public FormECOrderBack()
        {
            // Must run first, because every later step touches the controls it creates.
            InitializeComponent();

            // Sets the default date range to the last seven days.
            InitParams();

            // Adds extra read-only detail columns for the named fchrFree fields; it runs before
            // any data is bound.
            InitRMUserDefine();

            // Widens the form, shows the grid panel and recenters the window horizontally.
            ChangeDisplay();
            this.gridMain.SelectionMode = DataGridViewSelectionMode.FullRowSelect;

            // A double-click acts like pressing the confirm button.
            this.gridMain.CellDoubleClick += new DataGridViewCellEventHandler(gridMain_CellDoubleClick);
            // The digit filter is attached to the inner text box that UTextInfo wraps, since key
            // presses arrive there.
            this.txtMobileNo.TextBox.TextBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
            // The Load handler reads formRetail, so formRetail must be assigned before the form is
            // shown.
            this.Load += new EventHandler(FormPickUpSelf_Load);
            this.gridMain.CellFormatting += new DataGridViewCellFormattingEventHandler(gridMain_CellFormatting);
            // Both grids format numbers by bound field name, so columns added later with other
            // bindings are left as they are.
            this.gridDetail.CellFormatting += new DataGridViewCellFormattingEventHandler(gridDetail_CellFormatting);
        }

        /// <summary>
        /// Renders the detail grid's quantity and amount cells with the system format strings;
        /// other columns and null values keep their default display.
        /// </summary>
        private void gridDetail_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e != null && e.Value != null)
            {
                if(sender is UDataGridView)
                {
                    UDataGridView dgv = (UDataGridView)sender;
                    // Matching on DataPropertyName rather than column Name ties the formatting to
                    // the data field, whichever column shows it.
                    string column = dgv.Columns[e.ColumnIndex].DataPropertyName;                 
                    if(column == "flotQuantity")
                    {
                        // The raw value is turned into a double by Tools.GetDblColumnValue and
                        // then written back as text in the quantity format.
                        e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatQuantity());
                    }

                    else if (column == "flotMoney")
                    {
                        e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatMoney());
                    }
                }
            }
        }

        /// <summary>
        /// Same scheme as the detail handler. flotQuantitySum gets the quantity format, and
        /// flotMoneySum and flotGatheringMoney share the money format.
        /// </summary>
        private void gridMain_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (e != null && e.Value != null)
            {
                if (sender is UDataGridView)
                {
                    UDataGridView dgv = (UDataGridView)sender;
                    string column = dgv.Columns[e.ColumnIndex].DataPropertyName;
                    if (column == "flotQuantitySum")
                    {
                        e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatQuantity());
                    }

                    else if (column == "flotMoneySum" || column == "flotGatheringMoney")
                    {
                        e.Value = Tools.GetDblColumnValue(e.Value).ToString(SysPara.FormatMoney());
                    }
                }
            }
        }

        /// <summary>
        /// 窗体Load事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void FormPickUpSelf_Load(object sender, EventArgs e)
        {
            // Records whether the sale on the retail form already has a VIP member.
            // LoadVipConsumer later either fills in the member or only flags a mismatch, depending
            // on this.
            if (!string.IsNullOrEmpty(formRetail.objMdlDisInfo.VipConsumerID))
            {
                this.isVipExsits = true;
            }
        }

        /// <summary>
        /// Builds a two-statement SQL batch against the local RetailVouch tables for orders with
        /// fbitECOrder = 1 and fintECState = 0. It binds the result to the grids in the same way as
        /// btnQuery_Click and returns the DataSet, which may be null.
        /// </summary>
        private DataSet LoadECOrder(string ecTradeCode, string ecTradeStart, string ecTradeEnd,
            string memberNo, string cusPerson, string mobileNo, string items, string pickupCode)
        {
            StringBuilder strSql = new StringBuilder();
            // The {0} placeholder is filled twice later: with "fchrRetailVouchID" for the detail
            // subquery and with "*" for the header list.
            strSql.Append("SELECT {0} FROM RetailVouch WHERE fbitECOrder = 1 AND fintECState = 0");
            string ecWhere = string.Empty;
            if (!string.IsNullOrEmpty(ecTradeStart))
            {
                // Single quotes are doubled so that a value cannot close the SQL string literal.
                strSql.Append(" AND fdtmECTrade>='" + ecTradeStart.Replace("'", "''") + "'");
            }
            if (!string.IsNullOrEmpty(ecTradeEnd))
            {
                // Appending " 23:59:59" makes the end bound include the whole end day. For an end
                // day D the filter becomes fdtmECTrade <= 'D 23:59:59'.
                strSql.Append(" AND fdtmECTrade<='" + ecTradeEnd.Replace("'", "''") + " 23:59:59'");
            }
            if (!string.IsNullOrEmpty(cusPerson))
            {
                strSql.Append(" AND fchrcusperson='" + cusPerson.Replace("'", "''") + "'");
            }
            if (!string.IsNullOrEmpty(mobileNo))
            {
                strSql.Append(" AND fchrMobileNo='" + mobileNo.Replace("'", "''") + "'");
            }
            if (!string.IsNullOrEmpty(items))
            {
                strSql.Append(" AND EXISTS( SELECT 1 FROM RetailVouchDetail WHERE fchrItemID ='" + items.Replace("'", "''") + "') ");
            }
            if (!string.IsNullOrEmpty(ecTradeCode))
            {
                // The trade code and pickup code are joined with OR, so an order matches if either
                // code matches.
                ecWhere = " fchrECTradeCode='" + ecTradeCode.Replace("'", "''") + "' ";
            }
            if (!string.IsNullOrEmpty(pickupCode))
            {
                if (ecWhere.Length > 0)
                {
                    ecWhere = ecWhere + " OR fchrPickupCode='" + pickupCode.Replace("'", "''") + "' ";
                }
                else
                {
                    ecWhere = ecWhere + " fchrPickupCode='" + pickupCode.Replace("'", "''") + "' ";
                }
            }
            // The parentheses keep the OR inside one condition. With both codes given, the query
            // gains AND ( fchrECTradeCode='A' OR fchrPickupCode='B' ).
            if (ecWhere.Length >0)
            {
                strSql.Append(" AND ("+ecWhere+")");
            }
            if (!string.IsNullOrEmpty(memberNo))
            {
                strSql.Append(" AND fchrMemberNo='" + memberNo.Replace("'", "''") + "'");
            }
            // The header query is embedded as an IN subquery that returns voucher ids, so the
            // detail rows come from exactly the headers that matched. Item columns are aliased to
            // the names btnOK_Click and the detail grid bind to, such as 存货id and 计量单位.
            string detailQuery = string.Format(@"SELECT RetailVouchDetail.*,RetailVouch.fchrECOrderID,Item.fbitIsStoredCard,Item.fbitIsGiftToken,Item.fintBackRule,Item.fbitElecGift,Item.ftinItemModel as 商品模式,Item.fbitBatch as 是否批次管理,Item.fbitValidday as 是否有效期管理,Item.fbitSerialNo as 是否序列号管理,RetailVouchDetail.fchrItemID AS 存货id,RetailVouchDetail.flotPrice AS 零售价,Item.fchrItemName AS 存货名称,Item.fchrUnitName AS 计量单位,Item.fchrItemCode AS 存货编码 FROM RetailVouchDetail INNER JOIN RetailVouch ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID
                                                  INNER JOIN Item ON Item.fchrItemID = RetailVouchDetail.fchrItemID 
                                                  WHERE RetailVouchDetail.fchrRetailVouchID  IN ({0})", string.Format(strSql.ToString(), "fchrRetailVouchID"));
            // The detail query is passed as a format argument for {1}, so any braces in its text
            // are not parsed again. The header statement gets "*" and a newest-first order.
            string sql = string.Format(strSql.ToString() + " ORDER BY fdtmECTrade DESC ;{1}", "*", detailQuery);
            
            // The result replaces the shared ds field that btnOK_Click reads later.
            this.ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql);
            // Both result sets, headers and details, must come back; anything else is treated as
            // "nothing found" and the grids are cleared.
            if (ds == null || ds.Tables.Count != 2)
            {
                this.gridMain.DataSource = null;
                this.gridDetail.DataSource = null;
                RetailMessageBox.ShowExclamation("没有查询到可用的电商退款单！");
            }
            else
            {
                // Gives the tables the names that every later lookup in this form uses.
                ds.Tables[0].TableName = "retailvouch";
                ds.Tables[1].TableName = "retailvouchdetail";

                if (ds.Tables["retailvouch"].Rows.Count == 0)
                {
                    this.gridMain.DataSource = null;
                    this.gridDetail.DataSource = null;
                    RetailMessageBox.ShowInformation("没有查询到可用的电商退款单！");
                }
                else
                {
                    // Adding this relation also adds a unique constraint on the header
                    // fchrECOrderID and a foreign-key constraint on the detail column. Duplicate
                    // header ids, or detail rows without a matching header, make the Add throw.
                    DataRelation orderRelation = new DataRelation("ECOrderRelation", ds.Tables["retailvouch"].Columns["fchrECOrderID"], ds.Tables["retailvouchdetail"].Columns["fchrECOrderID"]);
                    ds.Relations.Add(orderRelation);

                    this.mainSource.DataSource = ds;
                    this.mainSource.DataMember = "retailvouch";

                    // Chaining detailSource to mainSource through the relation name makes the
                    // detail grid show only the lines of the current header row.
                    this.detailSource.DataSource = this.mainSource;
                    this.detailSource.DataMember = "ECOrderRelation";
                    this.gridMain.DataSource = this.mainSource;
                    this.gridDetail.DataSource = this.detailSource;
                }
            }
            return ds;
        }

        /// <summary>
        /// 键盘按键事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Typed keys other than digits and control keys such as Backspace are swallowed.
            // char.IsNumber also accepts non-ASCII numeric characters.
            if (!char.IsNumber(e.KeyChar) && !char.IsControl(e.KeyChar))
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Handles the arrow and Enter keys at form level, so they work whichever control has
        /// focus.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (keyData == Keys.Up)
            {
                // Moving the BindingSource position moves the gridMain selection and, through the
                // relation, the detail grid. Returning true stops the focused control from also
                // handling the key.
                mainSource.MovePrevious();
                return true;
            }
            if (keyData == Keys.Down)
            {
                mainSource.MoveNext();
                return true;
            }
            if(keyData == Keys.Return)
            {
                // Enter runs a query and then falls through to the base handling, so the key is
                // not reported as consumed.
                this.btnQuery.PerformClick();
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        void gridMain_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // Reuses the confirm logic; btnOK_Click works on SelectedRows, not on the clicked
            // cell.
            this.btnOK.PerformClick();
        }

        /// <summary>
        /// 初始化用户自定义列
        /// </summary>
        private void InitRMUHDefine()
        {
            // Two result sets of user-defined fields flagged for the input list: header fields
            // become gridMain columns and body fields become gridDetail columns. Each column binds
            // to fchrDicDbName and uses fchritem as its caption.
            string sql = "select fchrDicDbName,fchritem FROM RMUserDefBase WHERE fbitUsed=1 and fchrClass='单据头' and fbitInputList=1;"
                + "select fchrDicDbName,fchritem FROM RMUserDefBase WHERE fbitUsed=1 and fchrClass='单据体' and fbitInputList=1";
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql);
            string colName = string.Empty;
            DataGridViewTextBoxColumn txtCol = null;
            // Both tables are read whenever the DataSet is non-null, so the batch must return two
            // result sets.
            if (ds != null)
            {
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    txtCol = new DataGridViewTextBoxColumn();
                    colName = Tools.GetStringColumnValue(dr["fchrDicDbName"]);
                    txtCol.DataPropertyName = colName;
                    txtCol.HeaderText = Tools.GetStringColumnValue(dr["fchritem"]);
                    txtCol.Name = colName;
                    txtCol.ReadOnly = true;
                    this.gridMain.Columns.Add(txtCol);
                }
                foreach (DataRow dr in ds.Tables[1].Rows)
                {
                    txtCol = new DataGridViewTextBoxColumn();
                    colName = Tools.GetStringColumnValue(dr["fchrDicDbName"]);
                    txtCol.DataPropertyName = colName;
                    txtCol.HeaderText = Tools.GetStringColumnValue(dr["fchritem"]);
                    txtCol.Name = colName;
                    txtCol.ReadOnly = true;
                    this.gridDetail.Columns.Add(txtCol);
                }
            }
        }

        /// <summary>
        /// 初始化用户自定义列
        /// </summary>
        private void InitRMUserDefine()
        {
            string sql = string.Empty;
            object scale = null;
            // Checks fields fchrFree1 through fchrFree10, one database round trip each.
            for (int i = 1; i < 11; i++)
            {
                string freeName = "fchrFree" + i;
                sql = "select distinct fchrItemName as Display, fchrItemName as [Value] from UserDefine where fchrFieldName='" + freeName + "'";
                // ExecuteScalar returns only the first row's first column, so each field gets at
                // most one caption even if several distinct names exist.
                scale = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);
                if (scale != null && scale != DBNull.Value)
                {
                    string caption = Tools.GetStringColumnValue(scale);
                    // A column is added only when a caption exists; it binds to the detail field
                    // of the same fchrFree name.
                    if (!string.IsNullOrEmpty(caption))
                    {
                        DataGridViewTextBoxColumn txtCol = new DataGridViewTextBoxColumn();
                        txtCol.DataPropertyName = freeName;
                        txtCol.HeaderText = caption;
                        txtCol.Name = freeName;
                        txtCol.ReadOnly = true;
                        this.gridDetail.Columns.Add(txtCol);
                    }
                }
            }
        }

        /// <summary>
        /// 初始化参数
        /// </summary>
        private void InitParams()
        {
            // Builds the "start{##}end" range from seven days ago through today in yyyy-MM-dd
            // form. For today T this gives T-7{##}T.
            this.dateOrder.ControlValue = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd") + "{##}" + DateTime.Now.ToString("yyyy-MM-dd");
        }

        /// <summary>
        /// Owning retail form; Load and LoadVipConsumer read and write its discount info and
        /// voucher model, so it must be non-null.
        /// </summary>
        public FormRetail formRetail;

        /// <summary>
        /// Backing field for OrderSelected.
        /// </summary>
        private DataSet orderSelected = null;
        /// <summary>
        /// Last query result, shared between the query path and btnOK_Click, with tables named
        /// "retailvouch" and "retailvouchdetail".
        /// </summary>
        DataSet ds = null;

        /// <summary>
        /// Set in Load when the sale already has a VIP member, and read by LoadVipConsumer.
        /// </summary>
        private bool isVipExsits = false;

        /// <summary>
        /// Copies the selected order out of ds into OrderSelected, checks that every item exists
        /// locally and refreshes item attributes. Each failed check shows a message and returns,
        /// which leaves the dialog open.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            if (this.splitContainer1.Panel2Collapsed)
            {
                RetailMessageBox.ShowInformation("请先查询订单！");
                return;
            }
            if (this.gridMain.SelectedRows.Count == 0)
            {
                RetailMessageBox.ShowInformation("请先选择订单！");
                return;
            }

            DataGridViewRow dgvRow = this.gridMain.SelectedRows[0];
            DataRow[] drs = null;
            int index = 0;

            string preOrderFilter = string.Empty;
            // The filter uses the hidden order-id cell, which works on both tables because the
            // detail rows also carry fchrECOrderID.
            preOrderFilter = "fchrECOrderID='" + dgvRow.Cells["fchrECOrderID"].Value + "'";
            drs = ds.Tables["retailvouch"].Select(preOrderFilter);
            // The header's row index is kept so the full row can be copied below; drs[0] assumes
            // that the selected id still exists in ds.
            index = ds.Tables["retailvouch"].Rows.IndexOf(drs[0]);
            DataRow[] drsDetail = ds.Tables["retailvouchdetail"].Select(preOrderFilter);
            if (drsDetail == null || drsDetail.Length == 0)
            {
                RetailMessageBox.ShowExclamation("数据不合法，订单缺少明细数据！");
                return;
            }


            string wechatID = Tools.GetStringColumnValue(ds.Tables["retailvouch"].Rows[index]["fintWechatID"]);
            string mobilePhone = Tools.GetStringColumnValue(ds.Tables["retailvouch"].Rows[index]["fchrMobileNo"]);
            string billDate = Tools.GetStringColumnValue(ds.Tables["retailvouch"].Rows[index]["fdtmECTrade"]);
            // The member lookup runs only for orders with a fintWechatID value. A false return,
            // meaning no local member and no online connection, stops the confirmation.
            if (!string.IsNullOrEmpty(wechatID))
            {
                if(!LoadVipConsumer(wechatID,mobilePhone,billDate))
                {
                    return;
                }
            }
            this.orderSelected = new DataSet();
            // Clone copies only the schema. Rows added through ItemArray are independent copies,
            // so the returned tables are detached from ds and the grids.
            DataTable dtMain = ds.Tables["retailvouch"].Clone();
            dtMain.TableName = "Main";
            dtMain.Rows.Add(ds.Tables["retailvouch"].Rows[index].ItemArray);

            DataTable dtDetail = ds.Tables["retailvouchdetail"].Clone();
            dtDetail.TableName = "DTDetail";

            // Collects each distinct item id while copying the detail rows, so an item that
            // appears on several lines is looked up once.
            IList<string> itemID = new List<string>();
            StringBuilder condition = new StringBuilder();
            string str = string.Empty;
            foreach (DataRow item in drsDetail)
            {
                str = Tools.GetStringColumnValue(item["存货id"]);
                if (!itemID.Contains(str))
                {
                    itemID.Add(str);
                }
                dtDetail.Rows.Add(item.ItemArray);
            }
            // Builds a quoted, comma-separated list for the IN clause. Ids A, B, A produce
            // 'A','B'.
            for (int i = 0; i < itemID.Count; i++)
            {
                if (i == 0)
                {
                    condition.Append("'" + itemID[i].Replace("'", "''") + "'");
                }
                else
                {
                    condition.Append(",'" + itemID[i].Replace("'", "''") + "'");
                }
            }
            // Reads current item attributes from the local Item table, aliased to the same column
            // names as the detail rows.
            str = @"select fchrUnitID,fchrUnitName as 计量单位,fintBackRule,fbitElecGift,fbitBatch as 是否批次管理,fbitValidday as 是否有效期管理,fbitSerialNo as 是否序列号管理,fchrItemID,ftinItemModel as 商品模式,fbitIsGiftToken,fbitIsStoredCard from item with(nolock) where fchrItemID in (" + condition + ")";
            DataTable dtItem = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str);
            //添加“计量单位”、“是否批次管理”、“是否有效期管理”、“是否序列号管理”、“商品模式”列
            if (dtItem != null && dtItem.Rows.Count > 0)
            {
                // Adds any Item column the detail table lacks, with the same data type, so the
                // per-row assignments below always have a target column.
                foreach (DataColumn dc in dtItem.Columns)
                {
                    if (!dtDetail.Columns.Contains(dc.ColumnName))
                    {
                        dtDetail.Columns.Add(dc.ColumnName, dc.DataType);
                    }
                }
            }
            // Because the ids are distinct, fewer Item rows than ids means at least one item is
            // not stocked here. LoadVipConsumer has already run by this point, so anything it
            // wrote to formRetail stays in place.
            if (dtItem.Rows.Count != itemID.Count)
            {
                RetailMessageBox.ShowExclamation("电商订单中存在本店没有的商品，无法完成该单的提货！");
                return;
            }
            Guid itemGuid;
            DataRow[] drsItem;
            for (int i = 0; i < dtDetail.Rows.Count; i++)
            {
                // Converting to a Guid and formatting with "D" gives the id a single hyphenated
                // form before filtering dtItem. A value that is not a GUID throws here.
                itemGuid = new Guid(Tools.GetStringColumnValue(dtDetail.Rows[i]["存货id"]));
                drsItem = dtItem.Select("fchrItemID='" + itemGuid.ToString("D") + "'");
                if (drsItem != null && drsItem.Length > 0)
                {
                    // Local item settings such as serial, expiry and batch management, item model
                    // and unit replace whatever values came with the order line.
                    dtDetail.Rows[i]["是否序列号管理"] = drsItem[0]["是否序列号管理"];
                    dtDetail.Rows[i]["是否有效期管理"] = drsItem[0]["是否有效期管理"];
                    dtDetail.Rows[i]["是否批次管理"] = drsItem[0]["是否批次管理"];
                    dtDetail.Rows[i]["商品模式"] = drsItem[0]["商品模式"];
                    dtDetail.Rows[i]["fbitIsGiftToken"] = Tools.GetBoolColumnValue(drsItem[0]["fbitIsGiftToken"]);
                    dtDetail.Rows[i]["fbitIsStoredCard"] = Tools.GetBoolColumnValue(drsItem[0]["fbitIsStoredCard"]);
                    dtDetail.Rows[i]["计量单位"] = Tools.GetStringColumnValue(drsItem[0]["计量单位"]);
                    dtDetail.Rows[i]["fchrUnitID"] = Tools.GetStringColumnValue(drsItem[0]["fchrUnitID"]);
                    dtDetail.Rows[i]["fintBackRule"] = drsItem[0]["fintBackRule"];
                }
            }
            // The header totals are recomputed from the copied lines. Lines of 30 and 12.5 give
            // 42.5 for both the gathering money and the money sum.
            double fmon = 0;
            for (int i = 0; i < dtDetail.Rows.Count; i++)
            {
                fmon += Tools.GetDblColumnValue(dtDetail.Rows[i]["flotMoney"]);
            }
            dtMain.Rows[0]["flotGatheringMoney"] = fmon;
            dtMain.Rows[0]["flotMoneySum"] = fmon;
            this.orderSelected.Tables.Add(dtMain);
            this.orderSelected.Tables.Add(dtDetail);
            // The caller reads OrderSelected only after an OK result.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Switches the dialog to its wide two-panel layout. The buttons are placed 87 pixels
        /// apart, and the window is centered horizontally on the primary screen's working area
        /// while keeping its current top position.
        /// </summary>
        private void ChangeDisplay()
        {
            this.Size = new System.Drawing.Size(858, 401);
            this.btnQuery.Location = new System.Drawing.Point(303, 16);
            this.btnOK.Location = new System.Drawing.Point(390, 16);
            this.btnCancel.Location = new System.Drawing.Point(477, 16);
            this.splitContainer1.Panel2Collapsed = false;
            this.splitContainer1.SplitterDistance = 382;
            // With a working area 1920 wide and the new width 858, the left edge becomes (1920 -
            // 858) / 2 = 531.
            base.Location = new System.Drawing.Point((Screen.PrimaryScreen.WorkingArea.Width - base.Width) / 2, base.Location.Y);
        }

        /// <summary>
        /// Downloads returned orders from the online service with the current filters and binds
        /// them to the master-detail grids, newest first.
        /// </summary>
        private void btnQuery_Click(object sender, EventArgs e)
        {
            // RemoveEmptyEntries drops empty halves, so both dates must be present; otherwise
            // dateRange[1] throws.
            string[] dateRange = this.dateOrder.ControlValue.Split(new string[] { "{##}" }, StringSplitOptions.RemoveEmptyEntries);

            O2OOrderQueryParams q = new O2OOrderQueryParams();
            // DownloadBack selects the return-order download on the service helper.
            q.queryEnum = O2OOrderOperEnum.DownloadBack;
            q.startDate = dateRange[0];
            q.endDate = dateRange[1];
            q.mobileNo = txtMobileNo.Text.Trim();
            q.tradeCode = txtTradeNo.Text.Trim();
            q.backWaybillCode = txtWaybillCode.Text.Trim();

            string msg = string.Empty;
            // ds is replaced even when the download fails, and msg receives the service's error
            // text, if any.
            ds = O2OOnlineHelper.DownLoadECOrders(q,ref msg );
            if (ds == null || ds.Tables.Count != 2)
            {
                // Without text from the service, the generic "nothing found" message is shown.
                if (string.IsNullOrEmpty(msg))
                {
                    msg = "没有查询到可用的电商退款单！";
                }
                this.gridMain.DataSource = null;
                this.gridDetail.DataSource = null;
                RetailMessageBox.ShowExclamation(msg);
                return;
            }
            else if (ds.Tables["retailvouch"].Rows.Count == 0)
            {
                // An empty header table clears both grids, so nothing from the previous result
                // stays selectable.
                this.gridMain.DataSource = null;
                this.gridDetail.DataSource = null;
                RetailMessageBox.ShowInformation("没有查询到可用的电商退款单！");
                return;
            }
            // Same relation and constraints as in LoadECOrder; the downloaded header ids must be
            // unique and every detail row must have a matching header.
            DataRelation orderRelation = new DataRelation("ECOrderRelation", ds.Tables["retailvouch"].Columns["fchrECOrderID"], ds.Tables["retailvouchdetail"].Columns["fchrECOrderID"]);
            ds.Relations.Add(orderRelation);

            this.mainSource.DataSource = ds;
            this.mainSource.DataMember = "retailvouch";

            // The detail grid follows the current header through the relation name.
            this.detailSource.DataSource = this.mainSource;
            this.detailSource.DataMember = "ECOrderRelation";
            this.gridMain.DataSource = this.mainSource;
            this.gridDetail.DataSource = this.detailSource;
            // Sorts by the trade-time column through the bound data, so the current row and the
            // detail grid stay linked after sorting.
            this.gridMain.Sort(this.gridMain.Columns["colECTradeTime"],System.ComponentModel.ListSortDirection.Descending);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // For a modal dialog, setting DialogResult closes it. Because btnCancel is the
            // CancelButton, Esc has the same effect.
            this.DialogResult = DialogResult.Cancel;
        }

        /// <summary>
        /// Finds the member for fintWechatID, first in the local VipConsumer table and otherwise
        /// online, and applies a valid member to formRetail. It returns false only when there is no
        /// local row and no online connection. Disabled, expired or stopped members are skipped
        /// without changes, and the result is still true.
        /// </summary>
        private bool LoadVipConsumer(string wechatMemberID, string mobilePhone, string billDate)
        {

            #region 如果是本地数据的时候

            // Reads the member with card class and card type. flotPointBalance adds six point
            // totals, with NULL counted as 0. fbitOneStore compares the member's store with the
            // local store id, and a NULL store is replaced by a fixed GUID first, so it is
            // reported as a different store.
            string VipConsumerSql = string.Format(@" DECLARE @StoreID AS UNIQUEIDENTIFIER
	                                   SELECT @StoreID = fchrStoreDefineID FROM StoreDefine WITH(NOLOCK)
                                       SELECT dbo.VIPCardClass.fchrVIPCardClassName, dbo.VipConsumer.fchrvipconsumerid, dbo.VipConsumer.fchrVIPCardClassID,
		                                  dbo.VipConsumer.fnarconsumername, dbo.VipConsumer.fnarsex, dbo.VipConsumer.fdtmbirthday, dbo.VipConsumer.fnarcertificatetype,
		                                  dbo.VipConsumer.fnarcertificatecode, dbo.VipConsumer.fnarphone, dbo.VipConsumer.fnarmobilephone, dbo.VipConsumer.fnaremail,
		                                  dbo.VipConsumer.fnaraddress, dbo.VipConsumer.fnarpostalcode, dbo.VipConsumer.fbitExport, dbo.VipConsumer.fbitProvide,
		                                  dbo.VipConsumer.fdtmDate, dbo.VipConsumer.fdtmApplyTime, dbo.VipConsumer.fchrEmployee, dbo.VipConsumer.fchrStoreid,
		                                  dbo.VipConsumer.fchrVIPCusDefine1, dbo.VipConsumer.fchrVIPCusDefine2, dbo.VipConsumer.fchrVIPCusDefine3, dbo.VipConsumer.fchrVIPCusDefine4,
		                                  dbo.VipConsumer.fchrVIPCusDefine5, dbo.VipConsumer.fchrVIPCusDefine6, dbo.VipConsumer.fchrVIPCusDefine7, dbo.VipConsumer.fchrVIPCusDefine8,
		                                  dbo.VipConsumer.fchrVIPCusDefine9, dbo.VipConsumer.fchrVIPCusDefine10, dbo.VipConsumer.fchrVIPCusDefine11,
		                                  dbo.VipConsumer.fchrVIPCusDefine12, dbo.VipConsumer.fchrVIPCusDefine13, dbo.VipConsumer.fchrVIPCusDefine14,
		                                  dbo.VipConsumer.fchrVIPCusDefine15, dbo.VipConsumer.fchrVIPCusDefine16, dbo.VipConsumer.fchrVIPCusDefine17,
		                                  dbo.VipConsumer.fchrVIPCusDefine18, dbo.VipConsumer.fchrVIPCusDefine19, dbo.VipConsumer.fchrVIPCusDefine20,
		                                  dbo.VipConsumer.fchrVIPCusDefine21, dbo.VipConsumer.fchrVIPCusDefine22, dbo.VipConsumer.fchrVIPCusDefine23,
		                                  dbo.VipConsumer.fchrVIPCusDefine24, dbo.VipConsumer.fchrVIPCusDefine25, dbo.VipConsumer.fchrVIPCusDefine26, 
                                          dbo.VipConsumer.fchrVIPCusDefine27, dbo.VipConsumer.fchrVIPCusDefine28, dbo.VipConsumer.fchrVIPCusDefine29,
		                                  dbo.VipConsumer.fchrVIPCusDefine30, dbo.VipConsumer.fchrVIPCusDefine31, dbo.VipConsumer.fchrVIPCusDefine32,
		                                  dbo.VipConsumer.fchrVIPCusDefine33, dbo.VipConsumer.fchrVIPCusDefine34, dbo.VipConsumer.fchrVIPCusDefine35,
		                                  dbo.VipConsumer.fchrVIPCusDefine36, dbo.VipConsumer.fchrVIPCusDefine37, dbo.VipConsumer.fchrVIPCusDefine38,
		                                  dbo.VipConsumer.fchrVIPCusDefine39, dbo.VipConsumer.fchrVIPCusDefine40, dbo.VipConsumer.fchrVIPCusDefine41,
		                                  dbo.VipConsumer.fchrVIPCusDefine42, dbo.VipConsumer.fchrVIPCusDefine43, dbo.VipConsumer.fchrVIPCusDefine44, 
                                          dbo.VipConsumer.fchrVIPCusDefine45, dbo.VipConsumer.fchrVIPCusDefine46, dbo.VipConsumer.fchrVIPCusDefine47,
		                                  dbo.VipConsumer.fchrVIPCusDefine48, dbo.VipConsumer.fchrVIPCusDefine49, dbo.VipConsumer.fchrVIPCusDefine50,
		                                  dbo.VipConsumer.fchrVIPCusDefine51, dbo.VipConsumer.fchrVIPCusDefine52, dbo.VipConsumer.fchrVIPCusDefine53,
		                                  dbo.VipConsumer.fchrVIPCusDefine54, dbo.VipConsumer.fchrVIPCusDefine55, dbo.VipConsumer.fchrVIPCusDefine56,
		                                  dbo.VipConsumer.fchrVIPCusDefine57, dbo.VipConsumer.fchrVIPCusDefine58, dbo.VipConsumer.fchrVIPCusDefine59, 
                                          dbo.VipConsumer.fchrVIPCusDefine60,
                                          dbo.VipConsumer.fchrvipcards AS fchrVipCode,
		                                 (IsNull(fintMinusTotal,0) +IsNull(VipConsumer.fintReturnTotal,0)+IsNull(flotInitialTotal,0)+IsNull(VipConsumer.fintTotal,0)+IsNull(fintInitTotal,0))+IsNull(fintPointPayTotal,0) as flotPointBalance,
                                          dbo.VIPCardClass.fchrVIPCardTypeID,
		                                  dbo.vipcardtype.fdecvipdiscountrate, dbo.vipcardtype.fnarcardtypename,
                                          dbo.VipConsumer.fdtmEnd,dbo.VipConsumer.fdtmStop,dbo.VipConsumer.fbitNoUsed,dbo.VIPCardClass.fintCard,
                                          CASE WHEN ISNULL(fchrStoreID,'FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF') != @StoreID THEN '否' ELSE '是' END AS fbitOneStore,dbo.VipConsumer.fchrvipcards,
                                          dbo.VipConsumer.fintBirthdayYear,dbo.VipConsumer.fintBirthdayMonth,dbo.VipConsumer.fintBirthdayDay,dbo.VIPCardClass.fchrVIPPointPayRuleID,dbo.VIPCardClass.fchrAddPointRuleID,
                                          dbo.VipConsumer.fchrOpenID,dbo.VipConsumer.fintWechatID 
		                        FROM  dbo.VipConsumer 
                                          LEFT JOIN dbo.VIPCardClass ON dbo.VipConsumer.fchrVIPCardClassID = dbo.VIPCardClass.fchrVIPCardClassID 
                                          LEFT JOIN dbo.vipcardtype ON dbo.VIPCardClass.fchrVIPCardTypeID = dbo.vipcardtype.fchrVipCardTypeID
                                   WHERE  dbo.VipConsumer.fintWechatID='{0}' ", wechatMemberID.Replace("'", "''"));

            DataTable dtVipInfo = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, VipConsumerSql);

            if (dtVipInfo != null && dtVipInfo.Rows.Count > 0)
            {
                // These shared settings are reset as soon as a local row is found, even if the
                // member is skipped by the checks below.
                VipOperate.VipOnLine = false;
                VipOperate.dsVipInfo = new DataSet();

                // A member marked as not used is skipped.
                bool nouse = Tools.GetBoolColumnValue(dtVipInfo.Rows[0]["fbitNoUsed"]);
                DateTime endDate = DateTime.MaxValue;
                if (nouse)
                {
                    return true;
                }
                // If fdtmEnd cannot be parsed, TryParse leaves endDate at DateTime.MinValue, which
                // is before any bill date, so the member is skipped. An end on day D with a bill
                // on day D+2 is also skipped.
                if (Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fdtmEnd"]).Length > 0)
                {
                    DateTime.TryParse(Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fdtmEnd"]), out endDate);
                    // DateTime.Parse throws if the order's fdtmECTrade text cannot be parsed.
                    if (endDate.Date < DateTime.Parse(billDate).Date)
                    {
                        return true;
                    }
                }
                // endDate is reused for the stop date. A stop date on or after the bill date, or
                // an unparsable stop date, skips the member only in the first case, because an
                // unparsable value becomes MinValue and passes this check.
                if (Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fdtmStop"]).Length > 0)
                {

                    DateTime.TryParse(Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fdtmStop"]), out endDate);
                    if (endDate.Date >= DateTime.Parse(billDate).Date)
                    {
                        return true;
                    }
                }
                // With no member on the sale yet, the member's card, ids, birthday, point balance
                // and mobile number are written into the VIP discount node and the retail voucher
                // model.
                if (!this.isVipExsits)
                {
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "True");
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrVipCode"]));
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrVipConsumerID"]));
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrVipCardClassID"]));
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthYear", Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fintBirthdayYear"]));
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthMonth", Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fintBirthdayMonth"]));
                    this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthDay", Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fintBirthdayDay"]));

                    this.formRetail.objMdlDisInfo.VipPoint = Tools.GetDblColumnValue(dtVipInfo.Rows[0]["flotPointBalance"]);
                    this.formRetail.objMdlDisInfo.VipConsumerID = Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrVipConsumerID"]);
                    this.formRetail.objMdlDisInfo.VIPCardClassID = Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrVipCardClassID"]);
                    this.formRetail.objMdlDisInfo.VIPMobilePhone = Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fnarmobilephone"]);
                    this.formRetail.ModelRetailVouch.VIPMobilePhone = this.formRetail.objMdlDisInfo.VIPMobilePhone;
                    this.formRetail.ModelRetailVouch.WechatID = Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fintWechatID"]);
                    this.formRetail.ModelRetailVouch.OpenID = Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrOpenID"]);
                }
                else
                {
                    // Ids are compared case-insensitively. A different member already on the sale
                    // only turns off VIP point computation, and the same member changes nothing.
                    if (string.Compare(this.formRetail.objMdlDisInfo.VipConsumerID, Tools.GetStringColumnValue(dtVipInfo.Rows[0]["fchrVipConsumerID"]), true) != 0)
                    {
                        formRetail.ItemData.NoNeedToComputeVipPoint = true;
                    }
                }

            }
            #endregion
            else
            {
                // Without a local row the online service is needed; a lost connection shows the
                // agent's message and aborts the confirmation.
                if (!VIPOnlineOperater.IsConnecttion())
                {
                    RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                    return false;
                }

                #region 线上查找vip
                string msg = string.Empty;
                DataSet vipData = new DataSet();
                // Looks the member up by mobile number and wechat id. A -1 result is logged and
                // the order continues without member data.
                int rtn = VIPOnlineOperater.QueryVIPConsumer(mobilePhone, wechatMemberID, "", "", "", "", ref msg, ref vipData);
                if (rtn == -1)
                {
                    Logger.WriteLine("LoadVipConsumer 在线查找会员失败：" + msg);
                    return true;
                }

                // Member data is applied only when exactly one row comes back; zero or several
                // rows leave everything unchanged.
                if (vipData.Tables[0].Rows.Count == 1)
                {
                    bool nouse = Tools.GetBoolColumnValue(vipData.Tables[0].Rows[0]["fbitNoUsed"]);
                    DateTime endDate = DateTime.MaxValue;
                    if (nouse)
                    {
                        return true;
                    }
                    if (Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                    {
                        DateTime.TryParse(Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fdtmEnd"]), out endDate);
                        if (endDate.Date < DateTime.Parse(billDate).Date)
                        {
                            return true;
                        }
                    }
                    if (Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                    {

                        DateTime.TryParse(Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fdtmStop"]), out endDate);
                        if (endDate.Date >= DateTime.Parse(billDate).Date)
                        {
                            return true;
                        }
                    }
                    if (!this.isVipExsits)
                    {
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "True");
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrVipCode"]));
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrVipConsumerID"]));
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrVipCardClassID"]));
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthYear", Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fintBirthdayYear"]));
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthMonth", Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fintBirthdayMonth"]));
                        this.formRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthDay", Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fintBirthdayDay"]));

                        this.formRetail.objMdlDisInfo.VipPoint = Tools.GetDblColumnValue(vipData.Tables[0].Rows[0]["flotPointBalance"]);
                        this.formRetail.objMdlDisInfo.VipConsumerID = Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrVipConsumerID"]);
                        this.formRetail.objMdlDisInfo.VIPCardClassID = Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrVipCardClassID"]);
                        this.formRetail.objMdlDisInfo.VIPMobilePhone = Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fnarmobilephone"]);
                        this.formRetail.ModelRetailVouch.VIPMobilePhone = this.formRetail.objMdlDisInfo.VIPMobilePhone;
                        this.formRetail.ModelRetailVouch.WechatID = Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fintWechatID"]);
                        this.formRetail.ModelRetailVouch.OpenID = Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrOpenID"]);
                        // Only the online path keeps a copy of the member table in
                        // VipOperate.dsVipInfo and marks the member as online.
                        VipOperate.dsVipInfo.Tables.Clear();
                        VipOperate.dsVipInfo.Tables.Add(vipData.Tables[0].Copy());
                        VipOperate.VipOnLine = true;
                    }
                    else
                    {
                        if (string.Compare(this.formRetail.objMdlDisInfo.VipConsumerID, Tools.GetStringColumnValue(vipData.Tables[0].Rows[0]["fchrVipConsumerID"]), true) != 0)
                        {
                            formRetail.ItemData.NoNeedToComputeVipPoint = true;
                        }
                    }

                }
                #endregion
            }

            return true;

        }
        #endregion

        private void btnQuery_Load(object sender, EventArgs e)
        {

        }
    }
}

/*
 * Creates and lays out the card recharge form's controls and grid columns, and hooks up their
 * event handlers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class frmDeposit : Form
    {
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle5 = new System.Windows.Forms.DataGridViewCellStyle();
            this.lblLine = new System.Windows.Forms.Label();
            this.palSubShow = new System.Windows.Forms.Panel();
            this.tablePanelShow = new System.Windows.Forms.TableLayoutPanel();
            this.labRealMoneyValue = new System.Windows.Forms.Label();
            this.labRealMoneyText = new System.Windows.Forms.Label();
            this.labEffectMoneyValue = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.label4 = new System.Windows.Forms.Label();
            this.lblBalanceSum = new System.Windows.Forms.Label();
            this.lblRechargeAmount = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.lblBeforBalanceMoney = new System.Windows.Forms.Label();
            this.lab_cartnumber = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.labOwnMoneyText = new System.Windows.Forms.Label();
            this.dgDetail = new System.Windows.Forms.DataGridView();
            this.myStatus = new System.Windows.Forms.StatusStrip();
            this.staSquad = new System.Windows.Forms.ToolStripStatusLabel();
            this.staOpertor = new System.Windows.Forms.ToolStripStatusLabel();
            this.staStoreType = new System.Windows.Forms.ToolStripStatusLabel();
            this.staNetwork = new System.Windows.Forms.ToolStripStatusLabel();
            this.btnClose = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.chk_IsSell = new System.Windows.Forms.CheckBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.btnLargess = new System.Windows.Forms.Button();
            this.label6 = new System.Windows.Forms.Label();
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnPromo = new System.Windows.Forms.Button();
            this.btnAdd = new System.Windows.Forms.Button();
            this.btnDelete = new System.Windows.Forms.Button();
            this.label7 = new System.Windows.Forms.Label();
            this.txtComment = new UFIDA.Retail.Components.ExTextBox();
            this.txt_cardcode = new UFIDA.Retail.Components.ExTextBox();
            this.txtSettlementAmount = new UFIDA.Retail.Components.ExNumbericText();
            this.txtRechargeAmount = new UFIDA.Retail.Components.ExNumbericText();
            this.txtBalance = new UFIDA.Retail.Components.ExNumbericText();
            this.refPos = new UFIDA.Retail.Components.RefControl();
            this.refEmployee = new UFIDA.Retail.Components.RefControl();
            this.txtVip = new UFIDA.Retail.Components.ExTextBox();
            this.txtGivePoint = new UFIDA.Retail.Components.ExNumbericText();
            this.itemID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.storedCardCode = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.rechargeMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.beforeBalanceMoney = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.settlementAmount = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.setGivePoint = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.employeeID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.employee = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.isSell = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.positionID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.position = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.tablePanelShow.SuspendLayout();
            this.panel1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgDetail)).BeginInit();
            this.myStatus.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(15, 189);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(760, 2);
            this.lblLine.TabIndex = 18;
            // 
            // palSubShow
            // 
            this.palSubShow.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.palSubShow.Location = new System.Drawing.Point(0, 0);
            this.palSubShow.Name = "palSubShow";
            this.palSubShow.Size = new System.Drawing.Size(200, 100);
            this.palSubShow.TabIndex = 0;
            // 
            // tablePanelShow
            // 
            this.tablePanelShow.BackColor = System.Drawing.SystemColors.ControlText;
            this.tablePanelShow.ColumnCount = 5;
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
            this.tablePanelShow.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tablePanelShow.Controls.Add(this.labRealMoneyValue, 1, 1);
            this.tablePanelShow.Controls.Add(this.labRealMoneyText, 0, 1);
            this.tablePanelShow.Location = new System.Drawing.Point(0, 0);
            this.tablePanelShow.Name = "tablePanelShow";
            this.tablePanelShow.RowCount = 2;
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tablePanelShow.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tablePanelShow.Size = new System.Drawing.Size(200, 100);
            this.tablePanelShow.TabIndex = 0;
            // 
            // labRealMoneyValue
            // 
            this.labRealMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyValue.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labRealMoneyValue.Location = new System.Drawing.Point(153, 20);
            this.labRealMoneyValue.Name = "labRealMoneyValue";
            this.labRealMoneyValue.Size = new System.Drawing.Size(1, 80);
            this.labRealMoneyValue.TabIndex = 6;
            this.labRealMoneyValue.Text = "0.00";
            this.labRealMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // labRealMoneyText
            // 
            this.labRealMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labRealMoneyText.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.labRealMoneyText.Location = new System.Drawing.Point(3, 20);
            this.labRealMoneyText.Name = "labRealMoneyText";
            this.labRealMoneyText.Size = new System.Drawing.Size(144, 80);
            this.labRealMoneyText.TabIndex = 5;
            this.labRealMoneyText.Text = "实收金额：";
            this.labRealMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labEffectMoneyValue
            // 
            this.labEffectMoneyValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labEffectMoneyValue.Font = new System.Drawing.Font("Times New Roman", 30F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labEffectMoneyValue.Location = new System.Drawing.Point(542, 0);
            this.labEffectMoneyValue.Name = "labEffectMoneyValue";
            this.labEffectMoneyValue.Size = new System.Drawing.Size(219, 91);
            this.labEffectMoneyValue.TabIndex = 4;
            this.labEffectMoneyValue.Text = "0.00";
            this.labEffectMoneyValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.tableLayoutPanel1);
            this.panel1.Controls.Add(this.dgDetail);
            this.panel1.Location = new System.Drawing.Point(15, 196);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(760, 280);
            this.panel1.TabIndex = 28;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.BackColor = System.Drawing.SystemColors.ControlText;
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 381F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.label4, 0, 3);
            this.tableLayoutPanel1.Controls.Add(this.lblBalanceSum, 0, 3);
            this.tableLayoutPanel1.Controls.Add(this.lblRechargeAmount, 1, 2);
            this.tableLayoutPanel1.Controls.Add(this.label2, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.lblBeforBalanceMoney, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.lab_cartnumber, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.label3, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.labOwnMoneyText, 0, 1);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.tableLayoutPanel1.ForeColor = System.Drawing.Color.Lime;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 120);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 3;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(760, 160);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // label4
            // 
            this.label4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label4.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.label4.Location = new System.Drawing.Point(3, 120);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(375, 40);
            this.label4.TabIndex = 10;
            this.label4.Text = "余      额：";
            this.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblBalanceSum
            // 
            this.lblBalanceSum.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblBalanceSum.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblBalanceSum.Location = new System.Drawing.Point(384, 120);
            this.lblBalanceSum.Name = "lblBalanceSum";
            this.lblBalanceSum.Size = new System.Drawing.Size(373, 40);
            this.lblBalanceSum.TabIndex = 9;
            this.lblBalanceSum.Text = "0.00";
            this.lblBalanceSum.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblRechargeAmount
            // 
            this.lblRechargeAmount.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblRechargeAmount.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblRechargeAmount.Location = new System.Drawing.Point(384, 80);
            this.lblRechargeAmount.Name = "lblRechargeAmount";
            this.lblRechargeAmount.Size = new System.Drawing.Size(373, 40);
            this.lblRechargeAmount.TabIndex = 6;
            this.lblRechargeAmount.Text = "0.00";
            this.lblRechargeAmount.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label2
            // 
            this.label2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label2.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.label2.Location = new System.Drawing.Point(3, 80);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(375, 40);
            this.label2.TabIndex = 5;
            this.label2.Text = "充 值 金额：";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblBeforBalanceMoney
            // 
            this.lblBeforBalanceMoney.AutoEllipsis = true;
            this.lblBeforBalanceMoney.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblBeforBalanceMoney.Font = new System.Drawing.Font("Times New Roman", 24F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblBeforBalanceMoney.Location = new System.Drawing.Point(384, 40);
            this.lblBeforBalanceMoney.Name = "lblBeforBalanceMoney";
            this.lblBeforBalanceMoney.Size = new System.Drawing.Size(373, 40);
            this.lblBeforBalanceMoney.TabIndex = 1;
            this.lblBeforBalanceMoney.Text = "0.00";
            this.lblBeforBalanceMoney.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lab_cartnumber
            // 
            this.lab_cartnumber.AutoSize = true;
            this.lab_cartnumber.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lab_cartnumber.Font = new System.Drawing.Font("Times New Roman", 20F, System.Drawing.FontStyle.Bold);
            this.lab_cartnumber.Location = new System.Drawing.Point(384, 0);
            this.lab_cartnumber.Name = "lab_cartnumber";
            this.lab_cartnumber.Size = new System.Drawing.Size(373, 40);
            this.lab_cartnumber.TabIndex = 8;
            this.lab_cartnumber.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label3.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label3.Location = new System.Drawing.Point(3, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(375, 40);
            this.label3.TabIndex = 7;
            this.label3.Text = "卡      号：";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labOwnMoneyText
            // 
            this.labOwnMoneyText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labOwnMoneyText.Font = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold);
            this.labOwnMoneyText.Location = new System.Drawing.Point(3, 40);
            this.labOwnMoneyText.Name = "labOwnMoneyText";
            this.labOwnMoneyText.Size = new System.Drawing.Size(375, 40);
            this.labOwnMoneyText.TabIndex = 0;
            this.labOwnMoneyText.Text = "充值前余额：";
            this.labOwnMoneyText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // dgDetail
            // 
            this.dgDetail.AllowUserToAddRows = false;
            this.dgDetail.BackgroundColor = System.Drawing.Color.White;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            dataGridViewCellStyle1.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgDetail.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgDetail.ColumnHeadersHeight = 24;
            this.dgDetail.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dgDetail.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.itemID,
            this.storedCardCode,
            this.rechargeMoney,
            this.beforeBalanceMoney,
            this.settlementAmount,
            this.setGivePoint,
            this.employeeID,
            this.employee,
            this.isSell,
            this.positionID,
            this.position});
            this.dgDetail.Dock = System.Windows.Forms.DockStyle.Top;
            this.dgDetail.GridColor = System.Drawing.Color.FromArgb(((int)(((byte)(189)))), ((int)(((byte)(215)))), ((int)(((byte)(250)))));
            this.dgDetail.Location = new System.Drawing.Point(0, 0);
            this.dgDetail.MultiSelect = false;
            this.dgDetail.Name = "dgDetail";
            this.dgDetail.ReadOnly = true;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(189)))), ((int)(((byte)(215)))), ((int)(((byte)(250)))));
            dataGridViewCellStyle2.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgDetail.RowHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dgDetail.RowTemplate.Height = 23;
            this.dgDetail.Size = new System.Drawing.Size(760, 280);
            this.dgDetail.TabIndex = 49;
            this.dgDetail.RowPostPaint += new System.Windows.Forms.DataGridViewRowPostPaintEventHandler(this.dgDetail_RowPostPaint);
            this.dgDetail.Leave += new System.EventHandler(this.dgDetail_Leave);
            this.dgDetail.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgDetail_CellContentClick);
            // 
            // myStatus
            // 
            this.myStatus.AutoSize = false;
            this.myStatus.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.staSquad,
            this.staOpertor,
            this.staStoreType,
            this.staNetwork});
            this.myStatus.Location = new System.Drawing.Point(0, 586);
            this.myStatus.Name = "myStatus";
            this.myStatus.Size = new System.Drawing.Size(792, 27);
            this.myStatus.SizingGrip = false;
            this.myStatus.TabIndex = 31;
            this.myStatus.Text = "statusStrip1";
            // 
            // staSquad
            // 
            this.staSquad.BackColor = System.Drawing.Color.Transparent;
            this.staSquad.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staSquad.Name = "staSquad";
            this.staSquad.Size = new System.Drawing.Size(45, 22);
            this.staSquad.Text = "班次：";
            this.staSquad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staOpertor
            // 
            this.staOpertor.BackColor = System.Drawing.Color.Transparent;
            this.staOpertor.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staOpertor.Name = "staOpertor";
            this.staOpertor.Size = new System.Drawing.Size(57, 22);
            this.staOpertor.Text = "操作员：";
            this.staOpertor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // staStoreType
            // 
            this.staStoreType.BackColor = System.Drawing.SystemColors.Control;
            this.staStoreType.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staStoreType.Name = "staStoreType";
            this.staStoreType.Size = new System.Drawing.Size(69, 22);
            this.staStoreType.Text = "门店类型：";
            // 
            // staNetwork
            // 
            this.staNetwork.BackColor = System.Drawing.SystemColors.Control;
            this.staNetwork.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.staNetwork.Name = "staNetwork";
            this.staNetwork.Size = new System.Drawing.Size(69, 22);
            this.staNetwork.Text = "网络状况：";
            this.staNetwork.Visible = false;
            // 
            // btnClose
            // 
            this.btnClose.BackColor = System.Drawing.Color.AliceBlue;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(645, 59);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(130, 28);
            this.btnClose.TabIndex = 7;
            this.btnClose.Text = "取消(Esc)";
            this.btnClose.UseVisualStyleBackColor = false;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click_1);
            // 
            // btnOK
            // 
            this.btnOK.BackColor = System.Drawing.Color.AliceBlue;
            this.btnOK.Location = new System.Drawing.Point(365, 59);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(130, 28);
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "充值(F2)";
            this.btnOK.UseVisualStyleBackColor = false;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // timer1
            // 
            this.timer1.Interval = 500;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // chk_IsSell
            // 
            this.chk_IsSell.AutoSize = true;
            this.chk_IsSell.Enabled = false;
            this.chk_IsSell.Location = new System.Drawing.Point(107, 123);
            this.chk_IsSell.Name = "chk_IsSell";
            this.chk_IsSell.Size = new System.Drawing.Size(15, 14);
            this.chk_IsSell.TabIndex = 45;
            this.chk_IsSell.UseVisualStyleBackColor = true;
            this.chk_IsSell.CheckedChanged += new System.EventHandler(this.chk_IsSell_CheckedChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.ForeColor = System.Drawing.Color.DarkBlue;
            this.label1.Location = new System.Drawing.Point(15, 123);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(59, 12);
            this.label1.TabIndex = 44;
            this.label1.Text = "售    卡:";
            // 
            // label5
            // 
            this.label5.BackColor = System.Drawing.Color.Black;
            this.label5.Location = new System.Drawing.Point(105, 141);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(254, 1);
            this.label5.TabIndex = 46;
            // 
            // btnLargess
            // 
            this.btnLargess.BackColor = System.Drawing.Color.AliceBlue;
            this.btnLargess.Location = new System.Drawing.Point(645, 17);
            this.btnLargess.Name = "btnLargess";
            this.btnLargess.Size = new System.Drawing.Size(130, 28);
            this.btnLargess.TabIndex = 6;
            this.btnLargess.Text = "赠品(F3)";
            this.btnLargess.UseVisualStyleBackColor = false;
            this.btnLargess.Click += new System.EventHandler(this.btnLargess_Click);
            // 
            // label6
            // 
            this.label6.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.label6.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label6.ForeColor = System.Drawing.Color.Red;
            this.label6.Location = new System.Drawing.Point(15, 10);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(344, 90);
            this.label6.TabIndex = 47;
            this.label6.Text = "重要提示：如果储值卡支持断网消费，\r\n那么必须把卡片放在写卡器里。\r\n看到完成的提示后，再取走卡片！";
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.btnPromo);
            this.panel2.Controls.Add(this.label6);
            this.panel2.Controls.Add(this.btnAdd);
            this.panel2.Controls.Add(this.btnDelete);
            this.panel2.Controls.Add(this.btnLargess);
            this.panel2.Controls.Add(this.btnOK);
            this.panel2.Controls.Add(this.btnClose);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Location = new System.Drawing.Point(0, 482);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(792, 104);
            this.panel2.TabIndex = 48;
            // 
            // btnPromo
            // 
            this.btnPromo.BackColor = System.Drawing.Color.AliceBlue;
            this.btnPromo.Location = new System.Drawing.Point(505, 59);
            this.btnPromo.Name = "btnPromo";
            this.btnPromo.Size = new System.Drawing.Size(130, 28);
            this.btnPromo.TabIndex = 48;
            this.btnPromo.Text = "活动(F5)";
            this.btnPromo.UseVisualStyleBackColor = false;
            this.btnPromo.Click += new System.EventHandler(this.btnPromo_Click);
            // 
            // btnAdd
            // 
            this.btnAdd.BackColor = System.Drawing.Color.AliceBlue;
            this.btnAdd.Location = new System.Drawing.Point(365, 17);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(130, 28);
            this.btnAdd.TabIndex = 6;
            this.btnAdd.Text = "添加(F6)";
            this.btnAdd.UseVisualStyleBackColor = false;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnDelete
            // 
            this.btnDelete.BackColor = System.Drawing.Color.AliceBlue;
            this.btnDelete.Location = new System.Drawing.Point(505, 17);
            this.btnDelete.Name = "btnDelete";
            this.btnDelete.Size = new System.Drawing.Size(130, 28);
            this.btnDelete.TabIndex = 6;
            this.btnDelete.Text = "删除(F4)";
            this.btnDelete.UseVisualStyleBackColor = false;
            this.btnDelete.Click += new System.EventHandler(this.btnDelete_Click);
            // 
            // label7
            // 
            this.label7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.label7.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.label7.Location = new System.Drawing.Point(0, 480);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(792, 2);
            this.label7.TabIndex = 18;
            // 
            // txtComment
            // 
            this.txtComment.AllowChars = "";
            this.txtComment.AllowSpace = false;
            this.txtComment.AutoCaptionWidth = true;
            this.txtComment.AutoTitleWidth = "True";
            this.txtComment.BackText = null;
            this.txtComment.Caption = "备    注:";
            this.txtComment.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtComment.ColSpan = 1;
            this.txtComment.DenyChars = null;
            this.txtComment.EnableControl = "True";
            this.txtComment.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtComment.InincludedSQL = "";
            this.txtComment.Location = new System.Drawing.Point(16, 158);
            this.txtComment.MaxReadLength = 3;
            this.txtComment.Name = "txtComment";
            this.txtComment.PasswordChar = "\0";
            this.txtComment.QueryValue = "";
            this.txtComment.Size = new System.Drawing.Size(344, 21);
            this.txtComment.SupportSwipe = false;
            this.txtComment.TabIndex = 5;
            this.txtComment.TextAlign = "left";
            this.txtComment.TextDataType = "text";
            this.txtComment.TextImeMode = "NoControl";
            this.txtComment.TextMaxLen = "100";
            this.txtComment.TimeInterval = 300;
            this.txtComment.ToolTips = "备注:";
            this.txtComment.Validation = false;
            // 
            // txt_cardcode
            // 
            this.txt_cardcode.AllowChars = "";
            this.txt_cardcode.AllowSpace = false;
            this.txt_cardcode.AutoCaptionWidth = true;
            this.txt_cardcode.AutoTitleWidth = "True";
            this.txt_cardcode.BackText = null;
            this.txt_cardcode.Caption = "卡    号:";
            this.txt_cardcode.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txt_cardcode.CausesValidation = false;
            this.txt_cardcode.ColSpan = 1;
            this.txt_cardcode.DenyChars = null;
            this.txt_cardcode.EnableControl = "True";
            this.txt_cardcode.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txt_cardcode.ImeMode = System.Windows.Forms.ImeMode.Off;
            this.txt_cardcode.InincludedSQL = "";
            this.txt_cardcode.Location = new System.Drawing.Point(15, 15);
            this.txt_cardcode.MaxReadLength = 3;
            this.txt_cardcode.Name = "txt_cardcode";
            this.txt_cardcode.PasswordChar = "\0";
            this.txt_cardcode.QueryValue = "";
            this.txt_cardcode.Size = new System.Drawing.Size(344, 21);
            this.txt_cardcode.SupportSwipe = false;
            this.txt_cardcode.TabIndex = 0;
            this.txt_cardcode.TextAlign = "left";
            this.txt_cardcode.TextDataType = "text";
            this.txt_cardcode.TextImeMode = "Disable";
            this.txt_cardcode.TextMaxLen = "50";
            this.txt_cardcode.TimeInterval = 300;
            this.txt_cardcode.ToolTips = "卡    号:";
            this.txt_cardcode.Validation = false;
            // 
            // txtSettlementAmount
            // 
            this.txtSettlementAmount.AllowNull = false;
            this.txtSettlementAmount.AutoCaptionWidth = true;
            this.txtSettlementAmount.Caption = "结算金额:";
            this.txtSettlementAmount.ColSpan = 1;
            this.txtSettlementAmount.ControlValue = "0.00";
            this.txtSettlementAmount.EnableControl = "True";
            this.txtSettlementAmount.Format = "0.00";
            this.txtSettlementAmount.Location = new System.Drawing.Point(424, 51);
            this.txtSettlementAmount.MaxValue = 9999999999D;
            this.txtSettlementAmount.MinValue = -9999999999D;
            this.txtSettlementAmount.Name = "txtSettlementAmount";
            this.txtSettlementAmount.QueryValue = "0.00";
            this.txtSettlementAmount.Size = new System.Drawing.Size(345, 21);
            this.txtSettlementAmount.TabIndex = 3;
            this.txtSettlementAmount.TextBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.txtSettlementAmount.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtSettlementAmount.TextMaxLen = "15";
            this.txtSettlementAmount.ToolTips = "结算金额:";
            this.txtSettlementAmount.Leave += new System.EventHandler(this.tex_balanceValue_Leave);
            // 
            // txtRechargeAmount
            // 
            this.txtRechargeAmount.AllowNull = false;
            this.txtRechargeAmount.AutoCaptionWidth = true;
            this.txtRechargeAmount.Caption = "充值金额:";
            this.txtRechargeAmount.ColSpan = 1;
            this.txtRechargeAmount.ControlValue = "0.00";
            this.txtRechargeAmount.EnableControl = "True";
            this.txtRechargeAmount.Format = "0.00";
            this.txtRechargeAmount.Location = new System.Drawing.Point(424, 15);
            this.txtRechargeAmount.MaxValue = 9999999999D;
            this.txtRechargeAmount.MinValue = -9999999999D;
            this.txtRechargeAmount.Name = "txtRechargeAmount";
            this.txtRechargeAmount.QueryValue = "0.00";
            this.txtRechargeAmount.Size = new System.Drawing.Size(345, 21);
            this.txtRechargeAmount.TabIndex = 2;
            this.txtRechargeAmount.TextBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.txtRechargeAmount.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtRechargeAmount.TextMaxLen = "15";
            this.txtRechargeAmount.ToolTips = "充值金额:";
            // 
            // txtBalance
            // 
            this.txtBalance.AllowNull = false;
            this.txtBalance.AutoCaptionWidth = true;
            this.txtBalance.Caption = "充值前余额:";
            this.txtBalance.ColSpan = 1;
            this.txtBalance.ControlValue = "0.00";
            this.txtBalance.EnableControl = "True";
            this.txtBalance.Enabled = false;
            this.txtBalance.Format = "0.00";
            this.txtBalance.Location = new System.Drawing.Point(15, 51);
            this.txtBalance.MaxValue = 999999999999999D;
            this.txtBalance.MinValue = -999999999999999D;
            this.txtBalance.Name = "txtBalance";
            this.txtBalance.QueryValue = "0.00";
            this.txtBalance.Size = new System.Drawing.Size(344, 21);
            this.txtBalance.TabIndex = 34;
            this.txtBalance.TabStop = false;
            this.txtBalance.TextBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.txtBalance.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtBalance.TextMaxLen = "15";
            this.txtBalance.ToolTips = "充值金额:";
            // 
            // refPos
            // 
            this.refPos.AllowExclude = false;
            this.refPos.AllowNull = false;
            this.refPos.AlwaysShowSelForm = false;
            this.refPos.AutoCaptionWidth = false;
            this.refPos.AutoTrim = true;
            this.refPos.BackText = "";
            this.refPos.Caption = "货      位:";
            this.refPos.ClearTextWhenLeave = "true";
            this.refPos.ColSpan = 1;
            this.refPos.ControlValue = "";
            this.refPos.CustomDataGridDoubleClick = false;
            this.refPos.CustomSQL = null;
            this.refPos.CustomWhereCondition = null;
            this.refPos.EnableControl = "True";
            this.refPos.Enabled = false;
            this.refPos.FillControlOnTextLeave = true;
            this.refPos.FocusOnFilter = false;
            this.refPos.Format = null;
            this.refPos.FormatType = null;
            this.refPos.IgnoreTextChange = false;
            this.refPos.InincludedSQL = "";
            this.refPos.InitControlValueSQL = null;
            this.refPos.IsExclude = false;
            this.refPos.IsGetNameByID = false;
            this.refPos.IsShowType = false;
            this.refPos.LMark = "";
            this.refPos.Location = new System.Drawing.Point(424, 158);
            this.refPos.MaxSelectCount = 2147483647;
            this.refPos.MultiSelect = 0;
            this.refPos.Name = "refPos";
            this.refPos.Operator = "";
            this.refPos.PageNumber = null;
            this.refPos.ParentCondition = "";
            this.refPos.ParserParentCondition = "";
            this.refPos.QueryValue = "{##}{##}";
            this.refPos.RefID = "";
            this.refPos.RefName = "";
            this.refPos.RefNo = "";
            this.refPos.ResultXMl = "";
            this.refPos.RMark = "";
            this.refPos.SelectedDataSet = null;
            this.refPos.SelectedPanelHeight = 100;
            this.refPos.SelectedPanelVisible = false;
            this.refPos.SelectForm = null;
            this.refPos.SelectFormHeight = 480;
            this.refPos.SelectFormWidth = 640;
            this.refPos.Size = new System.Drawing.Size(350, 21);
            this.refPos.TabIndex = 5;
            this.refPos.TempalteID = "ref_Position";
            this.refPos.TextMaxLen = "256";
            this.refPos.ToolTips = "货    位:";
            this.refPos.TypeTemplateID = "";
            this.refPos.UseTextValue = false;
            this.refPos.TextLeave += new UFIDA.Retail.Components.CustomEventHandler(this.Ctrl_Employee_TextLeave);
            this.refPos.FillControl += new UFIDA.Retail.Components.CustomEventHandler(this.refPos_FillControl);
            // 
            // refEmployee
            // 
            this.refEmployee.AllowExclude = false;
            this.refEmployee.AllowNull = false;
            this.refEmployee.AlwaysShowSelForm = false;
            this.refEmployee.AutoCaptionWidth = false;
            this.refEmployee.AutoTrim = true;
            this.refEmployee.BackText = "";
            this.refEmployee.Caption = "营  业  员:";
            this.refEmployee.ClearTextWhenLeave = "true";
            this.refEmployee.ColSpan = 1;
            this.refEmployee.ControlValue = "";
            this.refEmployee.CustomDataGridDoubleClick = false;
            this.refEmployee.CustomSQL = null;
            this.refEmployee.CustomWhereCondition = null;
            this.refEmployee.EnableControl = "True";
            this.refEmployee.FillControlOnTextLeave = true;
            this.refEmployee.FocusOnFilter = false;
            this.refEmployee.Format = null;
            this.refEmployee.FormatType = null;
            this.refEmployee.IgnoreTextChange = false;
            this.refEmployee.InincludedSQL = "";
            this.refEmployee.InitControlValueSQL = null;
            this.refEmployee.IsExclude = false;
            this.refEmployee.IsGetNameByID = false;
            this.refEmployee.IsShowType = false;
            this.refEmployee.LMark = "";
            this.refEmployee.Location = new System.Drawing.Point(424, 123);
            this.refEmployee.MaxSelectCount = 2147483647;
            this.refEmployee.MultiSelect = 0;
            this.refEmployee.Name = "refEmployee";
            this.refEmployee.Operator = "";
            this.refEmployee.PageNumber = null;
            this.refEmployee.ParentCondition = "";
            this.refEmployee.ParserParentCondition = "";
            this.refEmployee.QueryValue = "{##}{##}";
            this.refEmployee.RefID = "";
            this.refEmployee.RefName = "";
            this.refEmployee.RefNo = "";
            this.refEmployee.ResultXMl = "";
            this.refEmployee.RMark = "";
            this.refEmployee.SelectedDataSet = null;
            this.refEmployee.SelectedPanelHeight = 100;
            this.refEmployee.SelectedPanelVisible = false;
            this.refEmployee.SelectForm = null;
            this.refEmployee.SelectFormHeight = 480;
            this.refEmployee.SelectFormWidth = 640;
            this.refEmployee.Size = new System.Drawing.Size(350, 21);
            this.refEmployee.TabIndex = 4;
            this.refEmployee.TempalteID = "ref_Employee";
            this.refEmployee.TextMaxLen = "256";
            this.refEmployee.ToolTips = "营 业 员:";
            this.refEmployee.TypeTemplateID = "";
            this.refEmployee.UseTextValue = false;
            this.refEmployee.TextLeave += new UFIDA.Retail.Components.CustomEventHandler(this.Ctrl_Employee_TextLeave);
            // 
            // txtVip
            // 
            this.txtVip.AllowChars = "";
            this.txtVip.AllowSpace = false;
            this.txtVip.AutoCaptionWidth = true;
            this.txtVip.AutoTitleWidth = "True";
            this.txtVip.BackText = "请输入卡号、名称、电话或证件号码";
            this.txtVip.Caption = "会    员:";
            this.txtVip.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtVip.CausesValidation = false;
            this.txtVip.ColSpan = 1;
            this.txtVip.DenyChars = null;
            this.txtVip.EnableControl = "True";
            this.txtVip.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtVip.ImeMode = System.Windows.Forms.ImeMode.On;
            this.txtVip.InincludedSQL = "";
            this.txtVip.Location = new System.Drawing.Point(15, 87);
            this.txtVip.MaxReadLength = 3;
            this.txtVip.Name = "txtVip";
            this.txtVip.PasswordChar = "\0";
            this.txtVip.QueryValue = "";
            this.txtVip.Size = new System.Drawing.Size(344, 21);
            this.txtVip.SupportSwipe = false;
            this.txtVip.TabIndex = 1;
            this.txtVip.TextAlign = "left";
            this.txtVip.TextDataType = "text";
            this.txtVip.TextImeMode = "On";
            this.txtVip.TextMaxLen = "50";
            this.txtVip.TimeInterval = 300;
            this.txtVip.Validation = false;
            // 
            // txtGivePoint
            // 
            this.txtGivePoint.AllowNull = false;
            this.txtGivePoint.AutoCaptionWidth = true;
            this.txtGivePoint.Caption = "赠送积分:";
            this.txtGivePoint.ColSpan = 1;
            this.txtGivePoint.ControlValue = "0.00";
            this.txtGivePoint.EnableControl = "True";
            this.txtGivePoint.Format = "0.00";
            this.txtGivePoint.Location = new System.Drawing.Point(424, 87);
            this.txtGivePoint.MaxValue = 9999999999D;
            this.txtGivePoint.MinValue = -9999999999D;
            this.txtGivePoint.Name = "txtGivePoint";
            this.txtGivePoint.QueryValue = "0.00";
            this.txtGivePoint.Size = new System.Drawing.Size(345, 21);
            this.txtGivePoint.TabIndex = 49;
            this.txtGivePoint.TextBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.txtGivePoint.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtGivePoint.TextMaxLen = "15";
            this.txtGivePoint.ToolTips = "结算金额:";
            // 
            // itemID
            // 
            this.itemID.HeaderText = "itemID";
            this.itemID.Name = "itemID";
            this.itemID.ReadOnly = true;
            this.itemID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.itemID.Visible = false;
            // 
            // storedCardCode
            // 
            this.storedCardCode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.storedCardCode.HeaderText = "卡号";
            this.storedCardCode.Name = "storedCardCode";
            this.storedCardCode.ReadOnly = true;
            this.storedCardCode.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // rechargeMoney
            // 
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.rechargeMoney.DefaultCellStyle = dataGridViewCellStyle3;
            this.rechargeMoney.HeaderText = "充值金额";
            this.rechargeMoney.Name = "rechargeMoney";
            this.rechargeMoney.ReadOnly = true;
            this.rechargeMoney.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // beforeBalanceMoney
            // 
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.beforeBalanceMoney.DefaultCellStyle = dataGridViewCellStyle4;
            this.beforeBalanceMoney.FillWeight = 140F;
            this.beforeBalanceMoney.HeaderText = "充值前金额";
            this.beforeBalanceMoney.Name = "beforeBalanceMoney";
            this.beforeBalanceMoney.ReadOnly = true;
            this.beforeBalanceMoney.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.beforeBalanceMoney.Width = 140;
            // 
            // settlementAmount
            // 
            dataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight;
            this.settlementAmount.DefaultCellStyle = dataGridViewCellStyle5;
            this.settlementAmount.HeaderText = "结算金额";
            this.settlementAmount.Name = "settlementAmount";
            this.settlementAmount.ReadOnly = true;
            this.settlementAmount.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // setGivePoint
            // 
            this.setGivePoint.DataPropertyName = "flotGivePoint";
            this.setGivePoint.HeaderText = "赠送积分";
            this.setGivePoint.Name = "setGivePoint";
            this.setGivePoint.ReadOnly = true;
            // 
            // employeeID
            // 
            this.employeeID.HeaderText = "employeeID";
            this.employeeID.Name = "employeeID";
            this.employeeID.ReadOnly = true;
            this.employeeID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.employeeID.Visible = false;
            // 
            // employee
            // 
            this.employee.HeaderText = "营业员";
            this.employee.Name = "employee";
            this.employee.ReadOnly = true;
            this.employee.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.employee.Width = 80;
            // 
            // isSell
            // 
            this.isSell.HeaderText = "售卡";
            this.isSell.Name = "isSell";
            this.isSell.ReadOnly = true;
            this.isSell.Width = 80;
            // 
            // positionID
            // 
            this.positionID.HeaderText = "positionID";
            this.positionID.Name = "positionID";
            this.positionID.ReadOnly = true;
            this.positionID.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.positionID.Visible = false;
            // 
            // position
            // 
            this.position.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.position.HeaderText = "货位";
            this.position.Name = "position";
            this.position.ReadOnly = true;
            this.position.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // frmDeposit
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(220)))), ((int)(((byte)(240)))), ((int)(((byte)(255)))));
            this.CausesValidation = false;
            this.ClientSize = new System.Drawing.Size(792, 613);
            this.Controls.Add(this.txtGivePoint);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.chk_IsSell);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.txtComment);
            this.Controls.Add(this.txtVip);
            this.Controls.Add(this.txt_cardcode);
            this.Controls.Add(this.txtSettlementAmount);
            this.Controls.Add(this.txtRechargeAmount);
            this.Controls.Add(this.txtBalance);
            this.Controls.Add(this.myStatus);
            this.Controls.Add(this.refPos);
            this.Controls.Add(this.refEmployee);
            this.Controls.Add(this.lblLine);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmDeposit";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "储值卡充值";
            this.Deactivate += new System.EventHandler(this.frmDeposit_Deactivate);
            this.Load += new System.EventHandler(this.frmDeposit_Load);
            this.Shown += new System.EventHandler(this.frmDeposit_Shown);
            this.Activated += new System.EventHandler(this.frmDeposit_Activated);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmDeposit_FormClosing);
            this.tablePanelShow.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgDetail)).EndInit();
            this.myStatus.ResumeLayout(false);
            this.myStatus.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}

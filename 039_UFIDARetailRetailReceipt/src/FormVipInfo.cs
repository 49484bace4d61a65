/*
 * Dialog that shows a VIP customer's details for the retail form on four tab pages: profile,
 * consumption list, notes and point validity. The host assigns vipOprerate and then FormRetail,
 * whose setter gives vipOprerate the retail form's layout XML, before calling InitForm. InitForm
 * reads the current VIP id from the retail form, loads the customer row and related counts through
 * VIPData, builds the profile through SetVipCustomer and IniInfo, and fills the other pages as
 * they are needed. The layout XML decides, node by node, which fields and pages may appear, and
 * the tab selection handler checks it again before a page opens. Offline the customer row comes
 * from a batched SQL query, while in online VIP mode it is copied from VipOperate.dsVipInfo.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Xml;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Discount;
using UFIDA.Retail;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 会员信息窗体
    /// </summary>
    public class FormVipInfo : UFormBase
    {
        #region 窗体设计器生成的代码
        /// <summary>
        /// Container for designer components; Dispose releases it together with the form.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Hosts the four pages. IniNote, IniConsumeList and IniPointValidate remove pages from,
        /// and re-add them to, its Controls collection according to the layout XML.
        /// </summary>
        public Crownwood.DotNetMagic.Controls.TabControl tabVip;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Panel panel8;
        /// <summary>
        /// Consumption list control, reached through VipConsumeList and bound to the VIP and a
        /// presell bill id by IniConsumeList.
        /// </summary>
        private UControlVIPConsumeList uctList;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Panel panel9;
        /// <summary>
        /// Note control; SaveNote runs its UpdateSQL when the form is closed through either button.
        /// </summary>
        private UControlVIPConsumerNote uctNote;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Panel panel6;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private UFIDA.Retail.Components.ULabelInfo uLabelInfo1;
        private UFIDA.Retail.Components.ULabelInfo uLabelInfo2;
        private UFIDA.Retail.Components.ULabelInfo uLabelInfo3;
        /// <summary>
        /// Point balance label, which defaults to 0.0. IniInfo and btnOnlinePoint_Click both write
        /// to it.
        /// </summary>
        public UFIDA.Retail.Components.ULabelInfo uLabelInfo4;
        public Crownwood.DotNetMagic.Controls.TabPage tabVipInfo;
        public Crownwood.DotNetMagic.Controls.TabPage tabVipList;
        public Crownwood.DotNetMagic.Controls.TabPage tabVipNote;
        /// <summary>
        /// Top-down flow panel below the four summary labels. IniInfo adds one row panel for every
        /// three profile fields, and btUpdate_Click clears it before rebuilding.
        /// </summary>
        private System.Windows.Forms.FlowLayoutPanel VipInfoPanel;
        public Crownwood.DotNetMagic.Controls.TabPage tabVipValidate;
        /// <summary>
        /// Point validity grid control, set up by IniPointValidate whenever its page is selected.
        /// </summary>
        private UControlVIPPointValidate uctValidate;
        private System.Windows.Forms.Panel panel10;
        private System.Windows.Forms.Label label9;
        /// <summary>
        /// Online point button; the constructor hides it unless the UEServer system parameter is
        /// true.
        /// </summary>
        private UFIDA.Retail.Components.UButton btnOnlinePoint;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Components are released only on an explicit dispose; base.Dispose runs in both
            // cases.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the designer layout: a tab control that fills MainPanel with four pages. Each
        /// page holds a panel with its content control docked to fill and a 2-pixel label docked
        /// right as a separator. Layout is suspended on every container first and resumed at the
        /// end, so the controls are arranged only once.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormVipInfo));
            this.tabVip = new Crownwood.DotNetMagic.Controls.TabControl();
            this.tabVipInfo = new Crownwood.DotNetMagic.Controls.TabPage();
            this.panel2 = new System.Windows.Forms.Panel();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.VipInfoPanel = new System.Windows.Forms.FlowLayoutPanel();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.uLabelInfo1 = new UFIDA.Retail.Components.ULabelInfo();
            this.uLabelInfo2 = new UFIDA.Retail.Components.ULabelInfo();
            this.uLabelInfo3 = new UFIDA.Retail.Components.ULabelInfo();
            this.uLabelInfo4 = new UFIDA.Retail.Components.ULabelInfo();
            this.label5 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.tabVipList = new Crownwood.DotNetMagic.Controls.TabPage();
            this.panel8 = new System.Windows.Forms.Panel();
            this.uctList = new UControlVIPConsumeList();
            this.label7 = new System.Windows.Forms.Label();
            this.tabVipNote = new Crownwood.DotNetMagic.Controls.TabPage();
            this.panel9 = new System.Windows.Forms.Panel();
            this.uctNote = new UControlVIPConsumerNote();
            this.label8 = new System.Windows.Forms.Label();
            this.panel6 = new System.Windows.Forms.Panel();
            this.tabVipValidate = new Crownwood.DotNetMagic.Controls.TabPage();
            this.panel10 = new System.Windows.Forms.Panel();
            this.uctValidate = new UControlVIPPointValidate();
            this.label9 = new System.Windows.Forms.Label();
            this.btnOnlinePoint = new UFIDA.Retail.Components.UButton();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.tabVip.SuspendLayout();
            this.tabVipInfo.SuspendLayout();
            this.panel2.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.tabVipList.SuspendLayout();
            this.panel8.SuspendLayout();
            this.tabVipNote.SuspendLayout();
            this.panel9.SuspendLayout();
            this.tabVipValidate.SuspendLayout();
            this.panel10.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.tabVip);
            this.MainPanel.Size = new System.Drawing.Size(671, 238);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(224, 9);
            this.btnOK.Text = "修改(&O)";
            this.btnOK.Click += new System.EventHandler(this.btUpdate_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(354, 9);
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btExit_Click);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(617, 0);
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 266);
            this.BottomPanel.Size = new System.Drawing.Size(679, 57);
            // 
            // btnOnlinePoint
            // 
            this.btnOnlinePoint.BackColor = System.Drawing.Color.Transparent;
            this.btnOnlinePoint.BackgroundImage = this.btnOK.BackgroundImage;
            this.btnOnlinePoint.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOnlinePoint.BorderSize = 1F;
            this.btnOnlinePoint.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnOnlinePoint.DisabledBackgroundImage = null;
            this.btnOnlinePoint.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btnOnlinePoint.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnOnlinePoint.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnOnlinePoint.GroupName = "";
            this.btnOnlinePoint.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnOnlinePoint.HightLightBackgroundImage = null;
            this.btnOnlinePoint.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOnlinePoint.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnOnlinePoint.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnOnlinePoint.Image = null;
            this.btnOnlinePoint.IsHightLight = false;
            this.btnOnlinePoint.IsLinearGradientBack = true;
            this.btnOnlinePoint.IsRoundCorner = false;
            this.btnOnlinePoint.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnOnlinePoint.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnOnlinePoint.LinearGradientScale = 1F;
            this.btnOnlinePoint.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.btnOnlinePoint.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnOnlinePoint.MouseDownBackgroundImage = this.btnOK.MouseDownBackgroundImage;
            this.btnOnlinePoint.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnOnlinePoint.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnOnlinePoint.MouseEnterBackgroundImage = null;
            this.btnOnlinePoint.Size = new System.Drawing.Size(90, 37);
            this.btnOnlinePoint.Location = new System.Drawing.Point(241, 9);
            this.btnOnlinePoint.Text = "获取积分(&F)";
            this.btnOnlinePoint.ToolTips = "";
            this.btnOnlinePoint.Click += new System.EventHandler(this.btnOnlinePoint_Click);
            // 
            // tabVip
            // 
            this.tabVip.Customize = false;
            this.tabVip.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabVip.HotTextColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.tabVip.Location = new System.Drawing.Point(0, 0);
            this.tabVip.Name = "tabVip";
            this.tabVip.OfficeDockSides = false;
            this.tabVip.SelectedIndex = 0;
            this.tabVip.ShowCloseButton = false;
            this.tabVip.ShowDropSelect = false;
            this.tabVip.ShowTabPageClose = true;
            this.tabVip.Size = new System.Drawing.Size(671, 238);
            this.tabVip.Style = Crownwood.DotNetMagic.Common.VisualStyle.Office2007Blue;
            this.tabVip.TabIndex = 1;
            this.tabVip.TabPages.AddRange(new Crownwood.DotNetMagic.Controls.TabPage[] {
            this.tabVipInfo,
            this.tabVipList,
            this.tabVipNote,
            this.tabVipValidate});
            this.tabVip.TextTips = true;
            this.tabVip.SelectionChanged += new Crownwood.DotNetMagic.Controls.SelectTabHandler(this.tabVip_SelectionChanged);
            this.tabVip.TabIndexChanged += new System.EventHandler(this.tabVip_SelectedIndexChanged);
            // 
            // tabVipInfo
            // 
            this.tabVipInfo.Controls.Add(this.panel2);
            this.tabVipInfo.ImageIndex = 1;
            this.tabVipInfo.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabVipInfo.ImageList")));
            this.tabVipInfo.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabVipInfo.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabVipInfo.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabVipInfo.ISDeskPage = false;
            this.tabVipInfo.Location = new System.Drawing.Point(0, 35);
            this.tabVipInfo.MOUSEMove = false;
            this.tabVipInfo.Name = "tabVipInfo";
            this.tabVipInfo.SelectBackColor = System.Drawing.Color.Empty;
            this.tabVipInfo.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabVipInfo.SelectTextColor = System.Drawing.Color.FromArgb(4, 99, 189);
            this.tabVipInfo.Size = new System.Drawing.Size(671, 203);
            this.tabVipInfo.TabIndex = 3;
            this.tabVipInfo.Title = "客户资料";
            this.tabVipInfo.ToolTip = "客户资料";
            // 
            // panel2
            // 
            this.panel2.AutoScroll = true;
            this.panel2.AutoSize = true;
            this.panel2.Controls.Add(this.splitContainer1);
            this.panel2.Controls.Add(this.label5);
            this.panel2.Controls.Add(this.label6);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(671, 203);
            this.panel2.TabIndex = 9;
            // 
            // splitContainer1
            // 
            this.splitContainer1.BackColor = System.Drawing.SystemColors.Control;
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 2);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.VipInfoPanel);
            this.splitContainer1.Panel1.Controls.Add(this.tableLayoutPanel1);
            this.splitContainer1.Panel2Collapsed = true;
            this.splitContainer1.Size = new System.Drawing.Size(669, 201);
            this.splitContainer1.SplitterDistance = 206;
            this.splitContainer1.TabIndex = 20;
            // 
            // VipInfoPanel
            // 
            this.VipInfoPanel.BackColor = System.Drawing.Color.FromArgb(237, 244, 253);
            this.VipInfoPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.VipInfoPanel.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.VipInfoPanel.Location = new System.Drawing.Point(0, 100);
            this.VipInfoPanel.Name = "VipInfoPanel";
            this.VipInfoPanel.Padding = new System.Windows.Forms.Padding(40, 0, 0, 0);
            this.VipInfoPanel.Size = new System.Drawing.Size(669, 101);
            this.VipInfoPanel.TabIndex = 19;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(237, 244, 253);
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.Controls.Add(this.uLabelInfo1, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.uLabelInfo2, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.uLabelInfo3, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.uLabelInfo4, 1, 1);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(669, 100);
            this.tableLayoutPanel1.TabIndex = 18;
            // 
            // uLabelInfo1
            // 
            this.uLabelInfo1.Caption = "VIP卡号：";
            this.uLabelInfo1.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo1.CaptionForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo1.ControlValue = "";
            this.uLabelInfo1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uLabelInfo1.EnableControl = "True";
            this.uLabelInfo1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo1.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo1.Location = new System.Drawing.Point(40, 4);
            this.uLabelInfo1.Margin = new System.Windows.Forms.Padding(40, 4, 4, 4);
            this.uLabelInfo1.Name = "uLabelInfo1";
            this.uLabelInfo1.Padding = new System.Windows.Forms.Padding(40, 27, 15, 27);
            this.uLabelInfo1.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.uLabelInfo1.Size = new System.Drawing.Size(290, 42);
            this.uLabelInfo1.TabIndex = 0;
            this.uLabelInfo1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.uLabelInfo1.TextFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo1.TextForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo1.ToolTips = "VIP卡号：";
            // 
            // uLabelInfo2
            // 
            this.uLabelInfo2.Caption = "客户名称：";
            this.uLabelInfo2.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo2.CaptionForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo2.ControlValue = "";
            this.uLabelInfo2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uLabelInfo2.EnableControl = "True";
            this.uLabelInfo2.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo2.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo2.Location = new System.Drawing.Point(338, 4);
            this.uLabelInfo2.Margin = new System.Windows.Forms.Padding(4);
            this.uLabelInfo2.Name = "uLabelInfo2";
            this.uLabelInfo2.Padding = new System.Windows.Forms.Padding(15, 27, 15, 27);
            this.uLabelInfo2.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.uLabelInfo2.Size = new System.Drawing.Size(327, 42);
            this.uLabelInfo2.TabIndex = 1;
            this.uLabelInfo2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.uLabelInfo2.TextFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo2.TextForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo2.ToolTips = "客户名称：";
            // 
            // uLabelInfo3
            // 
            this.uLabelInfo3.Caption = "客户级别：";
            this.uLabelInfo3.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo3.CaptionForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo3.ControlValue = "";
            this.uLabelInfo3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uLabelInfo3.EnableControl = "True";
            this.uLabelInfo3.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo3.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo3.Location = new System.Drawing.Point(40, 54);
            this.uLabelInfo3.Margin = new System.Windows.Forms.Padding(40, 4, 4, 4);
            this.uLabelInfo3.Name = "uLabelInfo3";
            this.uLabelInfo3.Padding = new System.Windows.Forms.Padding(40, 27, 15, 27);
            this.uLabelInfo3.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.uLabelInfo3.Size = new System.Drawing.Size(290, 42);
            this.uLabelInfo3.TabIndex = 2;
            this.uLabelInfo3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.uLabelInfo3.TextFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo3.TextForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo3.ToolTips = "客户级别：";
            // 
            // uLabelInfo4
            // 
            this.uLabelInfo4.Caption = "积分余额：";
            this.uLabelInfo4.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo4.CaptionForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo4.ControlValue = "0.0";
            this.uLabelInfo4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uLabelInfo4.EnableControl = "True";
            this.uLabelInfo4.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo4.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo4.Location = new System.Drawing.Point(338, 54);
            this.uLabelInfo4.Margin = new System.Windows.Forms.Padding(4);
            this.uLabelInfo4.Name = "uLabelInfo4";
            this.uLabelInfo4.Padding = new System.Windows.Forms.Padding(15, 27, 15, 27);
            this.uLabelInfo4.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.uLabelInfo4.Size = new System.Drawing.Size(327, 42);
            this.uLabelInfo4.TabIndex = 3;
            this.uLabelInfo4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.uLabelInfo4.TextFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.uLabelInfo4.TextForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.uLabelInfo4.ToolTips = "积分余额：";
            // 
            // label5
            // 
            this.label5.BackColor = System.Drawing.SystemColors.Control;
            this.label5.Dock = System.Windows.Forms.DockStyle.Top;
            this.label5.Location = new System.Drawing.Point(0, 0);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(669, 2);
            this.label5.TabIndex = 18;
            // 
            // label6
            // 
            this.label6.BackColor = System.Drawing.SystemColors.Control;
            this.label6.Dock = System.Windows.Forms.DockStyle.Right;
            this.label6.Location = new System.Drawing.Point(669, 0);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(2, 203);
            this.label6.TabIndex = 15;
            // 
            // tabVipList
            // 
            this.tabVipList.Controls.Add(this.panel8);
            this.tabVipList.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabVipList.ImageList")));
            this.tabVipList.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabVipList.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabVipList.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabVipList.ISDeskPage = false;
            this.tabVipList.Location = new System.Drawing.Point(0, 35);
            this.tabVipList.MOUSEMove = false;
            this.tabVipList.Name = "tabVipList";
            this.tabVipList.SelectBackColor = System.Drawing.Color.Empty;
            this.tabVipList.Selected = false;
            this.tabVipList.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabVipList.SelectTextColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.tabVipList.Size = new System.Drawing.Size(671, 203);
            this.tabVipList.TabIndex = 5;
            this.tabVipList.Title = "消费明细";
            this.tabVipList.ToolTip = "消费明细";
            // 
            // panel8
            // 
            this.panel8.BackColor = System.Drawing.Color.FromArgb(237, 244, 253);
            this.panel8.Controls.Add(this.uctList);
            this.panel8.Controls.Add(this.label7);
            this.panel8.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel8.Location = new System.Drawing.Point(0, 0);
            this.panel8.Name = "panel8";
            this.panel8.Size = new System.Drawing.Size(671, 203);
            this.panel8.TabIndex = 4;
            // 
            // uctList
            // 
            this.uctList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uctList.Location = new System.Drawing.Point(0, 0);
            this.uctList.Name = "uctList";
            this.uctList.PresellBillID = "";
            this.uctList.Size = new System.Drawing.Size(669, 203);
            this.uctList.TabIndex = 0;
            this.uctList.vipCode = null;
            this.uctList.VipConsumerID = null;
            // 
            // label7
            // 
            this.label7.BackColor = System.Drawing.SystemColors.Control;
            this.label7.Dock = System.Windows.Forms.DockStyle.Right;
            this.label7.Location = new System.Drawing.Point(669, 0);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(2, 203);
            this.label7.TabIndex = 12;
            // 
            // tabVipNote
            // 
            this.tabVipNote.Controls.Add(this.panel9);
            this.tabVipNote.Controls.Add(this.panel6);
            this.tabVipNote.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabVipNote.ImageList")));
            this.tabVipNote.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabVipNote.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabVipNote.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabVipNote.ISDeskPage = false;
            this.tabVipNote.Location = new System.Drawing.Point(0, 35);
            this.tabVipNote.MOUSEMove = false;
            this.tabVipNote.Name = "tabVipNote";
            this.tabVipNote.SelectBackColor = System.Drawing.Color.Empty;
            this.tabVipNote.Selected = false;
            this.tabVipNote.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabVipNote.SelectTextColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.tabVipNote.Size = new System.Drawing.Size(671, 203);
            this.tabVipNote.TabIndex = 6;
            this.tabVipNote.Title = "备注";
            this.tabVipNote.ToolTip = "备注";
            // 
            // panel9
            // 
            this.panel9.BackColor = System.Drawing.Color.FromArgb(237, 244, 253);
            this.panel9.Controls.Add(this.uctNote);
            this.panel9.Controls.Add(this.label8);
            this.panel9.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel9.Location = new System.Drawing.Point(0, 0);
            this.panel9.Name = "panel9";
            this.panel9.Size = new System.Drawing.Size(671, 203);
            this.panel9.TabIndex = 6;
            // 
            // uctNote
            // 
            this.uctNote.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uctNote.IsUpdate = false;
            this.uctNote.Location = new System.Drawing.Point(0, 0);
            this.uctNote.Name = "uctNote";
            this.uctNote.Size = new System.Drawing.Size(669, 203);
            this.uctNote.TabIndex = 12;
            this.uctNote.VipID = "";
            // 
            // label8
            // 
            this.label8.BackColor = System.Drawing.SystemColors.Control;
            this.label8.Dock = System.Windows.Forms.DockStyle.Right;
            this.label8.Location = new System.Drawing.Point(669, 0);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(2, 203);
            this.label8.TabIndex = 11;
            // 
            // panel6
            // 
            this.panel6.BackColor = System.Drawing.Color.FromArgb(237, 244, 253);
            this.panel6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel6.Location = new System.Drawing.Point(0, 0);
            this.panel6.Name = "panel6";
            this.panel6.Size = new System.Drawing.Size(671, 203);
            this.panel6.TabIndex = 4;
            // 
            // tabVipValidate
            // 
            this.tabVipValidate.Controls.Add(this.panel10);
            this.tabVipValidate.ImageList = ((System.Collections.Generic.List<System.Drawing.Image>)(resources.GetObject("tabVipValidate.ImageList")));
            this.tabVipValidate.InactiveBackColor = System.Drawing.Color.Empty;
            this.tabVipValidate.InactiveTextBackColor = System.Drawing.Color.Empty;
            this.tabVipValidate.InactiveTextColor = System.Drawing.Color.Empty;
            this.tabVipValidate.ISDeskPage = false;
            this.tabVipValidate.Location = new System.Drawing.Point(0, 35);
            this.tabVipValidate.MOUSEMove = false;
            this.tabVipValidate.Name = "tabVipValidate";
            this.tabVipValidate.SelectBackColor = System.Drawing.Color.Empty;
            this.tabVipValidate.Selected = false;
            this.tabVipValidate.SelectTextBackColor = System.Drawing.Color.Empty;
            this.tabVipValidate.SelectTextColor = System.Drawing.Color.FromArgb(255, 255, 255);
            this.tabVipValidate.Size = new System.Drawing.Size(671, 203);
            this.tabVipValidate.TabIndex = 9;
            this.tabVipValidate.Title = "积分效期";
            this.tabVipValidate.ToolTip = "积分效期";
            // 
            // panel10
            // 
            this.panel10.BackColor = System.Drawing.Color.FromArgb(237, 244, 253);
            this.panel10.Controls.Add(this.uctValidate);
            this.panel10.Controls.Add(this.label9);
            this.panel10.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel10.Location = new System.Drawing.Point(0, 0);
            this.panel10.Name = "panel10";
            this.panel10.Size = new System.Drawing.Size(671, 203);
            this.panel10.TabIndex = 4;
            // 
            // uctValidate
            // 
            this.uctValidate.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uctValidate.Location = new System.Drawing.Point(0, 0);
            this.uctValidate.Name = "uctValidate";
            this.uctValidate.PresellBillID = "";
            this.uctValidate.Size = new System.Drawing.Size(669, 203);
            this.uctValidate.TabIndex = 12;
            this.uctValidate.vipCode = null;
            this.uctValidate.VipConsumerID = "";
            // 
            // label9
            // 
            this.label9.BackColor = System.Drawing.SystemColors.Control;
            this.label9.Dock = System.Windows.Forms.DockStyle.Right;
            this.label9.Location = new System.Drawing.Point(669, 0);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(2, 203);
            this.label9.TabIndex = 11;
            // 
            // FormVipInfo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(679, 323);
            this.Name = "FormVipInfo";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "VIP客户信息";
            this.Shown += new System.EventHandler(this.FormVipInfo_Shown);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FormVipInfo_FormClosed);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.tabVip.ResumeLayout(false);
            this.tabVipInfo.ResumeLayout(false);
            this.tabVipInfo.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tabVipList.ResumeLayout(false);
            this.panel8.ResumeLayout(false);
            this.tabVipNote.ResumeLayout(false);
            this.panel9.ResumeLayout(false);
            this.tabVipValidate.ResumeLayout(false);
            this.panel10.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion

        /// <summary>
        /// 设置界面多语文本
        /// </summary>
        private void ApplyUIText()
        {
            // Replaces the designer captions with localized resource strings. It must run after
            // InitializeComponent, or the designer assignments would overwrite these values. The
            // validity page title and the online point button text keep their designer values.
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_btnOK_Text;
            this.uLabelInfo1.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_uLabelInfo1_Caption;
            this.uLabelInfo2.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_uLabelInfo2_Caption;
            this.uLabelInfo3.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_uLabelInfo3_Caption;
            this.uLabelInfo4.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_uLabelInfo4_Caption;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormVipInfo_Text;
            this.tabVipList.Title = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_tabVipList_Text;
            this.tabVipInfo.Title = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_tabVipInfo_Text;
            this.tabVipNote.Title = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0054;
        }

        /// <summary>
        /// 获取会员信息
        /// </summary>
        public FormVipInfo()
        {
            // InitializeComponent creates the controls that ApplyUIText and the visibility check
            // below use, so it has to come first.
            InitializeComponent();
            ApplyUIText();
            // When the UEServer system parameter is false there is no online point fetch, so its
            // button is hidden.
            if (!Tools.GetBoolSysPara("UEServer"))
            {
                btnOnlinePoint.Visible = false;
            }
            
        }

        /// <summary>
        /// 设置按钮样式
        /// </summary>
        /// <param name="imageName">按钮图片名</param>
        /// <param name="backImage">按钮背景图</param>
        /// <param name="mousedownImage">按钮按下图</param>
        /// <param name="fontColor">按钮字体颜色</param>
        private void SetBtnStyle(ref UButton btn, string imageName, string backImage, string mousedownImage, Color fontColor)
        {
            // Each image name is optional, and an empty string leaves that property unchanged. A
            // background image also resizes the button to the image, so a 90x37 image gives a
            // 90x37 button. The font color is applied every time.
            Image img;
            if (!imageName.Equals(""))
            {
                img = RetailTools.GetImage(imageName);
                btn.Image = img;
            }
            if (!backImage.Equals(""))
            {
                img = RetailTools.GetImage(backImage);
                btn.BackgroundImage = img;
                btn.Size = new Size(img.Width, img.Height);
            }
            if (!mousedownImage.Equals(""))
            {
                img = RetailTools.GetImage(mousedownImage);
                btn.MouseDownBackgroundImage = img;
            }
            btn.ForeColor = fontColor;
        }

        /// <summary>
        /// Id of the VIP being shown. InitForm and IniConsumeList refresh it from
        /// objFormRetail.vipOperator, and VIPData's queries and the note, list and validity
        /// controls use it. When it is empty, InitForm returns false.
        /// </summary>
        private string VipID = "";
        /// <summary>
        /// Owning retail form. It supplies the VIP id, the card, name, level and point labels, the
        /// discount model and the presell state. Assign it through FormRetail so that the layout
        /// XML is shared.
        /// </summary>
        public FormRetail objFormRetail;
        public FormRetail FormRetail
        {
            get { return this.objFormRetail; }
            set
            {
                this.objFormRetail = value;
                // The setter dereferences vipOprerate, so vipOprerate must be assigned before
                // FormRetail. Every later lookup of the layout XML goes through
                // vipOprerate.baseInfoXml.
                vipOprerate.baseInfoXml = objFormRetail.XMLDocm;
            }
        }
        public ItemData itemData;
        /// <summary>
        /// Holds baseInfoXml. Its Root/VipConsumer nodes carry the IsDisplay flags and field
        /// definitions for every page.
        /// </summary>
        public VipOperate vipOprerate;
        /// <summary>
        /// Exposes the consumption list control. IniConsumeList works through this property, so a
        /// control set here is the one it configures.
        /// </summary>
        public UControlVIPConsumeList VipConsumeList
        {
            get
            {
                return uctList;
            }
            set
            {
                uctList = value;
            }
        }
        /// <summary>
        /// 包括界面信息
        /// </summary>
        public bool InitForm(bool refreshNot)
        {
            // The id is read again on every call, so a rebuild after editing uses the retail
            // form's current VIP.
            VipID = objFormRetail.vipOperator.VipID;
            // Only the selected page is made visible. For the list page the data is loaded first,
            // and any exception from that load is swallowed so the cursor is reset and the rest of
            // the form still builds.
            if (tabVip.SelectedTab.Name == "tabVipList")
            {
                this.tabVip.Cursor = Cursors.WaitCursor;
                try
                {
                    if (vipOprerate != null)
                    {
                        IniConsumeList();
                    }
                }
                catch
                {
                }
                this.tabVip.Cursor = Cursors.Default;
                this.tabVipList.Visible = true;
                this.tabVipInfo.Visible = false;
                this.tabVipNote.Visible = false;
                this.tabVipValidate.Visible = false;
            }
            else if (tabVip.SelectedTab.Name == "tabVipInfo")
            {
                this.tabVipList.Visible = false;
                this.tabVipInfo.Visible = true;
                this.tabVipNote.Visible = false;
                this.tabVipValidate.Visible = false;


            }
            else if (tabVip.SelectedTab.Name == "tabVipNote")
            {
                this.tabVipList.Visible = false;
                this.tabVipInfo.Visible = false;
                this.tabVipNote.Visible = true;
                this.tabVipValidate.Visible = false;
            }
            else if (tabVip.SelectedTab.Name == "tabVipValidate")
            {
                this.tabVipList.Visible = false;
                this.tabVipInfo.Visible = false;
                this.tabVipNote.Visible = false;
                this.tabVipValidate.Visible = true;
            }
            // Without a VIP id there is nothing to query, so false tells the caller that the form
            // was not filled.
            if (string.IsNullOrEmpty(VipID))
            {
                return false;
            }
            bool isOwnerStore = false;
            bool isModify = false;
            string vipBalance = "";
            string VIPBalanceCode = "";
            // VIPData fills the four ref values. isOwnerStore and isModify stay false unless its
            // count queries set them.
            System.Data.DataSet ds = VIPData(ref vipBalance, ref VIPBalanceCode, ref isOwnerStore, ref isModify);
            // A null result means that no customer row was found while offline.
            if (ds == null || ds.Tables.Count == 0)
            {
                return false;
            }
            // Table 0 holds the customer row with its store name; table 1 holds the enabled
            // user-defined field definitions from the same query batch.
            DataTable objVipConsumer = ds.Tables[0];
            DataTable objVipUserDef = ds.Tables[1];

            if (!IniInfo(objVipConsumer, objVipUserDef, isOwnerStore, isModify, VIPBalanceCode, vipBalance))
            {
                return false;
            }

            // Notes are loaded only on a full refresh. btUpdate_Click passes false, so the note
            // grid is left as it is.
            if (refreshNot)
            {
                IniNote();
            }
            // Editing is allowed only offline, and only when the customer's fchrStoreID equals
            // this store's StoreId parameter. This replaces the isModify value that IniInfo has
            // just put on btnOK.
            bool isCan = Tools.GetStringColumnValue(objVipConsumer.Rows[0]["fchrStoreID"]) == UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId");
            SetVipCanUpdate(!VipOperate.VipOnLine && isCan);
            // Once the profile is built, the list page, if selected, is set up again with the
            // refreshed VipID.
            if (tabVip.SelectedTab.Name == "tabVipList")
            {
                IniConsumeList();

            }
            return true;
        }

        /// <summary>
        /// Enables or disables only the modify button; the profile fields are not touched.
        /// </summary>
        public void SetVipCanUpdate(bool canUpdate)
        {
            btnOK.Enabled = canUpdate;
        }
        /// <summary>
        /// 填充客户信息
        /// </summary>
        /// <param name="objVipConsumer">VIP客户表</param>
        /// <param name="objVipUserDef">VIP客户扩展表</param>
        /// <param name="isOwnerStore">是否本门店</param>
        /// <param name="isModify">是否允许修改</param>
        /// <param name="VIPBalanceCode">VIP余额</param>
        private bool IniInfo(DataTable objVipConsumer, DataTable objVipUserDef, bool isOwnerStore, bool isModify, string VIPBalanceCode, string vipBalance)
        {
            // vipBaseInfo is read as comma-separated caption:value pairs. The text before the
            // first colon becomes the caption and the text after it the value.
            string vipBaseInfo = "", vipConsumerName = "",vipDefine="";
            SetVipCustomer(objVipConsumer, objVipUserDef, isOwnerStore, ref vipBaseInfo, ref vipDefine, ref vipConsumerName);
            string[] values = vipBaseInfo.Split(',');
            System.Windows.Forms.FlowLayoutPanel pan = null;
            for (int i = 0; i < values.Length; i++)
            {
                // Fields are laid out three to a row, and a new row panel starts at every index
                // divisible by 3.
                if (i % 3 == 0)
                {
                    pan = new FlowLayoutPanel();
                    pan.Size = new Size(this.VipInfoPanel.Width - 50, 30);
                    pan.Padding = new System.Windows.Forms.Padding(0, 0, 0, 0);
                    pan.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                }
                UControlLabelInfo lab = new UControlLabelInfo();

                string[] strtemp = values[i].Split(':');
                lab.TextFont = new Font("宋体", 9, FontStyle.Regular, GraphicsUnit.Point);
                lab.ValueFont = new Font("宋体", 9, FontStyle.Regular, GraphicsUnit.Point);
                lab.TextColor = Color.FromArgb(255, 120, 0);
                lab.ValueColor = Color.FromArgb(87, 86, 86);
                lab.Caption = strtemp[0];
                lab.Value = strtemp[1];
                lab.Width = 200;
                lab.CaptionAlign(ContentAlignment.MiddleLeft);
                lab.SetCaptionWidth(true);
                lab.ToolTips = lab.Caption + lab.Value;
                pan.Controls.Add(lab);
                // A row is attached once it holds three fields or the last field is reached; seven
                // fields give rows of 3, 3 and 1.
                if ((i + 1) % 3 == 0 || (i + 1) == values.Length)
                {
                    // The first three rows fit the designed height, and each later row adds 30
                    // pixels to the form. With 10 fields the last row closes at i+1 = 10, and 10/3
                    // = 3.33 > 3, so the form grows once.
                    if (Convert.ToDouble(i + 1) / 3 > 3)
                    {
                        this.Height += 30;
                    }
                    this.VipInfoPanel.Controls.Add(pan);
                }
            }

            // When IniInfo is called from InitForm, SetVipCanUpdate later replaces the btnOK state
            // set here.
            btnOK.Enabled = isModify;
            // The four summary labels copy values already shown on the retail form, not values
            // from the queried row.
            uLabelInfo1.ControlValue = objFormRetail.vipCardCodeLab.Value;
            uLabelInfo2.ControlValue = objFormRetail.VIPCustNameLab.Value;
            uLabelInfo3.ControlValue = objFormRetail.VIPLevel.Value;
            uLabelInfo4.ControlValue = objFormRetail.VIPPoint.Value;
            return true;
        }

        /// <summary>
        /// 初始化期效
        /// </summary>
        private void IniPointValidate()
        {
            // The validity page is shown when its XML node allows it or when point validity
            // control (VIPPointCtrlValidDate) is off. Otherwise it is taken out of the tab
            // control, and the loop removes the first matching page and stops.
            XmlNode nodeValidate = vipOprerate.baseInfoXml.SelectSingleNode("Root/VipConsumer/PointValidateDate ");
            if (Tools.GetBoolAttribute(nodeValidate as XmlElement, "IsDisplay") || (!Tools.GetBoolSysPara("VIPPointCtrlValidDate")))
            {
                //没有启用积分效期控制时，也显示期效
                this.uctValidate.Visible = true;
                // The Contains check keeps the page from being added twice.
                if (!this.tabVip.Controls.Contains(this.tabVipValidate))
                {
                    this.tabVip.Controls.Add(this.tabVipValidate);
                }
            }
            else
            {
                this.uctValidate.Visible = false;
                for (int i = 0; i < this.tabVip.Controls.Count; i++)
                {
                    if (this.tabVip.Controls[i] == this.tabVipValidate)
                    {
                        this.tabVip.Controls.RemoveAt(i);
                        break;
                    }
                }
            }
            // The grid is built whether or not the page is shown, and its last row is then
            // selected.
            this.uctValidate.VipConsumerID = this.VipID;
            this.uctValidate.InitGrid(vipOprerate.baseInfoXml);
            uctValidate.dgvValidate.SelectLastRow();
        }

        /// <summary>
        /// 初始化备注
        /// </summary>
        private void IniNote()
        {
            // Follows the same show-or-remove rule as the other pages, driven by the ConsumerNote
            // node's IsDisplay flag. The note control receives the current VipID before its grid
            // is built from the layout XML.
            XmlNode nodeRemark = vipOprerate.baseInfoXml.SelectSingleNode("Root/VipConsumer/ConsumerNote ");
            if (Tools.GetBoolAttribute(nodeRemark as XmlElement, "IsDisplay"))
            {
                this.uctNote.Visible = true;
                if (!this.tabVip.Controls.Contains(this.tabVipNote))
                {
                    this.tabVip.Controls.Add(this.tabVipNote);
                }
            }
            else
            {
                this.uctNote.Visible = false;
                for (int i = 0; i < this.tabVip.Controls.Count; i++)
                {
                    if (this.tabVip.Controls[i] == this.tabVipNote)
                    {
                        this.tabVip.Controls.RemoveAt(i);
                        break;
                    }
                }
            }
            this.uctNote.VipID = this.VipID;
            this.uctNote.InitGrid(vipOprerate.baseInfoXml);
            uctNote.dgvRemarkList.SelectLastRow();
        }

        /// <summary>
        /// 初始化消费明细
        /// </summary>
        public void IniConsumeList()
        {
            // Shows or removes the consumption list page according to the ConsumerList node, then
            // binds the list to the VIP and to a presell bill id.
            XmlNode nodeConsume = vipOprerate.baseInfoXml.SelectSingleNode("Root/VipConsumer/ConsumerList");
            VipID = objFormRetail.vipOperator.VipID;
            if (Tools.GetBoolAttribute(nodeConsume as XmlElement, "IsDisplay"))
            {
                this.VipConsumeList.Visible = true;
                // When the list page is missing but the note page is present, the page at index 1
                // is removed and the list and note pages are appended in that order, so the list
                // comes before the note.
                if (!this.tabVip.Contains(this.tabVipList))
                {
                    if (this.tabVip.Controls.Contains(this.tabVipNote))
                    {
                        this.tabVip.Controls.RemoveAt(1);

                        this.tabVip.Controls.Add(this.tabVipList);
                        this.tabVip.Controls.Add(this.tabVipNote);
                    }
                    else
                    {
                        this.tabVip.Controls.Add(this.tabVipList);
                    }
                }
            }
            else
            {
                this.VipConsumeList.Visible = false;
                for (int i = 0; i < this.tabVip.Controls.Count; i++)
                {
                    if (this.tabVip.Controls[i] == this.tabVipList)
                    {
                        this.tabVip.Controls.RemoveAt(i);
                        break;
                    }
                }
            }
            string billID = "";
            string val = "2,3,4,5,6";
            // val is searched as a substring, so presell states 2 to 6 match: state 3 finds "3",
            // while states 0 and 1 do not. Only in those states is the retail form's presell bill
            // id used.
            if (val.Contains(objFormRetail.ItemData.PresellState.ToString()))
            {
                billID = objFormRetail.ItemData.PresellBillID;
            }
            // An empty bill id is replaced by a new GUID, so PresellBillID is never empty when
            // Init runs.
            if (billID.Equals(""))
            {
                billID = Guid.NewGuid().ToString();
            }
            this.VipConsumeList.PresellBillID = billID;
            this.VipConsumeList.VipConsumerID = VipID;
            // Init runs before GridWidth and InitGrid, so the grid is built only after the control
            // has its ids.
            this.VipConsumeList.Init();
            this.VipConsumeList.GridWidth = this.Width;
            this.VipConsumeList.InitGrid(vipOprerate.baseInfoXml);
        }

        #region 余额及其相关数据
        /// <summary>
        /// 转义SQL字符串常量中的单引号
        /// </summary>
        private static string SqlQuote(string value)
        {
            // Doubles every single quote so that the value stays inside a '...' literal: a'b
            // becomes a''b. A null value becomes an empty string.
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Runs one SQL batch that returns four tables. Table 0 is the customer row joined to its
        /// store name; table 1 is the enabled user-defined VIP fields ordered by fchruid; table 2
        /// counts the operator's Authority rows for menu RM0200; table 3 counts this customer's
        /// rows in stores listed in StoreDefine. From these it derives the balance text and the
        /// ownership and edit flags. It returns the dataset, or null when no customer row exists
        /// offline.
        /// </summary>
        private System.Data.DataSet VIPData(ref string vipBalance, ref string VIPBalanceCode, ref bool isOwnerStore, ref bool isModify)
        {
            StringBuilder sbSql = new StringBuilder();
            sbSql.AppendFormat("select top 1  ViewVipConsumerList.*,ShipmentStoreDefine.fchrStoreName from ViewVipConsumerList WITH(NOLOCK) LEFT JOIN ShipmentStoreDefine WITH(NOLOCK) ON ViewVipConsumerList.fchrStoreID = ShipmentStoreDefine.fchrStoreDefineID  where fchrvipconsumerid ='{0}'", SqlQuote(this.VipID));
            sbSql.Append(" select fchrDicDbName,ftinDecimalDigits,fchrItem from RMUserDefBase WITH(NOLOCK)  where fchrClass='VIP客户' ");
            sbSql.Append(" and fbitUsed='1' order by fchruid;");
            sbSql.AppendFormat("select count(fintAutoid) from  Authority WITH(NOLOCK)  where  fchrid='{0}' ", SqlQuote(SysPara.GetString("操作员ID")));
            sbSql.Append(" and fchrmenuname in(select fchrmenuname from  Menu WITH(NOLOCK)  where fchrmenuname='RM0200');");
            sbSql.AppendFormat(" select count(*) from VIPConsumer WITH(NOLOCK)  where fchrStoreid in( select fchrStoredefineId from  dbo.StoreDefine WITH(NOLOCK) ) and fchrvipconsumerid ='{0}' ", SqlQuote(this.VipID));
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbSql.ToString());
            DataTable dt;
            string vipCard = "";
            double balance = 0.0;
            // Offline, the customer row comes from table 0, and the card code is read by a
            // separate Vipconsumer query.
            if (!VipOperate.VipOnLine)
            {
                dt = ds.Tables[0];
                if (dt.Rows.Count == 0)
                {
                    return null;
                }

                string get = string.Format("SELECT Vipconsumer.fchrvipconsumerid,fchrVipCards,Vipconsumer.fnarconsumername FROM Vipconsumer WITH(NOLOCK)   WHERE fchrvipconsumerid='{0}'", SqlQuote(this.VipID));
                DataTable tb_check = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, get);

                if (tb_check != null && tb_check.Rows.Count > 0)
                {
                    vipCard = Tools.GetStringColumnValue(tb_check.Rows[0]["fchrVipCards"]);
                }
                // The stored balance is used when online VIP is off or the discount model's
                // VipPoint is -1. Otherwise the point held in the model wins, for example one
                // placed there by btnOnlinePoint_Click.
                if (!UFIDA.Retail.Business.Common.VIPOnlineOperater.IsVIPOnline() || this.FormRetail.ModelDisInfo.VipPoint == -1)
                {
                    if (dt.Rows.Count > 0)
                    {
                        balance = Tools.GetDblColumnValue(dt.Rows[0]["flotPointBalance"]);
                    }
                }
                else
                {
                    balance = this.FormRetail.ModelDisInfo.VipPoint;
                }
                // A count of at least one in table 3 means the customer belongs to a store listed
                // in StoreDefine.
                if (ds.Tables[3].Rows.Count > 0)
                {
                    if (Tools.GetIntColumnValue(ds.Tables[3].Rows[0][0]) > 0)
                    {
                        isOwnerStore = true;
                    }
                    else
                    {
                        isOwnerStore = false;
                    }
                }
            }
            else
            {
                // Online mode rebuilds table 0 from VipOperate.dsVipInfo, copying every column
                // name, type and row, so later code sees the same table shape in both modes. The
                // first online row supplies the card, the balance and the store id that decides
                // ownership.
                ds.Tables[0].Columns.Clear();
                ds.Tables[0].Rows.Clear();
                for (int i = 0; i < VipOperate.dsVipInfo.Tables[0].Columns.Count; i++)
                {
                    ds.Tables[0].Columns.Add(VipOperate.dsVipInfo.Tables[0].Columns[i].ColumnName, VipOperate.dsVipInfo.Tables[0].Columns[i].DataType);
                }
                for (int i = 0; i < VipOperate.dsVipInfo.Tables[0].Rows.Count; i++)
                {
                    ds.Tables[0].Rows.Add(VipOperate.dsVipInfo.Tables[0].Rows[i].ItemArray);
                }
                dt = VipOperate.dsVipInfo.Tables[0];
                vipCard = Tools.GetStringColumnValue(dt.Rows[0]["fchrVipCards"]); ;
                balance = Tools.GetDblColumnValue(dt.Rows[0]["flotPointBalance"]);//会员主档积分
                if (Tools.GetStringColumnValue(dt.Rows[0]["fchrStoreID"]) == Tools.GetStringSysPara("StoreId"))
                {
                    isOwnerStore = true;
                }
                else
                {
                    isOwnerStore = false;
                }
            }
            // Rounds to VIPPointDecimalDigits places; 12.3456 with 2 digits gives 12.35.
            balance = Math.Round(balance, Tools.GetIntSysPara("VIPPointDecimalDigits")); ;

            string vipCode = vipCard;
            // vipBalance holds the balance text on its own. VIPBalanceCode is that text plus the
            // card code when a card is known.
            VIPBalanceCode = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0220, balance.ToString(SysPara.FormatVIPPoint()));
            vipBalance = VIPBalanceCode;
            if (!string.IsNullOrEmpty(vipCode))
            {
                VIPBalanceCode = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0221, VIPBalanceCode, vipCode);
            }
            // Editing needs both a positive RM0200 authority count and ownership. If table 2 has
            // no rows, isModify keeps the value the caller passed in.
            if (ds.Tables[2].Rows.Count > 0)
            {
                if (Tools.GetIntColumnValue(ds.Tables[2].Rows[0][0]) > 0 && isOwnerStore != false)
                {
                    isModify = true;
                }
                else
                {
                    isModify = false;
                }
            }
            return ds;
        }
        #endregion
        #region SetVipCustomer
        /// <summary>
        /// Walks every child of Root/VipConsumer/BaseInfo and decides for each field whether it is
        /// shown. It reads and formats the field's value from the customer row and appends a
        /// caption/value pair through RES_STR_INFO_0340: user-defined fields go to vipDefine, all
        /// others to vipBaseInfo. For presell states 1 and 2 it also fills the delivery address and
        /// receiver on the retail voucher.
        /// </summary>
        private void SetVipCustomer(DataTable objVipConsumer, DataTable objVipUserDef, bool isOwnerStore, ref string vipBaseInfo, ref string vipDefine, ref string vipConsumerName)
        {
            XmlNode nodeBase = vipOprerate.baseInfoXml.SelectSingleNode("/Root/VipConsumer/BaseInfo");
            XmlNode nodeLoop = null;
            bool isDiplay = false, tempDiplay = false;
            string caption = "", defCaption = "", decimalDigits = "", mappingName = "", value = "", format = "", dataType = "";
            StringBuilder builder = new StringBuilder();
            StringBuilder builder2 = new StringBuilder();

            for (int i = 0; i < nodeBase.ChildNodes.Count; i++)
            {
                nodeLoop = nodeBase.ChildNodes[i];
                caption = Tools.GetStringAttribute(nodeLoop as XmlElement, "Caption");
                isDiplay = Tools.GetBoolAttribute(nodeLoop as XmlElement, "IsDisplay");

                // When VIPInfoOnlyDigStore is on and the customer was registered at another store,
                // a field whose caption appears in the contact caption list is hidden. The test is
                // a substring search, so an empty caption also matches.
                if (SysPara.GetBoolean("VIPInfoOnlyDigStore") && 
                    (!Tools.GetStringColumnValue(objVipConsumer.Rows[0]["fchrStoreID"]).Equals(UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId")))
                    && "固定电话移动电话电子邮箱邮政编码通信地址".IndexOf(caption) != -1)
                {
                    //如果打开非营业机构查看VIP客户资料开关后，再判断查看的会员不是登记会员的营业机构，不显示固定敏感信息
                    isDiplay = false;
                }

                // Mapping names and data types are lowercased so they compare with the lowercased
                // column and dictionary names. SysFormat expands the Format code.
                mappingName = Tools.GetStringAttribute(nodeLoop as XmlElement, "MappingName").ToLower();
                format = SysFormat(Tools.GetStringAttribute(nodeLoop as XmlElement, "Format"));
                dataType = Tools.GetStringAttribute(nodeLoop as XmlElement, "DataType").ToLower();
                // A user-defined field is shown only when SetDefInfo finds its definition. The
                // field then maps to its "name" column, and the definition's caption replaces the
                // XML caption when the XML would hide the field. The field becomes visible, and a
                // decimal field uses a format built from the definition's digit count.
                if (mappingName.Contains("fchrvipcusdefine"))
                {
                    tempDiplay = false;
                    SetDefInfo(objVipUserDef, ref mappingName, ref decimalDigits, out defCaption, out tempDiplay);
                    if (!tempDiplay)
                    {
                        continue;
                    }
                    if (tempDiplay && !isDiplay)
                    {
                        caption = defCaption;
                    }
                    isDiplay = tempDiplay;
                    if (dataType.Equals("decimal") && !decimalDigits.Equals(""))
                    {
                        format = DecimalToFormat(decimalDigits);
                    }
                }
                // A field is skipped when its mapped column is missing from the customer row or
                // its value is empty.
                if (isDiplay && objVipConsumer.Columns.Contains(mappingName))
                {
                    value = Tools.GetStringColumnValue(objVipConsumer.Rows[0][mappingName]);
                    if (!value.Equals(""))
                    {
                        //联系方式字段需解密
                        #region 修改会员信息加密传输
                        if (mappingName.Equals("fnarphone") 
                            || mappingName.Equals("fnarmobilephone") 
                            || mappingName.Equals("fnaremail")  
                            || mappingName.Equals("fnaraddress") 
                            || mappingName.Equals("fnarpostalcode")
                            )
                        {
                            // For own-store customers, DataDecrypt returns the value unchanged.
                            value = DataDecrypt(value, isOwnerStore);
                            // The voucher's delivery address is also overwritten when it was taken
                            // from a customer earlier (type 1), so only a manually entered address
                            // survives.
                            if (objFormRetail.ItemData.PresellState == 1 
                                || objFormRetail.ItemData.PresellState == 2)
                            {
                                if (mappingName.Equals("fnaraddress"))
                                {
                                    //如果【送货地址】为空时取会员地址
                                    if (objFormRetail.ModelRetailVouch.DELIVERADD == null
                                        || objFormRetail.ModelRetailVouch.DELIVERADD.Equals("")
                                        || objFormRetail.ModelRetailVouch.PreSellDeliverType == 1)
                                    {
                                        objFormRetail.ModelRetailVouch.DELIVERADD = value;
                                        objFormRetail.ModelRetailVouch.PreSellDeliverType = 1;//这时候改为 1 表示是从会员中取出来信息
                                    }
                                }
                            }
                        }
                        #endregion
                        //如果为整数会出现汉字或其它无法转换的情况，转成数字的类型是为了能够转换格式化格式
                        value = SetValue(value, format, dataType);
                        // Same rule for the receiver name, applied after formatting; a name taken
                        // from a customer earlier (type 1) is overwritten.
                        if (objFormRetail.ItemData.PresellState == 1
                                || objFormRetail.ItemData.PresellState == 2)
                        {
                            if (mappingName.Equals("fnarconsumername"))
                            {
                                //如果【收货人】为空时取会员名称
                                if (objFormRetail.ModelRetailVouch.CUSPERSON == null
                                    || objFormRetail.ModelRetailVouch.CUSPERSON.Equals("")
                                    || objFormRetail.ModelRetailVouch.PreSellCusPersonType == 1)
                                {
                                    objFormRetail.ModelRetailVouch.CUSPERSON = value;
                                    objFormRetail.ModelRetailVouch.PreSellCusPersonType = 1;//这时候改为 1 表示是从会员中取出来信息
                                }
                            }
                        }
                        // The name pair is also kept separately in vipConsumerName and is still
                        // added to vipBaseInfo below.
                        if (mappingName.Contains("fnarconsumername"))
                        {
                            vipConsumerName = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0341, caption, value);
                        }
                        if (mappingName.Contains("fchrvipcusdefine"))
                        {
                            builder2.AppendFormat(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0340, caption, value);
                        }
                        else
                        {
                            builder.AppendFormat(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0340, caption, value);
                        }
                    }
                }
            }
            // TrimEnd drops any trailing commas and spaces left by the last appended pair.
            vipBaseInfo = builder.ToString().TrimEnd(", ".ToCharArray());
            vipDefine = builder2.ToString().TrimEnd(", ".ToCharArray());
        }
        /// <summary>
        /// 获取系统格式串
        /// </summary>
        public string SysFormat(string format)
        {
            // Any other string, including an empty one, is returned unchanged. SetValue then uses
            // it directly as a .NET format string, and an empty result leaves values unformatted.
            if (format.Equals("M"))
            {
                return SysPara.FormatMoney();
            }
            else if (format.Equals("P"))
            {
                return SysPara.FormatPrice();
            }
            else if (format.Equals("Q"))
            {
                return SysPara.FormatQuantity();
            }
            else if (format.Equals("T"))
            {
                return SysPara.FormatDateTime();
            }
            else if (format.Equals("D"))
            {
                return SysPara.FormatDate();
            }
            else
            {
                return format;
            }
            //"M=money;P=Price;Q=quantity;T=Datetime;D=Date";
        }

        /// <summary>
        /// 补齐自定义项信息
        /// </summary>
        /// <param name="objTVipDef">自定义项</param>
        private void SetDefInfo(DataTable objTVipDef, ref string mappingName, ref string decimalDigits, out string caption, out bool isDiplay)
        {
            // The outputs start out hidden with an empty caption, so the caller skips a mapping
            // that is not user-defined or has no matching enabled definition.
            caption = "";
            isDiplay = false;
            if (!mappingName.Contains("fchrvipcusdefine"))
            {
                return;
            }
            string dictionaryColName = "";
            for (int j = 0; j < objTVipDef.Rows.Count; j++)
            {
                dictionaryColName = Tools.GetStringColumnValue(objTVipDef.Rows[j]["fchrDicDbName"]).ToLower();
                // Matching uses the lowercased fchrDicDbName. On a match the mapping gets the
                // suffix "name", so fchrvipcusdefine1 becomes fchrvipcusdefine1name, and the first
                // match ends the search.
                if (mappingName.Equals(dictionaryColName))
                {
                    mappingName = mappingName + "name";
                    decimalDigits = Tools.GetStringColumnValue(objTVipDef.Rows[j]["ftinDecimalDigits"]);
                    caption = Tools.GetStringColumnValue(objTVipDef.Rows[j]["fchrItem"]);
                    isDiplay = true;
                    return;
                }
            }
        }

        /// <summary>
        /// 根据小数位数字符串，返回相应的格式化格式
        /// </summary>
        /// <param name="decimalDigits">小数位数</param>
        /// <returns>相应的格式化格式</returns>
        private string DecimalToFormat(string decimalDigits)
        {
            // "2" gives "#0.00" and "0" gives "#0."; null or empty gives "#0". A digit string that
            // is not a number makes Convert.ToInt32 throw.
            if (decimalDigits == null || decimalDigits == "")
            {
                return "#0";
            }
            string format = "#0.";
            for (int i = 0, j = Convert.ToInt32(decimalDigits); i < j; i++)
            {
                format += "0";
            }
            return format;
        }

        /// <summary>
        /// 获取格式化后的单元格值
        /// </summary>
        /// <param name="cellValue"></param>
        /// <param name="format"></param>
        /// <param name="dataType"></param>
        /// <returns></returns>
        private string SetValue(string cellValue, string format, string dataType)
        {
            // Empty values and empty formats pass through unchanged. Only datetime and decimal
            // types are parsed and reformatted; other types keep the raw text.
            if (cellValue.Equals(""))
            {
                return cellValue;
            }
            if (format.Equals(""))
            {
                return cellValue;
            }
            dataType = dataType.ToLower();
            switch (dataType)
            {
                case "datetime":
                    cellValue = Tools.GetDateTime(cellValue).ToString(format);
                    break;
                case "decimal":
                    // Decimal 3.5 with format #0.00 becomes 3.50.
                    cellValue = Tools.GetDblColumnValue(cellValue).ToString(format);
                    break;
                default:
                    break;
            }

            return cellValue;
        }

        private string DataDecrypt(string password, bool isOwnerStore)
        {
            string strPassword = password;
            // Own-store values are returned as stored. For other stores the value goes through
            // DESCryptoServiceHelper.Decrypt, and if that throws, the stored text is shown
            // unchanged.
            if (isOwnerStore)
            {
                return strPassword;
            }
            else
            {
                try
                {
                    strPassword = DESCryptoServiceHelper.Decrypt(password);
                }
                catch
                {
                    strPassword = password;
                }
            }
            return strPassword;
        }
        #endregion

        private void tabVip_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Reloads the consumption list under a wait cursor when its page is selected.
            // Exceptions from the load are swallowed, so the cursor is always reset.
            if (tabVip.SelectedTab.Name == "tabVipList")
            {
                this.tabVip.Cursor = Cursors.WaitCursor;
                try
                {
                    if (vipOprerate != null)
                    {
                        IniConsumeList();
                    }
                }
                catch
                {

                }
                this.tabVip.Cursor = Cursors.Default;


            }
        }

        /// <summary>
        /// 线上获取积分
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOnlinePoint_Click(object sender, EventArgs e)
        {
            // The fetch runs only when the discount model has a WechatID; with an empty id the
            // click does nothing.
            if (!string.IsNullOrEmpty(this.objFormRetail.objMdlDisInfo.WechatID))
            {
                double integral = 0.0;
                string errorInfo = string.Empty;
                int result = UFIDA.Retail.Business.Common.VIPOnlineOperater.GetOnlinePoint(this.objFormRetail.objMdlDisInfo.WechatID,
                    this.objFormRetail.objMdlDisInfo.VipConsumerID, ref integral, ref errorInfo);
                // A result of 0 means success. The point is written to this form's label, to the
                // discount model's VipPoint (which VIPData then prefers over the stored balance)
                // and to the retail form's point label.
                if (result == 0)
                {
                    this.uLabelInfo4.ControlValue = integral.ToString(SysPara.FormatVIPPoint());
                    this.FormRetail.ModelDisInfo.VipPoint = integral;
                    this.objFormRetail.VIPPoint.Value = integral.ToString(SysPara.FormatVIPPoint());
                }
                else if (!string.IsNullOrEmpty(errorInfo))
                {
                    // For a non-zero result, errorInfo is shown when present, and a generic
                    // message otherwise.
                    RetailMessageBox.ShowExclamation(errorInfo);
                    return;
                }
                else
                {
                    RetailMessageBox.ShowExclamation("在线获取积分出现未知错误！");
                    return;
                }
            }
        }

        /// <summary>
        /// 修改
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btUpdate_Click(object sender, EventArgs e)
        {
            // The VIP card and id come from the VIP discount node of the discount model and are
            // passed to the modal editor.
            string vipCode = Tools.GetStringColumnValue(objFormRetail.objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号"));
            string vipId = Tools.GetStringColumnValue(objFormRetail.objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VipConsumerID"));

            frmVIPConsumerInfoModify frmInfo = new frmVIPConsumerInfoModify();
            frmInfo.VIPCode = vipCode;
            frmInfo.VIPID = vipId;
            frmInfo.FormRetail = this.objFormRetail;
            // ShowDialog blocks until the editor closes. The profile rows are then cleared and the
            // height reset to 323 so that rows added by IniInfo do not pile up, and
            // InitForm(false) rebuilds the profile without reloading notes.
            frmInfo.ShowDialog(objFormRetail);
            this.VipInfoPanel.Controls.Clear();
            this.Height = 323;
            this.InitForm(false);
        }

        /// <summary>
        /// 取消
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btExit_Click(object sender, EventArgs e)
        {
            // Pending note changes are written before the form closes.
            SaveNote();
            this.Close();
        }

        /// <summary>
        /// 保存备注
        /// </summary>
        public void SaveNote()
        {
            // uctNote supplies the update SQL. A blank string means there is nothing to save;
            // otherwise it runs against SysPara.ConnectionString.
            string updateRemarkSQL = uctNote.UpdateSQL;
            if (updateRemarkSQL.Trim().Equals(""))
            {
                return;
            }
            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, updateRemarkSQL);
        }

        #region 界面显示处理
        //选中标签页
        private void tabVip_SelectionChanged(Crownwood.DotNetMagic.Controls.TabControl sender, Crownwood.DotNetMagic.Controls.TabPage oldPage, Crownwood.DotNetMagic.Controls.TabPage newPage)
        {
            // Acts only on a real switch between two pages. For the list, note and validity pages
            // the matching layout XML node must allow display. If it does not, an information
            // message is shown and the selection is moved back to the old page.
            if (oldPage != null && newPage != null)
            {
                if (tabVip.SelectedTab.Name == "tabVipList")
                {
                    XmlNode nodeConsume = vipOprerate.baseInfoXml.SelectSingleNode("Root/VipConsumer/ConsumerList");
                    if (!Tools.GetBoolAttribute(nodeConsume as XmlElement, "IsDisplay"))
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0332);
                        newPage.Selected = false;
                        oldPage.Selected = true;
                        return;
                    }
                    this.tabVip.Cursor = Cursors.WaitCursor;
                    try
                    {
                        if (vipOprerate != null)
                        {
                            IniConsumeList();
                        }
                    }
                    catch
                    {

                    }
                    this.tabVip.Cursor = Cursors.Default;
                    this.tabVipList.Visible = true;
                    this.tabVipInfo.Visible = false;
                    this.tabVipNote.Visible = false;
                }
                else if (tabVip.SelectedTab.Name == "tabVipInfo")
                {

                    this.tabVipList.Visible = false;
                    this.tabVipInfo.Visible = true;
                    this.tabVipNote.Visible = false;

                }
                else if (tabVip.SelectedTab.Name == "tabVipNote")
                {
                    XmlNode nodeRemark = vipOprerate.baseInfoXml.SelectSingleNode("Root/VipConsumer/ConsumerNote");
                    if (!Tools.GetBoolAttribute(nodeRemark as XmlElement, "IsDisplay"))
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0333);
                        newPage.Selected = false;
                        oldPage.Selected = true;
                        return;
                    }
                    this.tabVipList.Visible = false;
                    this.tabVipInfo.Visible = false;
                    this.tabVipNote.Visible = true;
                    // When the note grid has a colDelete column, the cell in its last row is
                    // cleared on every visit.
                    if (uctNote.dgvRemarkList.Columns.Contains("colDelete"))
                    {
                        uctNote.dgvRemarkList.Rows[uctNote.dgvRemarkList.Rows.Count - 1].Cells["colDelete"].Value = null;
                    }
                }
                else if (tabVip.SelectedTab.Name == "tabVipValidate")
                {
                    XmlNode nodeValidate = vipOprerate.baseInfoXml.SelectSingleNode("Root/VipConsumer/PointValidateDate");
                    if (!Tools.GetBoolAttribute(nodeValidate as XmlElement, "IsDisplay"))
                    {
                        RetailMessageBox.ShowInformation("不允许查看积分效期！");
                        newPage.Selected = false;
                        oldPage.Selected = true;
                        return;
                    }
                    // The validity page is rebuilt on every visit.
                    this.IniPointValidate();
                    this.tabVipList.Visible = false;
                    this.tabVipInfo.Visible = false;
                    this.tabVipNote.Visible = false;
                    this.tabVipValidate.Visible = true;
                }
            }
        }
        #endregion

        /// <summary>
        /// Behaves like the cancel button: saves notes, then closes.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            SaveNote();
            this.Close();
        }

        private void FormVipInfo_Shown(object sender, EventArgs e)
        {
            // On touch panels a numeric soft keyboard opens at the form's left edge, just below
            // its bottom, and this window is registered as its parent. FormVipInfo_FormClosed
            // removes that registration.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point loc = this.Location;
                //打开软键盘,定位到会员信息窗口下方
                UFIDA.Retail.TouchKeys.KeyboardControl.OpenKeyboard(loc.X, this.Location.Y + this.Height, true,
                    UFIDA.Retail.TouchKeys.InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                UFIDA.Retail.TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
        }

        private void FormVipInfo_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Removes the handle added in FormVipInfo_Shown, under the same IsTouchPanel
            // condition.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                UFIDA.Retail.TouchKeys.KeyboardControl.RemoveParentHandle(this.Handle);
            }
        }
    }

}

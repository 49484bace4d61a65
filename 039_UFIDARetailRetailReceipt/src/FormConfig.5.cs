/*
 * Builds the settings dialog's controls in code: ten top-level tab pages, added in a fixed order.
 * Small helpers name, place, size and attach each control to its parent in one call. The grid,
 * key, VIP and promotion pages share handlers such as btUp_Click, btGridFirst_Click and
 * tree_BeforeSelect, so changing one handler changes all of those pages. Each colour button stores
 * its swatch label in Tag.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 单据设置窗体的控件：页签依次为网格列、功能键、颜色、VIP、标志、商品按钮、字体、常用商品、
    /// 商品类别、促销网格；各页的文字由 ApplyUIText 设置。
    /// </summary>
    public partial class FormConfig : System.Windows.Forms.Form
    {
        /// <summary>
        /// Layout is suspended while the controls are built and resumed without forcing a layout
        /// pass. btnAlternatingColor first gets btnGridColor_Click from GridBtn, and that handler
        /// is then swapped for btnAlternatingColor_Click.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.btOK = new Button(); this.btExit = new Button(); this.btExport = new Button(); this.btImport = new Button();
            this.btResumeDefault = new Button();
            this.tabSetBool = new TabControl();
            this.tabPage1 = new TabPage(); this.tabKey = new TabPage(); this.tabPage3 = new TabPage(); this.tabPage4 = new TabPage();
            this.tabPage2 = new TabPage(); this.tabPageItem = new TabPage(); this.tabPage5 = new TabPage(); this.tabPage6 = new TabPage();
            this.tabItemType = new TabPage(); this.tabPage8 = new TabPage(); this.tabPage9 = new TabPage();
            this.tabControl1 = new TabControl(); this.tabVoch = new TabPage(); this.tabGet = new TabPage();
            this.tabControl2 = new TabControl();
            this.ingTree = new ImageList(this.components);
            this.toolTip1 = new ToolTip(this.components); this.toolTip2 = new ToolTip(this.components);
            this.toolTip3 = new ToolTip(this.components); this.toolTip4 = new ToolTip(this.components);

            this.SuspendLayout();
            this.ingTree.ImageSize = new Size(16, 16);
            this.ingTree.Images.Add(new Bitmap(16, 16));
            this.ingTree.Images.Add(new Bitmap(16, 16));

            #region 网格列
            this.trColumn = Tree(tabPage1, "trColumn", 8, 8, 220, 400);
            this.trColumn.AfterSelect += new TreeViewEventHandler(this.trColumn_AfterSelect);
            this.trColumn.BeforeSelect += new TreeViewCancelEventHandler(this.tree_BeforeSelect);
            this.groupBox1 = Group(tabPage1, "groupBox1", 240, 8, 470, 200);
            this.label1 = Lbl(groupBox1, "label1", 12, 24); this.txtCaption = Txt(groupBox1, "txtCaption", 110, 22, 200);
            this.label2 = Lbl(groupBox1, "label2", 12, 54); this.txtWidth = Txt(groupBox1, "txtWidth", 110, 52, 80);
            this.txtWidth.KeyPress += new KeyPressEventHandler(this.txtWidth_KeyPress);
            this.txtWidth.TextChanged += new EventHandler(this.txtWidth_TextChanged);
            this.label3 = Lbl(groupBox1, "label3", 12, 84); this.cbAlign = Combo(groupBox1, "cbAlign", 110, 82, 120);
            this.label4 = Lbl(groupBox1, "label4", 12, 114); this.cbIsDisplay = Chk(groupBox1, "cbIsDisplay", 110, 112);
            this.label5 = Lbl(groupBox1, "label5", 12, 144); this.lbMappingName = Lbl(groupBox1, "lbMappingName", 110, 144);
            this.lbMappingName.Width = 300;
            this.groupBox3 = Group(tabPage1, "groupBox3", 240, 216, 470, 120);
            this.label32 = Lbl(groupBox3, "label32", 12, 24); this.cbIsDisplayGrid = Chk(groupBox3, "cbIsDisplayGrid", 110, 22);
            this.label33 = Lbl(groupBox3, "label33", 12, 54); this.txtCap = Txt(groupBox3, "txtCap", 110, 52, 200);
            this.lbInner = Txt(groupBox3, "lbInner", 110, 82, 200); this.lbInner.ReadOnly = true;
            this.btUp = Btn(tabPage1, "btUp", 240, 350, this.btUp_Click); this.btDown = Btn(tabPage1, "btDown", 330, 350, this.btDown_Click);
            this.btGridFirst = Btn(tabPage1, "btGridFirst", 420, 350, this.btGridFirst_Click);
            this.btGridEnd = Btn(tabPage1, "btGridEnd", 510, 350, this.btGridEnd_Click);
            #endregion

            #region 功能键
            this.tabControl1.Controls.Add(this.tabVoch); this.tabControl1.Controls.Add(this.tabGet);
            Place(tabKey, this.tabControl1, "tabControl1", 8, 8, 240, 400);
            this.tabControl1.SelectedIndexChanged += new EventHandler(this.tabControl1_SelectedIndexChanged);
            this.trKey = Tree(tabVoch, "trKey", 0, 0, 0, 0); this.trKey.Dock = DockStyle.Fill; this.trKey.ImageList = this.ingTree;
            this.trKey.AfterSelect += new TreeViewEventHandler(this.trKey_AfterSelect);
            this.trKey.BeforeSelect += new TreeViewCancelEventHandler(this.tree_BeforeSelect);
            this.trGatKey = Tree(tabGet, "trGatKey", 0, 0, 0, 0); this.trGatKey.Dock = DockStyle.Fill; this.trGatKey.ImageList = this.ingTree;
            this.trGatKey.AfterSelect += new TreeViewEventHandler(this.trGatKey_AfterSelect);
            this.trGatKey.BeforeSelect += new TreeViewCancelEventHandler(this.Gettree_BeforeSelect);
            this.groupBox2 = Group(tabKey, "groupBox2", 256, 8, 460, 300);
            this.label14 = Lbl(groupBox2, "label14", 12, 24); this.txtName = Txt(groupBox2, "txtName", 110, 22, 220);
            this.label12 = Lbl(groupBox2, "label12", 12, 54); this.textBox1 = Txt(groupBox2, "textBox1", 110, 52, 220);
            this.label7 = Lbl(groupBox2, "label7", 12, 84); this.textBox2 = Txt(groupBox2, "textBox2", 110, 82, 220);
            this.label8 = Lbl(groupBox2, "label8", 12, 114); this.textBox3 = Txt(groupBox2, "textBox3", 110, 112, 220);
            this.label9 = Lbl(groupBox2, "label9", 12, 144); this.txtKey = Txt(groupBox2, "txtKey", 110, 142, 220);
            this.txtKey.KeyPress += new KeyPressEventHandler(this.txtKey_KeyPress);
            this.txtKey.MouseMove += new MouseEventHandler(this.txtKey_MouseMove);
            this.label13 = Lbl(groupBox2, "label13", 12, 174); this.ckKeyIsUsed = Chk(groupBox2, "ckKeyIsUsed", 110, 172);
            this.label16 = Lbl(groupBox2, "label16", 12, 204); this.txtCommand = Txt(groupBox2, "txtCommand", 110, 202, 220);
            this.btCommand = Btn(groupBox2, "btCommand", 340, 200, this.btCommand_Click);
            this.lbKeyCommand = Lbl(groupBox2, "lbKeyCommand", 12, 234); this.cbKeyCommand = Chk(groupBox2, "cbKeyCommand", 110, 232);
            this.label18 = Lbl(groupBox2, "label18", 12, 264); this.label18.Width = 420;
            this.btAdd = Btn(tabKey, "btAdd", 256, 320, this.btAdd_Click); this.btDelete = Btn(tabKey, "btDelete", 346, 320, this.btDelete_Click);
            this.btKeyUp = Btn(tabKey, "btKeyUp", 256, 356, this.btUp_Click); this.btKeyDown = Btn(tabKey, "btKeyDown", 346, 356, this.btDown_Click);
            this.btKeyFirst = Btn(tabKey, "btKeyFirst", 436, 356, this.btGridFirst_Click);
            this.btKeyEnd = Btn(tabKey, "btKeyEnd", 526, 356, this.btGridEnd_Click);
            #endregion

            #region 颜色
            this.groupBox11 = Group(tabPage3, "groupBox11", 8, 8, 700, 90);
            this.label11 = Lbl(groupBox11, "label11", 12, 26); this.lbForeColor = Swatch(groupBox11, "lbForeColor", 110, 24, this.btBackColor_Click);
            this.btForeColor = Btn(groupBox11, "btForeColor", 160, 22, this.btBackColor_Click); this.btForeColor.Tag = this.lbForeColor;
            this.label15 = Lbl(groupBox11, "label15", 300, 26); this.lbBackColor = Swatch(groupBox11, "lbBackColor", 400, 24, this.btBackColor_Click);
            this.btBackColor = Btn(groupBox11, "btBackColor", 450, 22, this.btBackColor_Click); this.btBackColor.Tag = this.lbBackColor;
            this.groupBox10 = Group(tabPage3, "groupBox10", 8, 108, 700, 260);
            this.label22 = Lbl(groupBox10, "label22", 12, 26); this.lblCaptionForeColor = GridSwatch(groupBox10, "lblCaptionForeColor", 110, 24);
            this.btnCaptionForeColor = GridBtn(groupBox10, "btnCaptionForeColor", 160, 22, this.lblCaptionForeColor);
            this.label30 = Lbl(groupBox10, "label30", 300, 26); this.lblCaptionBackColor = GridSwatch(groupBox10, "lblCaptionBackColor", 400, 24);
            this.btnCaptionBackColor = GridBtn(groupBox10, "btnCaptionBackColor", 450, 22, this.lblCaptionBackColor);
            this.label23 = Lbl(groupBox10, "label23", 12, 66); this.lblDefaultRowForeColor = GridSwatch(groupBox10, "lblDefaultRowForeColor", 110, 64);
            this.btnDefaultRowForeColor = GridBtn(groupBox10, "btnDefaultRowForeColor", 160, 62, this.lblDefaultRowForeColor);
            this.label31 = Lbl(groupBox10, "label31", 300, 66); this.lblDefaultRowBackColor = GridSwatch(groupBox10, "lblDefaultRowBackColor", 400, 64);
            this.btnDefaultRowBackColor = GridBtn(groupBox10, "btnDefaultRowBackColor", 450, 62, this.lblDefaultRowBackColor);
            this.label24 = Lbl(groupBox10, "label24", 12, 106); this.lblAlternatingForeColor = GridSwatch(groupBox10, "lblAlternatingForeColor", 110, 104);
            this.btnAlternatingForeColor = GridBtn(groupBox10, "btnAlternatingForeColor", 160, 102, this.lblAlternatingForeColor);
            this.label25 = Lbl(groupBox10, "label25", 300, 106); this.lblAlternatingColor = GridSwatch(groupBox10, "lblAlternatingColor", 400, 104);
            this.btnAlternatingColor = GridBtn(groupBox10, "btnAlternatingColor", 450, 102, this.lblAlternatingColor);
            this.btnAlternatingColor.Click -= new EventHandler(this.btnGridColor_Click);
            this.btnAlternatingColor.Click += new EventHandler(this.btnAlternatingColor_Click);
            this.label28 = Lbl(groupBox10, "label28", 12, 146); this.lblSelectionForeColor = GridSwatch(groupBox10, "lblSelectionForeColor", 110, 144);
            this.btnSelectionForeColor = GridBtn(groupBox10, "btnSelectionForeColor", 160, 142, this.lblSelectionForeColor);
            this.label29 = Lbl(groupBox10, "label29", 300, 146); this.lblSelectionColor = GridSwatch(groupBox10, "lblSelectionColor", 400, 144);
            this.btnSelectionColor = GridBtn(groupBox10, "btnSelectionColor", 450, 142, this.lblSelectionColor);
            #endregion

            #region VIP
            this.trVIP = Tree(tabPage4, "trVIP", 8, 8, 220, 360);
            this.trVIP.AfterSelect += new TreeViewEventHandler(this.trVIP_AfterSelect);
            this.trVIP.BeforeSelect += new TreeViewCancelEventHandler(this.tree_BeforeSelect);
            this.label20 = Lbl(tabPage4, "label20", 8, 376); this.label20.Width = 220;
            this.groupBox5 = Group(tabPage4, "groupBox5", 240, 8, 470, 130);
            this.label26 = Lbl(groupBox5, "label26", 12, 24); this.txtVipCaption = Txt(groupBox5, "txtVipCaption", 110, 22, 200);
            this.label27 = Lbl(groupBox5, "label27", 12, 54); this.ckVipIsDisplay = Chk(groupBox5, "ckVipIsDisplay", 110, 52);
            this.label17 = Lbl(groupBox5, "label17", 12, 84); this.lbVipMappingName = Lbl(groupBox5, "lbVipMappingName", 110, 84);
            this.lbVipMappingName.Width = 300;
            this.groupBox4 = Group(tabPage4, "groupBox4", 240, 146, 470, 56);
            this.chkVIPDisply = Chk(groupBox4, "chkVIPDisply", 12, 22); this.chkVIPDisply.Width = 400;
            this.chkVIPDisply.CheckedChanged += new EventHandler(this.chkVIPDisply_CheckedChanged);
            this.groupBox6 = Group(tabPage4, "groupBox6", 240, 210, 470, 150);
            this.label6 = Lbl(groupBox6, "label6", 12, 24); this.label6.Width = 420;
            this.label6.MouseEnter += new EventHandler(this.label6_MouseEnter);
            this.chkAutoPopVipImport = Chk(groupBox6, "chkAutoPopVipImport", 12, 50); this.chkAutoPopVipImport.Width = 200;
            this.chkAutoPopVipImport.CheckedChanged += new EventHandler(this.chkAutoPopVipImport_CheckedChanged);
            this.chkVIPList = Chk(groupBox6, "chkVIPList", 230, 50); this.chkVIPList.Width = 200;
            this.chkVIPList.CheckedChanged += new EventHandler(this.chkVIPList_CheckedChanged);
            this.chkVIPList.MouseEnter += new EventHandler(this.chkVIPList_MouseEnter);
            this.ckNote = Chk(groupBox6, "ckNote", 12, 80); this.ckNote.Width = 200;
            this.ckNote.CheckedChanged += new EventHandler(this.ckNote_CheckedChanged);
            this.chkValidate = Chk(groupBox6, "chkValidate", 230, 80); this.chkValidate.Width = 200;
            this.chkValidate.CheckedChanged += new EventHandler(this.chkValidate_CheckedChanged);
            this.btVIPUp = Btn(tabPage4, "btVIPUp", 240, 370, this.btUp_Click); this.btVIPDown = Btn(tabPage4, "btVIPDown", 330, 370, this.btDown_Click);
            this.btVipFirst = Btn(tabPage4, "btVipFirst", 420, 370, this.btGridFirst_Click);
            this.btVipEnd = Btn(tabPage4, "btVipEnd", 510, 370, this.btGridEnd_Click);
            #endregion

            #region 标志
            this.groupBox7 = Group(tabPage2, "groupBox7", 8, 8, 700, 330);
            this.panel1 = new Panel();
            Place(groupBox7, this.panel1, "panel1", 12, 22, 676, 296);
            this.panel1.Paint += new PaintEventHandler(this.panel1_Paint);
            this.picLog = new PictureBox();
            Place(panel1, this.picLog, "picLog", 0, 0, 0, 0);
            this.picLog.Dock = DockStyle.Fill;
            this.picLog.SizeMode = PictureBoxSizeMode.Zoom;
            this.btReplacing = Btn(tabPage2, "btReplacing", 8, 350, this.btReplacing_Click);
            this.btResume = Btn(tabPage2, "btResume", 98, 350, this.btResume_Click);
            #endregion

            #region 商品按钮
            this.treeItems = Tree(tabPageItem, "treeItems", 8, 8, 200, 400);
            this.treeItems.AfterSelect += new TreeViewEventHandler(this.treeItems_AfterSelect);
            this.groupBox8 = Group(tabPageItem, "groupBox8", 216, 8, 494, 190);
            this.label19 = Lbl(groupBox8, "label19", 12, 24); this.txtButtonWidth = Txt(groupBox8, "txtButtonWidth", 110, 22, 60);
            this.txtButtonWidth.TextChanged += new EventHandler(this.txtButtonWidth_TextChanged);
            this.lbl2 = Lbl(groupBox8, "lbl2", 190, 24); this.txtButtonHeight = Txt(groupBox8, "txtButtonHeight", 290, 22, 60);
            this.txtButtonHeight.TextChanged += new EventHandler(this.txtButtonWidth_TextChanged);
            this.label21 = Lbl(groupBox8, "label21", 12, 54); this.txtButtonMargin = Txt(groupBox8, "txtButtonMargin", 110, 52, 60);
            this.txtButtonMargin.TextChanged += new EventHandler(this.txtButtonWidth_TextChanged);
            this.lblLines = Lbl(groupBox8, "lblLines", 190, 54);
            this.txtLines = new NumericUpDown();
            Place(groupBox8, this.txtLines, "txtLines", 290, 52, 60, 22);
            this.txtLines.ValueChanged += new EventHandler(this.txtLines_ValueChanged);
            this.lblDock = Lbl(groupBox8, "lblDock", 12, 84); this.lblDock.Click += new EventHandler(this.lblDock_Click);
            this.cmbDock = Combo(groupBox8, "cmbDock", 110, 82, 120);
            this.cmbDock.SelectedIndexChanged += new EventHandler(this.cmbDock_SelectedIndexChanged);
            this.label34 = Lbl(groupBox8, "label34", 250, 84); this.cmbPercentage = Combo(groupBox8, "cmbPercentage", 350, 82, 80);
            // The item picker's share of the sale screen, as the sale screen reads it (InitItemPercentage).
            this.cmbPercentage.Items.AddRange(new object[] { "30", "50", "60", "80" });
            this.label35 = Lbl(groupBox8, "label35", 12, 114); this.cbIsDisplayItemDetail = Chk(groupBox8, "cbIsDisplayItemDetail", 110, 112);
            this.label36 = Lbl(groupBox8, "label36", 190, 114); this.cbIsDisplayPrice = Chk(groupBox8, "cbIsDisplayPrice", 290, 112);
            this.cbIsDisplayPrice.CheckedChanged += new EventHandler(this.cbIsDisplayPrice_CheckedChanged);
            this.btnSetFont = Btn(groupBox8, "btnSetFont", 12, 148, this.btnSetFont_Click);
            this.btnSetPriceFont = Btn(groupBox8, "btnSetPriceFont", 102, 148, this.btnSetPriceFont_Click);
            this.label10 = Lbl(groupBox8, "label10", 200, 152); this.label10.Width = 280;
            this.groupBox9 = Group(tabPageItem, "groupBox9", 216, 206, 494, 200);
            this.flowLayoutPanel1 = new FlowLayoutPanel();
            Place(groupBox9, this.flowLayoutPanel1, "flowLayoutPanel1", 0, 0, 0, 0);
            this.flowLayoutPanel1.Dock = DockStyle.Fill;
            this.btnItem1 = new Styles.ButtonNormal(); this.btnItem1.Name = "btnItem1"; this.btnItem1.Size = new Size(90, 60);
            this.btnItem2 = new Styles.ButtonNormal(); this.btnItem2.Name = "btnItem2"; this.btnItem2.Size = new Size(90, 60);
            this.flowLayoutPanel1.Controls.Add(this.btnItem1);
            this.flowLayoutPanel1.Controls.Add(this.btnItem2);
            #endregion

            #region 字体
            this.btnBillDateFont = Btn(tabPage5, "btnBillDateFont", 16, 16, this.btnBillDateFont_Click);
            this.btnStoreNameFont = Btn(tabPage5, "btnStoreNameFont", 16, 56, this.btnStoreNameFont_Click);
            this.btnTotalFont = Btn(tabPage5, "btnTotalFont", 16, 96, this.btnTotalFont_Click);
            this.btnShortCutFont = Btn(tabPage5, "btnShortCutFont", 16, 136, this.btnShortCutFont_Click);
            this.btnCaptionFont = Btn(tabPage5, "btnCaptionFont", 16, 176, this.btnCaptionFont_Click);
            this.btnRowFont = Btn(tabPage5, "btnRowFont", 16, 216, this.btnRowFont_Click);
            this.btnAlternatingRowFont = Btn(tabPage5, "btnAlternatingRowFont", 16, 256, this.btnAlternatingRowFont_Click);
            this.btFontSet = Btn(tabPage5, "btFontSet", 16, 296, this.btFontSet_Click);
            foreach (Control c in tabPage5.Controls)
            {
                c.Width = 200;
            }
            this.btFontSet.Text = "导入字体";
            #endregion

            #region 常用商品
            this.palItems = new FlowLayoutPanel();
            Place(tabPage6, this.palItems, "palItems", 8, 8, 700, 350);
            this.palItems.AutoScroll = true;
            this.palItems.BorderStyle = BorderStyle.FixedSingle;
            this.btnAdd = Btn(tabPage6, "btnAdd", 8, 370, this.btnAdd_Click);
            this.btnDelete = Btn(tabPage6, "btnDelete", 98, 370, this.btnDelete_Click);
            this.btnPre = Btn(tabPage6, "btnPre", 188, 370, this.btnPre_Click);
            this.btnNext = Btn(tabPage6, "btnNext", 278, 370, this.btnNext_Click);
            this.btnHightLight = null;
            #endregion

            #region 商品类别
            this.tvTree = Tree(tabItemType, "tvTree", 0, 0, 0, 0);
            this.tvTree.Dock = DockStyle.Fill;
            this.tvTree.CheckBoxes = true;
            this.tvTree.ImageList = this.ingTree;
            this.tvTree.AfterCheck += new TreeViewEventHandler(this.tvTree_AfterCheck);
            this.tabItemType.Text = "商品类别";
            #endregion

            #region 促销网格
            this.tabControl2.Controls.Add(this.tabPage8);
            this.tabControl2.Controls.Add(this.tabPage9);
            this.tabPage8.Text = "促销活动";
            this.tabPage9.Text = "促销网格";
            this.trProColumn = Tree(tabPage9, "trProColumn", 8, 8, 220, 360);
            this.trProColumn.AfterSelect += new TreeViewEventHandler(this.trProColumn_AfterSelect);
            this.trProColumn.BeforeSelect += new TreeViewCancelEventHandler(this.tree_BeforeSelect);
            this.groupBox12 = Group(tabPage9, "groupBox12", 236, 8, 460, 220);
            this.label43 = Lbl(groupBox12, "label43", 12, 24); this.txtProCaption = Txt(groupBox12, "txtProCaption", 110, 22, 200);
            this.label42 = Lbl(groupBox12, "label42", 12, 54); this.txtProWidth = Txt(groupBox12, "txtProWidth", 110, 52, 80);
            this.txtProWidth.KeyPress += new KeyPressEventHandler(this.txtWidth_KeyPress);
            this.label41 = Lbl(groupBox12, "label41", 12, 84); this.cbProAlign = Combo(groupBox12, "cbProAlign", 110, 82, 120);
            this.label40 = Lbl(groupBox12, "label40", 12, 114); this.cbProIsDisplay = Chk(groupBox12, "cbProIsDisplay", 110, 112);
            this.label37 = Lbl(groupBox12, "label37", 12, 144); this.cbProIsDisplayGrid = Chk(groupBox12, "cbProIsDisplayGrid", 110, 142);
            this.label39 = Lbl(groupBox12, "label39", 12, 174); this.lbProMappingName = Lbl(groupBox12, "lbProMappingName", 110, 174);
            this.lbProMappingName.Width = 300;
            this.btProUp = Btn(tabPage9, "btProUp", 236, 240, this.btUp_Click); this.btProDown = Btn(tabPage9, "btProDown", 326, 240, this.btDown_Click);
            this.btProGridFirst = Btn(tabPage9, "btProGridFirst", 416, 240, this.btGridFirst_Click);
            this.btProGridEnd = Btn(tabPage9, "btProGridEnd", 506, 240, this.btGridEnd_Click);
            this.tabControl2.Dock = DockStyle.Fill;
            #endregion

            foreach (TabPage page in new TabPage[] { tabPage1, tabKey, tabPage3, tabPage4, tabPage2, tabPageItem, tabPage5, tabPage6, tabItemType, tabPage8 })
            {
                this.tabSetBool.Controls.Add(page);
            }
            this.tabPage8.Controls.Add(this.tabControl2);
            this.tabSetBool.Name = "tabSetBool";
            this.tabSetBool.Location = new Point(8, 8);
            this.tabSetBool.Size = new Size(736, 470);

            this.btOK = Btn(this, "btOK", 384, 490, this.btOK_Click);
            this.btExit = Btn(this, "btExit", 474, 490, this.btExit_Click);
            this.btExport = Btn(this, "btExport", 8, 490, this.btExport_Click);
            this.btImport = Btn(this, "btImport", 98, 490, this.btImport_Click);
            this.btResumeDefault = Btn(this, "btResumeDefault", 188, 490, this.btResumeDefault_Click);
            this.btResumeDefault.Width = 120;

            this.Controls.Add(this.tabSetBool);
            this.ClientSize = new Size(752, 530);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormConfig";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Load += new EventHandler(this.FormConfig_Load);
            this.ResumeLayout(false);
        }

        private static T Place<T>(Control parent, T control, string name, int x, int y, int width, int height) where T : Control
        {
            control.Name = name;
            control.Location = new Point(x, y);
            // A width of 0 keeps the control's default size; the trees and panels that are docked
            // afterwards pass 0, 0.
            if (width > 0)
            {
                control.Size = new Size(width, height);
            }
            parent.Controls.Add(control);
            return control;
        }

        private static Label Lbl(Control parent, string name, int x, int y)
        {
            Label label = Place(parent, new Label(), name, x, y, 96, 20);
            label.TextAlign = ContentAlignment.MiddleLeft;
            return label;
        }

        private static TextBox Txt(Control parent, string name, int x, int y, int width)
        {
            return Place(parent, new TextBox(), name, x, y, width, 22);
        }

        private static CheckBox Chk(Control parent, string name, int x, int y)
        {
            return Place(parent, new CheckBox(), name, x, y, 60, 22);
        }

        private static ComboBox Combo(Control parent, string name, int x, int y, int width)
        {
            ComboBox combo = Place(parent, new ComboBox(), name, x, y, width, 22);
            // DropDownList allows only listed items to be chosen, never typed text.
            combo.DropDownStyle = ComboBoxStyle.DropDownList;
            return combo;
        }

        private static GroupBox Group(Control parent, string name, int x, int y, int width, int height)
        {
            return Place(parent, new GroupBox(), name, x, y, width, height);
        }

        private static TreeView Tree(Control parent, string name, int x, int y, int width, int height)
        {
            TreeView tree = Place(parent, new TreeView(), name, x, y, width, height);
            tree.HideSelection = false;
            return tree;
        }

        /// <summary>
        /// Every button is 84 x 28 unless a caller widens it afterwards, as btResumeDefault and
        /// GridBtn do.
        /// </summary>
        private static Button Btn(Control parent, string name, int x, int y, EventHandler click)
        {
            Button button = Place(parent, new Button(), name, x, y, 84, 28);
            button.Click += click;
            return button;
        }

        private Label Swatch(Control parent, string name, int x, int y, EventHandler click)
        {
            Label label = Place(parent, new Label(), name, x, y, 40, 20);
            label.BorderStyle = BorderStyle.FixedSingle;
            label.Click += click;
            return label;
        }

        private Label GridSwatch(Control parent, string name, int x, int y)
        {
            return Swatch(parent, name, x, y, this.btnGridColor_Click);
        }

        /// <summary>
        /// Makes a fixed 40-pixel "..." button wired to btnGridColor_Click, with its swatch label
        /// stored in Tag.
        /// </summary>
        private Button GridBtn(Control parent, string name, int x, int y, Label swatch)
        {
            Button button = Btn(parent, name, x, y, this.btnGridColor_Click);
            button.Text = "...";
            button.Width = 40;
            button.Tag = swatch;
            return button;
        }
    }
}

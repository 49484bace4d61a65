/*
 * Configuration form for a retail receipt screen that loads an XML template from the DataPath
 * folder, localizes it and fills its controls from that document: VIP fields, colors, fonts,
 * percentage and item picker options. Event handlers write each user change straight back into the
 * same in-memory XmlDocument held in xmlDoc, so that document is the state shared between
 * initialization and editing. IniForm has to load the template before any handler runs, because
 * every handler selects nodes from xmlDoc by fixed XPath paths and dereferences them. The
 * constructor separately loads a message-box template and hands its root element to objItemData.
 */
using System;
using System.CodeDom;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Xml;
using System.Collections;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// FormConfig 的摘要说明。
    /// </summary>
    public partial class FormConfig : System.Windows.Forms.Form
    {
        #region 成员变量

        /// <summary>
        /// Template document that the controls are bound to; IniForm replaces it with the loaded
        /// template, and the handlers change its attributes in place, so nothing here is saved
        /// until the document itself is written out.
        /// </summary>
        private XmlDocument xmlDoc = new XmlDocument();
        // 用户当前的语言文化
        private CultureInfo currentCulture = new CultureInfo(SysPara.GetString("UICultureName"));
        // 模块模板文件名
        private string templateName = "单据_零售单模板";
        /// <summary>
        /// The item data.
        /// </summary>
        private ItemData objItemData = new ItemData();
        /// <summary>
        /// 根据选中的类型获取其下级
        /// </summary>
        private string strItemTypeIDs = string.Empty;

        #endregion

        #region 构造 析构 函数

        /// <summary>
        /// Builds the controls, applies translated texts, then loads the message-box template into
        /// objItemData.XmlRetailMessageBox; the receipt template itself is loaded later by IniForm.
        /// </summary>
        public FormConfig()
        {
            //
            // WinForm 设计器支持所必需的。
            //
            InitializeComponent();

            #region 翻译
            this.ApplyUIText();

            #endregion

            // RGB(16,40,110) is the initial swatch for the caption fore color; IniColor overwrites
            // it with the template value once the template is loaded.
            this.lblCaptionForeColor.BackColor = Color.FromArgb(16, 40, 110);   // 蓝色

            //========以下是处理弹出消息使用的菜单模版======================

            string messageShowTemplateName = "单据_零售单消息提示";
            // Only XmlException is caught, so a malformed template shows an error naming the
            // template and construction continues; other load failures, such as a missing file,
            // leave the constructor as exceptions.
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc = new XmlDocument();
                string templateFile =
                            $"{Tools.GetStringSysPara("DataPath")}\\xml\\Receipt\\{messageShowTemplateName}.xml";
                // Path is DataPath\xml\Receipt\<name>.xml; ApplyXmlResource then merges in the
                // resource file chosen for the UI culture.
                xmlDoc.Load(templateFile);
                Tools.ApplyXmlResource(xmlDoc, Tools.GetResFile(templateFile, new CultureInfo(SysPara.GetString("UICultureName"))));
                this.objItemData.XmlRetailMessageBox = xmlDoc.DocumentElement;
            }
            catch (XmlException ex)
            {
                RetailMessageBox.ShowError(this, string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0049,messageShowTemplateName) + ex.Message);
            }

        }

        /// <summary>
        /// Runs the parameterless constructor first, so every instance gets the same controls,
        /// translations and message template.
        /// </summary>
        public FormConfig(Form parentForm, string templateID)
            : this()
        {
        }


        #endregion

        #region 自定义函数
        /// <summary>
        /// Loads the receipt template into xmlDoc and then runs each Ini method, all of which read
        /// nodes from that document, so the load has to come first.
        /// </summary>
        private void IniForm()
        {
            string thistemplateName = "单据_零售单模板";

            xmlDoc = new XmlDocument();
            // Tries the file name GetTemplateFile returns for the template name and, if that file
            // does not exist, falls back to the name it returns for the base receipt name.
            string tempFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), GetTemplateFile(thistemplateName));
            if (!System.IO.File.Exists(tempFile))
            {
                tempFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), GetTemplateFile("单据_零售单", null));
            }
            xmlDoc.Load(tempFile);

            // Localizes captions in the loaded template with the resource file for the current UI
            // culture before any control reads them.
            Tools.ApplyXmlResource(xmlDoc, Tools.GetResFile(tempFile, new CultureInfo(SysPara.GetString("UICultureName"))));
            this.IniGrid();
            this.IniKey();
            this.IniGatKey();
            this.IniColor();
            this.InitFont();
            this.IniVip();
            this.IniPromotionGrid();
            this.IniLog();
            this.IniItemSetting();
            this.InitCommonlyUsedItems();
            this.InitShowItemDetail();
            this.InitDisplayItemType();
            this.IniPercentage();
        }

        /// <summary>
        /// Prepares the VIP pages: custom-field initialization first, then the base-info tree, then
        /// the detail check boxes that follow the VIP discount node's 是否显示祥细 attribute.
        /// </summary>
        private void IniVip()
        {
            // Must run before BindVipConsumer so that custom-field captions and IsConfig flags are
            // already updated when the tree is filled.
            this.SetVIPFreeUsedColumn();

            this.BindVipConsumer();


            XmlNode consumeColumnNode = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerList");
            XmlNode consumerNote = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerNote");
            XmlNode pointValidateDate = xmlDoc.SelectSingleNode("Root/VipConsumer/PointValidateDate");
            XmlNode vipConsumerNode = xmlDoc.SelectSingleNode("Root/VipConsumer");
            XmlNode chkVIPNode = xmlDoc.SelectSingleNode("Root/折扣/VIP折扣");
            bool gtIsDisplay = Tools.GetBoolAttribute(chkVIPNode as XmlElement, "是否显示祥细");
            // When details are shown, each sub-option is read from its own IsDisplay attribute;
            // the validity-date option also needs the VIPPointCtrlValidDate system parameter,
            // otherwise it is unchecked.
            if (gtIsDisplay)
            {
                this.chkVIPList.Enabled = true;
                this.ckNote.Enabled = true;
                this.chkVIPDisply.Checked = true;
                this.chkVIPList.Checked = Tools.GetBoolAttribute(consumeColumnNode as XmlElement, "IsDisplay");
                this.ckNote.Checked = Tools.GetBoolAttribute(consumerNote as XmlElement, "IsDisplay");
                this.chkValidate.Checked = SysPara.GetBoolean("VIPPointCtrlValidDate") ? Tools.GetBoolAttribute(pointValidateDate as XmlElement, "IsDisplay") : false;
            }
            else
            {
                this.chkVIPList.Enabled = false;
                this.ckNote.Enabled = false;

                this.chkVIPList.Checked = false;
                this.ckNote.Checked = false;
                this.chkValidate.Checked = false;
                this.chkVIPDisply.Checked = false;
                // With details off, the three detail nodes are forced to "False" in the document
                // as well, so the template cannot keep a sub-option on while its parent is off.
                consumeColumnNode.Attributes["IsDisplay"].Value = "False";
                consumerNote.Attributes["IsDisplay"].Value = "False";
                pointValidateDate.Attributes["IsDisplay"].Value = "False";
            }

            //绑定会员列表事件
            this.btVipEnd.Tag = this.btVipFirst.Tag = this.btVIPDown.Tag = this.btVIPUp.Tag = this.trVIP;

            //自动弹出查询会员信息
            for (int i = 0; i < vipConsumerNode.Attributes.Count; i++)
            {
                // Scans the attributes for AutoPopVipImport; when the scan reaches the last
                // attribute without a match, the attribute is appended as "False". If VipConsumer
                // has no attributes at all, the loop body never runs and nothing is appended.
                if (vipConsumerNode.Attributes[i].Name.Equals("AutoPopVipImport"))
                {
                    this.chkAutoPopVipImport.Checked = Tools.GetBoolColumnValue(vipConsumerNode.Attributes[i].Value);
                    break;
                }
                else
                {
                    if (i.Equals(vipConsumerNode.Attributes.Count - 1))
                    {
                        XmlAttribute newAttribute = xmlDoc.CreateAttribute("AutoPopVipImport");
                        newAttribute.Value = "False";
                        this.chkAutoPopVipImport.Checked = false;
                        vipConsumerNode.Attributes.Append(newAttribute);
                    }
                }
            }

        }

        /// <summary>
        /// 获取RMUserDefBase表中一行数据
        /// </summary>
        /// <returns></returns>
        private DataTable GetVipFreeUsedColumn()
        {
            // Starts with an empty table, so callers get an empty table rather than null when the
            // query fails or returns no tables.
            DataTable table = new DataTable();
            try
            {
                string connstr = SysPara.GetSysPara("SysConn").ToString();
                // Selects only the user-defined fields flagged as used, with the database column
                // name and its display caption.
                string sql = @"SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WHERE (fbitUsed = 1)";
                DataSet ds = SqlAccess.ExecuteDataset(connstr, CommandType.Text, sql);
                if (ds.Tables.Count > 0)
                {
                    table = ds.Tables[0];
                }
            }
            catch
            {
                table = new DataTable();
            }


            return table;
        }

        /// <summary>
        /// Maps the used user-defined fields from the database onto the BaseInfo child nodes, once
        /// per template: the IsInitialized attribute guards the work and is set to "True" at the
        /// end.
        /// </summary>
        private void SetVIPFreeUsedColumn()
        {


            XmlNode vip = xmlDoc.SelectSingleNode("Root/VipConsumer/BaseInfo");
            bool isInitialized = Tools.GetBoolAttribute(vip as XmlElement, "IsInitialized");
            if (!isInitialized)
            {

                #region 自定义项配置

                //get table 
                DataTable dt = GetVipFreeUsedColumn();
                //重置
                string mapping = "fchrvipcusdefine";
                string tmpMapping = "";
                // First clears IsConfig on every child whose MappingName contains
                // fchrvipcusdefine, so fields no longer marked as used in the database drop out.
                for (int i = 0; i < vip.ChildNodes.Count; i++)
                {
                    tmpMapping = vip.ChildNodes[i].Attributes["MappingName"].Value.ToLower();
                    if (tmpMapping.Contains(mapping))
                    {
                        vip.ChildNodes[i].Attributes["IsConfig"].Value = "0";
                    }
                }

                //第二部分 操作权限-》会员消费信息设置
                mapping = "";
                tmpMapping = "";
                string Caption = "";
                // Then, for each used field, a child whose lower-cased MappingName equals the
                // lower-cased fchrDicDbName takes that row's caption and gets IsConfig and
                // IsDisplay set to "1". For example, a row FCHRVIPCUSDEFINE1 matches a child with
                // MappingName fchrVipCusDefine1.
                for (int j = 0; j < dt.Rows.Count; j++)
                {
                    mapping = dt.Rows[j]["fchrDicDbName"].ToString().ToLower();
                    Caption = dt.Rows[j]["fchrItem"].ToString();
                    for (int i = 0; i < vip.ChildNodes.Count; i++)
                    {
                        tmpMapping = vip.ChildNodes[i].Attributes["MappingName"].Value.ToLower();
                        if (mapping.Equals(tmpMapping))
                        {
                            vip.ChildNodes[i].Attributes["Caption"].Value = Caption;
                            vip.ChildNodes[i].Attributes["IsConfig"].Value = "1";
                            vip.ChildNodes[i].Attributes["IsDisplay"].Value = "1";
                        }
                    }
                }

                #endregion

                vip.Attributes["IsInitialized"].Value = "True";
            }
        }



        /// <summary>
        /// Lists the consumer-list columns in ascending Order. For orders 3, 1, 2 the sorted list
        /// is 1, 2, 3 and each column is fetched by XPath on its Order value, so two columns
        /// sharing an Order both resolve to the first match.
        /// </summary>
        private void rdConsumeList_CheckedChanged(object sender, System.EventArgs e)
        {
            // The IsDisplay box is disabled while the tree is rebuilt; DisVip enables it again
            // only when a node ends up selected.
            this.ckVipIsDisplay.Enabled = false;
            this.trVIP.Nodes.Clear();

            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerList");
            ArrayList al = new ArrayList();
            for (int i = 0; i < nodeParent.ChildNodes.Count; i++)
            {
                al.Add(Tools.GetIntColumnValue(nodeParent.ChildNodes[i].Attributes["Order"].Value));
            }
            al.Sort();
            TreeNode tn = new TreeNode(); ;
            for (int j = 0; j < al.Count; j++)
            {
                string sSql = string.Format("Root/VipConsumer/ConsumerList/Column[@Order='{0}']", al[j].ToString());
                XmlNode node = xmlDoc.SelectSingleNode(sSql);
                string mappingName = Tools.GetStringAttribute(node as XmlElement, "MappingName").ToLower();
                if (Tools.GetBoolAttribute(node as XmlElement, "IsConfig"))
                {
                    // Only configured columns appear, and those whose mapping name contains
                    // fchrvipcusdefine or editbtn are kept out of the list.
                    if (!mappingName.Contains("fchrvipcusdefine") && !mappingName.Contains("editbtn"))
                    {
                        tn = new TreeNode();
                        tn.Text = string.Format("{0}", node.Attributes["Caption"].Value);

                        if (Tools.GetBoolAttribute(node as XmlElement, "IsDisplay"))
                        {
                            // Blue text marks columns that are currently displayed.
                            tn.ForeColor = Color.Blue;
                        }
                        tn.Tag = node;
                        this.trVIP.Nodes.Add(tn);
                    }
                }
            }

            if (this.trVIP.Nodes.Count > 0)
            {
                this.trVIP.SelectedNode = trVIP.Nodes[0];
            }
            this.DisVip();
        }

        private void rdVIPBase_CheckedChanged(object sender, System.EventArgs e)
        {
            this.BindVipConsumer();
        }

        /// <summary>
        /// Fills the VIP tree from BaseInfo in document order, with the same IsConfig and
        /// mapping-name filter as the consumer list, and tags each tree node with its XML node so
        /// edits reach the document.
        /// </summary>
        private void BindVipConsumer()
        {
            this.ckVipIsDisplay.Enabled = true;
            this.trVIP.Nodes.Clear();

            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/VipConsumer/BaseInfo");

            XmlNode menuNode = null;
            TreeNode treeNode = new TreeNode();
            for (int i = 0; i < nodeParent.ChildNodes.Count; i++)
            {
                menuNode = nodeParent.ChildNodes[i];
                string mappingName = Tools.GetStringAttribute(menuNode as XmlElement, "MappingName").ToLower(); ;
                if (Tools.GetBoolAttribute(menuNode as XmlElement, "IsConfig"))
                {
                    if (!mappingName.Contains("fchrvipcusdefine") && !mappingName.Contains("editbtn"))
                    {
                        treeNode = new TreeNode();
                        treeNode.Text = Tools.GetStringAttribute(menuNode as XmlElement, "Caption");

                        // Image 0 marks a displayed field and image 1 a hidden one, alongside the
                        // blue text for displayed fields.
                        if (Tools.GetBoolAttribute(menuNode as XmlElement, "IsDisplay"))
                        {
                            treeNode.ForeColor = Color.Blue;
                            treeNode.ImageIndex = 0;
                        }
                        else
                        {
                            treeNode.ImageIndex = 1;
                        }
                        treeNode.Tag = menuNode;
                        this.trVIP.Nodes.Add(treeNode);
                    }
                }
            }
            if (this.trVIP.Nodes.Count > 0)
            {
                this.trVIP.SelectedNode = trVIP.Nodes[0];
            }

            btVIPUp.Tag = trVIP;
            btVIPDown.Tag = trVIP;



            this.DisVip();
        }

        private void trVIP_AfterSelect(object sender, TreeViewEventArgs e)
        {
            this.DisVip();
        }

        /// <summary>
        /// Writes the caption and IsDisplay from the editor back to the selected node's XML
        /// element; nothing is written without a selection or when the trimmed caption is empty.
        /// </summary>
        private void SetVip()
        {
            if (this.trVIP.SelectedNode == null)
            {
                return;
            }
            if (this.txtVipCaption.Text.Trim().Equals(""))
            {
                return;
            }


            XmlNode node = (XmlNode)this.trVIP.SelectedNode.Tag;

            node.Attributes["Caption"].Value = this.txtVipCaption.Text.Trim();
            // Boolean.ToString stores "True" or "False".
            node.Attributes["IsDisplay"].Value = this.ckVipIsDisplay.Checked.ToString();
            this.trVIP.SelectedNode.Text = this.txtVipCaption.Text.Trim();
        }

        /// <summary>
        /// Loads the selected node's caption, display flag and mapping name into the editor and
        /// highlights the selected tree node as white on black.
        /// </summary>
        private void DisVip()
        {
            if (this.trVIP.SelectedNode == null)
            {
                return;
            }

            XmlNode node = (XmlNode)this.trVIP.SelectedNode.Tag;

            this.txtVipCaption.Text = Tools.GetStringAttribute(node as XmlElement, "Caption");
            this.ckVipIsDisplay.Checked = Tools.GetBoolAttribute(node as XmlElement, "IsDisplay");
            this.lbVipMappingName.Text = Tools.GetStringAttribute(node as XmlElement, "MappingName");
            this.ckVipIsDisplay.Enabled = true;

            //选中的字体变为白色
            this.trVIP.SelectedNode.BackColor = System.Drawing.Color.Black;
            this.trVIP.SelectedNode.ForeColor = System.Drawing.Color.White;
        }

        /// <summary>
        /// 自动弹出收银员会员信息-是否勾选
        /// </summary>
        private void chkAutoPopVipImport_CheckedChanged(object sender, EventArgs e)
        {
            // Assumes AutoPopVipImport exists on VipConsumer, which IniVip adds when the node has
            // other attributes but not this one.
            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/VipConsumer");
            nodeParent.Attributes["AutoPopVipImport"].Value = this.chkAutoPopVipImport.Checked.ToString();

        }

        /// <summary>
        /// Checking enables the detail options, with the validity-date option enabled only under
        /// the VIPPointCtrlValidDate system parameter; unchecking also unchecks them and writes
        /// "False" to each detail node and to the VIP discount node.
        /// </summary>
        private void chkVIPDisply_CheckedChanged(object sender, System.EventArgs e)
        {
            //操作权限
            XmlNode consumeColumnNode = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerList");
            XmlNode consumerNote = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerNote");
            XmlNode pointValidateDate = xmlDoc.SelectSingleNode("Root/VipConsumer/PointValidateDate");
            //零售模板
            XmlNode chkVIPNode = xmlDoc.SelectSingleNode("Root/折扣/VIP折扣");
            if (chkVIPDisply.Checked == true)
            {
                this.chkVIPList.Enabled = true;
                this.ckNote.Enabled = true;
                this.chkValidate.Enabled = SysPara.GetBoolean("VIPPointCtrlValidDate") ? true : false;
                chkVIPNode.Attributes["是否显示祥细"].Value = "True";
            }
            else
            {
                this.chkVIPList.Enabled = false;
                this.ckNote.Enabled = false;
                this.chkValidate.Enabled = false;
                this.chkVIPList.Checked = false;
                this.ckNote.Checked = false;
                this.chkValidate.Checked = false;
                consumeColumnNode.Attributes["IsDisplay"].Value = "False";
                consumerNote.Attributes["IsDisplay"].Value = "False";
                pointValidateDate.Attributes["IsDisplay"].Value = "False";
                chkVIPNode.Attributes["是否显示祥细"].Value = "False";
            }
        }


        /// <summary>
        /// Mirrors the check box into the ConsumerList node's IsDisplay as "True" or "False".
        /// </summary>
        private void chkVIPList_CheckedChanged(object sender, System.EventArgs e)
        {

            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerList");
            if (this.chkVIPList.Checked)
            {
                nodeParent.Attributes["IsDisplay"].Value = "True";
            }
            else
            {
                nodeParent.Attributes["IsDisplay"].Value = "False";
            }
        }

        /// <summary>
        /// Mirrors the check box into the ConsumerNote node's IsDisplay as "True" or "False".
        /// </summary>
        private void ckNote_CheckedChanged(object sender, System.EventArgs e)
        {

            XmlNode node = xmlDoc.SelectSingleNode("Root/VipConsumer/ConsumerNote");
            if (this.ckNote.Checked)
            {
                node.Attributes["IsDisplay"].Value = "True";
            }
            else
            {
                node.Attributes["IsDisplay"].Value = "False";
            }

        }

        /// <summary>
        /// Shared handler for the grid color swatches: a button finds its label through Tag, while
        /// a label click edits that label directly.
        /// </summary>
        private void btnGridColor_Click(object sender, System.EventArgs e)
        {
            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/网格颜色控制");

            Label lb = new Label();
            if (sender.GetType() == typeof(System.Windows.Forms.Button))
            {
                Button bt = (Button)sender;
                lb = (Label)bt.Tag;
            }
            else
            {
                lb = (Label)sender;
            }

            // The color dialog is a static shared by all instances, so it opens at the swatch's
            // current color.
            FormConfig.objColorDialog.Color = lb.BackColor;

            if (FormConfig.objColorDialog.ShowDialog() == DialogResult.OK)
            {
                // After a confirmed pick, all eight grid color attributes are rewritten from their
                // labels, not only the one that changed, so document and swatches stay the same.
                lb.BackColor = FormConfig.objColorDialog.Color;
                nodeParent.Attributes["SelectionBackColor"].Value = this.RgbByColor(lblSelectionColor.BackColor);
                nodeParent.Attributes["AlternatingRowBackColor"].Value = this.RgbByColor(lblAlternatingColor.BackColor);
                nodeParent.Attributes["DefaultRowBackColor"].Value = this.RgbByColor(lblDefaultRowBackColor.BackColor);
                nodeParent.Attributes["SelectionForeColor"].Value = this.RgbByColor(lblSelectionForeColor.BackColor);
                nodeParent.Attributes["AlternatingRowForeColor"].Value = this.RgbByColor(lblAlternatingForeColor.BackColor);
                nodeParent.Attributes["DefaultRowForeColor"].Value = this.RgbByColor(lblDefaultRowForeColor.BackColor);
                nodeParent.Attributes["CaptionBackColor"].Value = this.RgbByColor(lblCaptionBackColor.BackColor);
                nodeParent.Attributes["CaptionForeColor"].Value = this.RgbByColor(lblCaptionForeColor.BackColor);
            }
        }

        private void btnAlternatingColor_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Selects the Percentage entry whose text equals the attribute value and falls back to the
        /// first entry when the attribute is missing or matches nothing, which needs at least one
        /// item in the list.
        /// </summary>
        private void IniPercentage()
        {
            XmlNode xmlNode = xmlDoc.SelectSingleNode("Root/ItemPicker");
            XmlAttribute xmlAttribute = xmlNode.Attributes["Percentage"];
            if (xmlAttribute != null)
            {
                for (int i = 0; i < cmbPercentage.Items.Count; i++)
                {
                    if (Tools.GetStringColumnValue(cmbPercentage.Items[i]) == xmlAttribute.Value)
                    {
                        cmbPercentage.SelectedIndex = i;
                        break;
                    }
                }
                if (cmbPercentage.SelectedItem == null)
                {
                    cmbPercentage.SelectedIndex = 0;
                }
            }
            else
            {
                cmbPercentage.SelectedIndex = 0;
            }

        }

        /// <summary>
        /// Shows the template colors on swatch labels and stores each label in its button's Tag,
        /// which is how the color click handlers find the label to edit.
        /// </summary>
        private void IniColor()
        {
            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/颜色控制");
            string BackColor = nodeParent.Attributes["BackColor"].Value;
            string ForeColor = nodeParent.Attributes["ForeColor"].Value;
            string LightColor = nodeParent.Attributes["LightColor"].Value;
            string DarkColor = nodeParent.Attributes["DarkColor"].Value;

            this.lbBackColor.BackColor = this.GetColorFromString(BackColor);
            this.lbForeColor.BackColor = this.GetColorFromString(ForeColor);


            this.btBackColor.Tag = lbBackColor;
            this.btForeColor.Tag = lbForeColor;
            nodeParent = xmlDoc.SelectSingleNode("Root/网格颜色控制");

            string SelectionBackColor = nodeParent.Attributes["SelectionBackColor"].Value;
            string AlternatingRowBackColor = nodeParent.Attributes["AlternatingRowBackColor"].Value;
            string DefaultRowBackColor = nodeParent.Attributes["DefaultRowBackColor"].Value;

            string SelectionForeColor = nodeParent.Attributes["SelectionForeColor"].Value;
            string AlternatingRowForeColor = nodeParent.Attributes["AlternatingRowForeColor"].Value;
            string DefaultRowForeColor = nodeParent.Attributes["DefaultRowForeColor"].Value;

            string CaptionBackColor = nodeParent.Attributes["CaptionBackColor"].Value;
            string CaptionForeColor = nodeParent.Attributes["CaptionForeColor"].Value;

            this.lblSelectionColor.BackColor = this.GetColorFromString(SelectionBackColor);
            this.lblAlternatingColor.BackColor = this.GetColorFromString(AlternatingRowBackColor);
            this.lblDefaultRowBackColor.BackColor = this.GetColorFromString(DefaultRowBackColor);

            this.btnSelectionColor.Tag = this.lblSelectionColor;
            this.btnAlternatingColor.Tag = this.lblAlternatingColor;
            this.btnDefaultRowBackColor.Tag = this.lblDefaultRowBackColor;

            this.lblSelectionForeColor.BackColor = this.GetColorFromString(SelectionForeColor);
            this.lblAlternatingForeColor.BackColor = this.GetColorFromString(AlternatingRowForeColor);
            this.lblDefaultRowForeColor.BackColor = this.GetColorFromString(DefaultRowForeColor);

            this.btnSelectionForeColor.Tag = this.lblSelectionForeColor;
            this.btnAlternatingForeColor.Tag = this.lblAlternatingForeColor;
            this.btnDefaultRowForeColor.Tag = this.lblDefaultRowForeColor;

            this.lblCaptionBackColor.BackColor = this.GetColorFromString(CaptionBackColor);
            this.lblCaptionForeColor.BackColor = this.GetColorFromString(CaptionForeColor);
            this.btnCaptionForeColor.Tag = this.lblCaptionForeColor;
            this.btnCaptionBackColor.Tag = this.lblCaptionBackColor;
        }

        /// <summary>
        /// The font applier is given the loaded document, so it has to be created after IniForm has
        /// loaded the template.
        /// </summary>
        private void InitFont()
        {
            this.fontManager = new FontApplier(xmlDoc);
        }

        /// <summary>
        /// Same swatch lookup as the grid handler; LightColor is written from the fore color and
        /// DarkColor from the back color, so those two always follow the visible swatches.
        /// </summary>
        private void btBackColor_Click(object sender, System.EventArgs e)
        {
            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/颜色控制");

            Label lb = new Label();
            if (sender.GetType() == typeof(System.Windows.Forms.Button))
            {
                Button bt = (Button)sender;
                lb = (Label)bt.Tag;
            }
            else
            {
                lb = (Label)sender;
            }

            FormConfig.objColorDialog.Color = lb.BackColor;

            if (FormConfig.objColorDialog.ShowDialog() == DialogResult.OK)
            {
                lb.BackColor = FormConfig.objColorDialog.Color;
                nodeParent.Attributes["BackColor"].Value = this.RgbByColor(lbBackColor.BackColor);
                nodeParent.Attributes["ForeColor"].Value = this.RgbByColor(lbForeColor.BackColor);
                nodeParent.Attributes["LightColor"].Value = this.RgbByColor(lbForeColor.BackColor);
                nodeParent.Attributes["DarkColor"].Value = this.RgbByColor(lbBackColor.BackColor);
            }
        }

        /// <summary>
        /// Writes a color as "R,G,B" in decimal and drops alpha; RGB(16,40,110) gives "16,40,110",
        /// which GetColorFromString reads back.
        /// </summary>
        private string RgbByColor(Color objColor)
        {
            string R = "";
            string G = "";
            string B = "";
            try
            {
                R = objColor.R.ToString();
                G = objColor.G.ToString();
                B = objColor.B.ToString();
            }
            catch
            {
                return "0,0,0";
            }

            return string.Format("{0},{1},{2}", R, G, B);
        }


        /// <summary>
        /// An empty string gives Transparent, text without a comma is taken as a color name such as
        /// "Red", and exactly three comma-separated parts give an RGB color; any other number of
        /// parts gives Transparent. Non-numeric parts make int.Parse throw.
        /// </summary>
        private Color GetColorFromString(string colorValue)
        {
            if (colorValue.Length == 0)
            {
                return Color.Transparent;
            }

            if (colorValue.IndexOf(',') == -1)
                return Color.FromName(colorValue);

            string[] colors = colorValue.Split(',');
            if (colors.Length == 3)
                return Color.FromArgb(int.Parse(colors[0]), int.Parse(colors[1]), int.Parse(colors[2]));

            return Color.Transparent;
        }

        /// <summary>
        /// Item picker options apply only to touch-panel installations; otherwise the related tab
        /// pages are removed and nothing is read.
        /// </summary>
        private void IniItemSetting()
        {
            bool isTouchPanel = Tools.GetBoolSysPara("IsTouchPanel");
            //不启用触屏则不需要更改设置
            if (!isTouchPanel)
            {
                this.tabSetBool.TabPages.RemoveByKey("tabItemType");
                this.tabSetBool.TabPages.RemoveByKey("tabPage6");
                this.tabControl2.TabPages.RemoveByKey("tabPage8");
                return;
            }
            XmlNode nodeParent = xmlDoc.SelectSingleNode("Root/ItemPicker");


            TreeNode tn = new TreeNode();
            this.treeItems.Nodes.Clear();

            for (int j = 0; j < nodeParent.ChildNodes.Count; j++)
            {
                //过滤掉ItemLevel节点
                if (!nodeParent.ChildNodes[j].Name.Equals("ItemLevel"))
                {
                    tn = new TreeNode();
                    tn.Text = Tools.GetStringAttribute(nodeParent.ChildNodes[j] as XmlElement, "Text");
                    tn.ForeColor = System.Drawing.Color.Blue;
                    tn.Tag = nodeParent.ChildNodes[j];
                    this.treeItems.Nodes.Add(tn);
                }

            }
            if (this.treeItems.Nodes.Count > 0)
            {
                this.treeItems.SelectedNode = treeItems.Nodes[0];
            }
            // Dock defaults to index 0 and switches to 1 only when Direction is "right", compared
            // without regard to case.
            this.cmbDock.SelectedIndex = 0;
            nodeParent = xmlDoc.SelectSingleNode("Root/ItemPicker");
            if (nodeParent != null && nodeParent.Attributes["Direction"] != null && nodeParent.Attributes["Direction"].Value.ToLower() == "right")
            {
                this.cmbDock.SelectedIndex = 1;
            }
            // Each size text box carries a Tag naming its setting, such as "Height" or "Margin".
            this.txtButtonHeight.Tag = "Height";
            this.txtButtonWidth.Tag = "Width";
            this.txtButtonMargin.Tag = "Margin";
            this.txtLines.Tag = "Lines";
        }

        #endregion
    }
}

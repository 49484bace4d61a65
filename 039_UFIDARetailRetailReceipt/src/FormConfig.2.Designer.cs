using System;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.RetailReceipt.Styles;
using UFIDA.Retail.VipDoWith;

namespace UFIDA.Retail.RetailReceipt
{

	/// <summary>
	/// 配置界面
	/// </summary>
	public partial class FormConfig : System.Windows.Forms.Form
    {
        /// <summary>
        /// 树形节点点击
        /// </summary>
        private void treeItems_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
            TreeNode node = treeItems.SelectedNode;
            if (node.Index == 1)
            {
                this.lblLines.Visible = true;
                this.txtLines.Visible = true;
                this.label36.Visible = true;
                this.cbIsDisplayPrice.Visible = true;
                this.btnSetPriceFont.Visible = true;
                this.btnSetFont.Text = "设置商品字体";
            }
            else
            {
                this.lblLines.Visible = false;
                this.txtLines.Visible = false;
                this.label36.Visible = false;
                this.cbIsDisplayPrice.Visible = false;
                this.btnSetPriceFont.Visible = false;
                this.btnSetFont.Text = "设置字体";
                this.btnItem1.Text = "演示按钮1";
                this.btnItem2.Text = "演示按钮2";
                this.btnItem1.BackgroundImage = null;
                this.btnItem2.BackgroundImage = null;
            }
            System.Xml.XmlNode groupNode = treeItems.SelectedNode.Tag as System.Xml.XmlNode;
            if (groupNode == null)
            {
                return;
            }
            int lines = UFIDA.Retail.Common.Tools.GetIntAttribute(groupNode as System.Xml.XmlElement, "Lines");
            if ((decimal)lines >= this.txtLines.Minimum && (decimal)lines <= this.txtLines.Maximum)
            {
                this.txtLines.Value = (decimal)lines;
            }
            System.Xml.XmlNode node1 = groupNode.SelectSingleNode("Button");
            if (node1 == null)
            {
                return;
            }
            System.Xml.XmlAttribute atr;
            atr = node1.Attributes["Width"];
            if (atr != null)
            {
                this.txtButtonWidth.Text = atr.Value.ToString();
                this.btnItem1.Width = UFIDA.Retail.Common.Tools.GetIntColumnValue(atr.Value);
                this.btnItem2.Width = UFIDA.Retail.Common.Tools.GetIntColumnValue(atr.Value);
            }
            atr = node1.Attributes["Height"];
            if (atr != null)
            {
                this.txtButtonHeight.Text = atr.Value.ToString();
                this.btnItem1.Height = UFIDA.Retail.Common.Tools.GetIntColumnValue(atr.Value);
                this.btnItem2.Height = UFIDA.Retail.Common.Tools.GetIntColumnValue(atr.Value);
            }
            atr = node1.Attributes["Margin"];
            if (atr != null)
            {
                this.txtButtonMargin.Text = atr.Value.ToString();
                this.btnItem1.Margin = new System.Windows.Forms.Padding(UFIDA.Retail.Common.Tools.GetIntColumnValue(atr.Value));
                this.btnItem2.Margin = new System.Windows.Forms.Padding(UFIDA.Retail.Common.Tools.GetIntColumnValue(atr.Value));
            }
            System.Xml.XmlAttribute atrFontSize;
            System.Xml.XmlAttribute atrFontFamily;
            System.Xml.XmlAttribute atrFontStyle;
            System.Drawing.Font btnFont;
            atrFontSize = node1.Attributes["FontSize"];
            atrFontFamily = node1.Attributes["FontFamily"];
            atrFontStyle = node1.Attributes["FontStyle"];
            if (atrFontSize != null && atrFontFamily != null && atrFontStyle != null)
            {
                Object ofs = Enum.Parse(typeof(System.Drawing.FontStyle), atrFontStyle.Value);
                if (ofs != null)
                {
                    btnFont = new System.Drawing.Font(atrFontFamily.Value, (float)UFIDA.Retail.Common.Tools.GetDblColumnValue
                        (atrFontSize.Value), (System.Drawing.FontStyle)ofs);
                }
                else
                {
                    btnFont = new System.Drawing.Font(atrFontFamily.Value, (float)UFIDA.Retail.Common.Tools.GetDblColumnValue
                        (atrFontSize.Value));
                }
                this.btnItem1.Font = btnFont;
                this.btnItem2.Font = btnFont;

            }
            this.btnSetPriceFont.Visible = false;
            atr = node1.Attributes["IsShowPrice"];
            if (atr != null)
            {
                this.cbIsDisplayPrice.Checked = bool.Parse(atr.Value);
                this.btnSetPriceFont.Visible = this.cbIsDisplayPrice.Checked;
                if (this.cbIsDisplayPrice.Checked)
                {
                    this.btnSetPriceFont.Visible = true;
                    this.btnSetFont.Text = "设置商品字体";
                    System.Drawing.Font priceFont;
                    System.Xml.XmlAttribute atrFontPriceSize = node1.Attributes["FontPriceSize"];
                    System.Xml.XmlAttribute atrFontPriceFamily = node1.Attributes["FontPriceFamily"];
                    System.Xml.XmlAttribute atrFontPriceStyle = node1.Attributes["FontPriceStyle"];
                    if (atrFontPriceSize != null && atrFontPriceFamily != null && atrFontPriceStyle != null)
                    {
                        Object ofs = Enum.Parse(typeof(System.Drawing.FontStyle), atrFontPriceStyle.Value);
                        if (ofs != null)
                        {
                            priceFont = new System.Drawing.Font(atrFontPriceFamily.Value, (float)
                                UFIDA.Retail.Common.Tools.GetDblColumnValue
                                (atrFontPriceSize.Value), (System.Drawing.FontStyle)ofs);
                        }
                        else
                        {
                            priceFont = new System.Drawing.Font(atrFontPriceFamily.Value, (float)
                                UFIDA.Retail.Common.Tools.GetDblColumnValue
                                (atrFontPriceSize.Value));
                        }

                        this.btnItem1.Text = "";
                        this.btnItem2.Text = "";
                        this.btnItem1.BackgroundImage = null;
                        this.btnItem2.BackgroundImage = null;

                        System.Text.StringBuilder sb = new System.Text.StringBuilder();
                        string strItemCaption = "商品名称";
                        string strPrice = "￥99.99";
                        System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(this.btnItem1.Width, this.btnItem1.Height);
                        this.btnItem1.DrawToBitmap(bmp, new System.Drawing.Rectangle(0, 0, this.btnItem1.Width, this.btnItem1.Height));
                        System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bmp);
                        System.Drawing.Brush sbrush = new System.Drawing.SolidBrush(System.Drawing.Color.Black);
                        System.Drawing.Pen sPen = new System.Drawing.Pen(System.Drawing.Color.Black, 5);
                        System.Drawing.StringFormat sfName = new System.Drawing.StringFormat();
                        sfName.Alignment = System.Drawing.StringAlignment.Center;
                        sfName.LineAlignment = System.Drawing.StringAlignment.Near;
                        System.Drawing.StringFormat sfPrice = new System.Drawing.StringFormat();
                        sfPrice.Alignment = System.Drawing.StringAlignment.Center;
                        sfPrice.LineAlignment = System.Drawing.StringAlignment.Far;
                        g.DrawString(strItemCaption,
                            this.btnItem1.Font,
                            sbrush,
                            new System.Drawing.Rectangle(0, 5, this.btnItem1.Width, this.btnItem1.Height),
                            sfName);
                        g.DrawString(strPrice,
                            priceFont,
                            sbrush,
                            new System.Drawing.Rectangle(0, 0, this.btnItem1.Width, this.btnItem1.Height),
                            sfPrice);
                        this.btnItem1.BackgroundImage = bmp;
                        this.btnItem2.BackgroundImage = bmp;
                    }
                }
                else
                {
                    this.btnSetPriceFont.Visible = false;
                    this.btnSetFont.Text = "设置字体";
                    this.btnItem1.Text = "演示按钮1";
                    this.btnItem2.Text = "演示按钮2";
                    this.btnItem1.BackgroundImage = null;
                    this.btnItem2.BackgroundImage = null;
                }
            }
        }

        /// <summary>
        /// 参数设置
        /// </summary>
        private void txtButtonWidth_TextChanged(object sender, System.EventArgs e)
        {
            System.Windows.Forms.TextBox txt = sender as System.Windows.Forms.TextBox;
            if (txt == null)
            {
                return;
            }
            if (txt.TextLength == 0)
            {
                return;
            }
            int input;
            bool result = int.TryParse(txt.Text.Trim(), out input);
            if (result == true)
            {
                //验证一行显示几个按钮的设置
                if (txt.Tag.ToString() == "Lines")
                {
                    if (input < 2 || input > 8)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0004);
                        return;
                    }
                }
                TreeNode groupNode;
                groupNode = treeItems.SelectedNode;
                if (groupNode != null)
                {
                    System.Xml.XmlNode group = groupNode.Tag as System.Xml.XmlNode;
                    if (group == null)
                    {
                        return;
                    }
                    System.Xml.XmlNode node = group.SelectSingleNode("Button");
                    if (node == null)
                    {
                        return;
                    }
                    node.Attributes[txt.Tag.ToString()].Value = txt.Text.Trim();

                    if (txt.Tag.ToString() == "Width")
                    {
                        this.btnItem1.Width = input;
                        this.btnItem2.Width = input;
                    }
                    else if (txt.Tag.ToString() == "Height")
                    {
                        this.btnItem1.Height = input;
                        this.btnItem2.Height = input;
                    }
                    else if (txt.Tag.ToString() == "Margin")
                    {
                        this.btnItem1.Margin = new System.Windows.Forms.Padding(input);
                        this.btnItem2.Margin = new System.Windows.Forms.Padding(input);
                    }
                }
                else
                {
                    RetailMessageBox.ShowError(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0005);
                    return;
                }
            }
            else
            {
                RetailMessageBox.ShowError(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0006);
                txt.Focus();
                txt.SelectAll();
            }
        }

        /// <summary>
        /// 设置字体
        /// </summary>     
        private void btnSetFont_Click(object sender, System.EventArgs e)
        {
            System.Windows.Forms.TreeNode groupNode;
            groupNode = this.treeItems.SelectedNode;
            if (groupNode != null)
            {
                System.Xml.XmlNode group = groupNode.Tag as System.Xml.XmlNode;
                if (group == null)
                {
                    return;
                }
                System.Xml.XmlNode node = group.SelectSingleNode("Button");
                if (node == null)
                {
                    return;
                }

                float iFontSize = (float)UFIDA.Retail.Common.Tools.GetDblColumnValue(node.Attributes["FontSize"].Value);
                string strFontName = node.Attributes["FontFamily"].Value;
                string strFontSize = node.Attributes["FontStyle"].Value;
                Object oFontStyle = Enum.Parse(typeof(System.Drawing.FontStyle), strFontSize);
                System.Drawing.FontStyle iFontStyle = System.Drawing.FontStyle.Regular;
                if (oFontStyle != null)
                {
                    iFontStyle = (System.Drawing.FontStyle)oFontStyle;
                }
                FontDialog dialogSetFont = new FontDialog();
                try
                {
                    System.Drawing.FontFamily fontFamily = new System.Drawing.FontFamily(System.Drawing.Text.GenericFontFamilies.SansSerif);
                    fontFamily = new System.Drawing.FontFamily(strFontName);
                    dialogSetFont.Font = new System.Drawing.Font(fontFamily, (float)iFontSize, iFontStyle);
                }
                catch { }
                if (dialogSetFont.ShowDialog() == DialogResult.OK)
                {
                    node.Attributes["FontSize"].Value = dialogSetFont.Font.Size.ToString();
                    node.Attributes["FontFamily"].Value = dialogSetFont.Font.FontFamily.Name.ToString();
                    node.Attributes["FontStyle"].Value = dialogSetFont.Font.Style.ToString();
                    this.btnItem1.Font = dialogSetFont.Font;
                    this.btnItem2.Font = dialogSetFont.Font;
                    if (groupNode.Index == 1 && this.cbIsDisplayPrice.Checked)
                    {
                        this.cbIsDisplayPrice.Checked = false;
                        this.cbIsDisplayPrice.Checked = true;
                    }
                }

            }
            else
            {
                RetailMessageBox.ShowError(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0005);
            }
        }


        /// <summary>
        /// 初始化快捷按键treeView--IniKey
        /// </summary>
        private void IniKey()
        {
            System.Xml.XmlNode functionNode = this.xmlDoc.SelectSingleNode("Root/单据功能描述区");
            System.Windows.Forms.TreeNode treeFunction = new System.Windows.Forms.TreeNode();
            this.trKey.Nodes.Clear();
            for (int iIndex = 0; iIndex < functionNode.ChildNodes.Count; iIndex++)
            {
                string strName = UFIDA.Retail.Common.Tools.GetStringAttribute(functionNode.ChildNodes[iIndex] as System.Xml.XmlElement, "Name");
                if (!strName.Equals("KeyBoard"))
                {
                    treeFunction = new System.Windows.Forms.TreeNode();
                    treeFunction.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(functionNode.ChildNodes[iIndex] as System.Xml.XmlElement, "Text");
                    if (UFIDA.Retail.Common.Tools.GetBoolAttribute(functionNode.ChildNodes[iIndex] as System.Xml.XmlElement, "IsDisplay") == true)
                    {
                        treeFunction.ForeColor = System.Drawing.Color.Blue;
                        treeFunction.ImageIndex = 0;
                    }
                    else
                    {
                        treeFunction.ImageIndex = 1;
                    }
                    bool isTouch = CommonOperator.Condition(functionNode.ChildNodes[iIndex], true);
                    if (!isTouch)
                    {
                        treeFunction.ImageIndex = 1;
                    }
                    treeFunction.Tag = functionNode.ChildNodes[iIndex];
                    this.trKey.Nodes.Add(treeFunction);
                }
            }
            if (this.trKey.Nodes.Count > 0)
            {
                this.trKey.SelectedNode = this.trKey.Nodes[0];
            }
            this.btKeyEnd.Tag = this.btKeyFirst.Tag = this.btKeyUp.Tag = this.btKeyDown.Tag = this.trKey;
        }
        
        /// <summary>
        /// 创建收款树
        /// </summary>
        private void IniGatKey()
        {
            System.Xml.XmlNode functionNode = this.xmlDoc.SelectSingleNode("Root/收款功能描述区");
            string strKey = "";
            System.Windows.Forms.TreeNode treeFunction = new System.Windows.Forms.TreeNode();
            this.trGatKey.Nodes.Clear();
            for (int iIndex = 0; iIndex < functionNode.ChildNodes.Count; iIndex++)
            {
                string strName = UFIDA.Retail.Common.Tools.GetStringAttribute(functionNode.ChildNodes[iIndex] as System.Xml.XmlElement, "Name");
                strKey += "," + strName;
                treeFunction = new System.Windows.Forms.TreeNode();
                treeFunction.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(functionNode.ChildNodes[iIndex] as System.Xml.XmlElement, "Text");
                treeFunction.ImageIndex = 0;
                treeFunction.BackColor = System.Drawing.Color.White;
                treeFunction.ForeColor = System.Drawing.Color.Blue;
                treeFunction.Tag = functionNode.ChildNodes[iIndex];
                this.trGatKey.Nodes.Add(treeFunction);
            }
            System.Data.DataSet ds = new System.Data.DataSet();
            string strConn = Common.SysPara.GetSysPara("SysConn").ToString();	//获取系统连接串
            string strSql = "select fchrSettleID,fchrSettleCode,fchrSettleName from dbo.SettleStyle order by fchrSettleCode ";	//获取付款方式
            ds = Utility.SqlAccess.ExecuteDataset(strConn, System.Data.CommandType.Text, strSql);
            if (ds.Tables.Count > 0)
            {
                System.Xml.XmlNode root = this.xmlDoc.SelectSingleNode("Root/收款功能描述区");
                int iFunKeyCount = 0;
                int iNewKey = 65;
                foreach (System.Data.DataRow row in ds.Tables[0].Rows)
                {
                    if (strKey.Contains(Common.Tools.GetStringColumnValue(row["fchrSettleID"])) == false)
                    {
                        iFunKeyCount++;
                        System.Xml.XmlNode node = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, "功能键", "");
                        ((XmlElement)node).SetAttribute("Name", Common.Tools.GetStringColumnValue(row["fchrSettleID"]));
                        ((XmlElement)node).SetAttribute("Ctrl", "Control");
                        ((XmlElement)node).SetAttribute("Alt", "");
                        ((XmlElement)node).SetAttribute("KeyText", string.Format("Ctrl+{0}", ((Char)iNewKey).ToString()));
                        ((XmlElement)node).SetAttribute("Key", ((Char)iNewKey).ToString());
                        ((XmlElement)node).SetAttribute("Text", Common.Tools.GetStringColumnValue(row["fchrSettleName"]));
                        ((XmlElement)node).SetAttribute("IsDisplay", "True");
                        ((XmlElement)node).SetAttribute("Order", iFunKeyCount.ToString());
                        iNewKey++;
                        root.AppendChild(node);

                        treeFunction = new System.Windows.Forms.TreeNode();
                        treeFunction.Text = Common.Tools.GetStringColumnValue(row["fchrSettleName"]);
                        treeFunction.ImageIndex = 0;
                        treeFunction.BackColor = System.Drawing.Color.White;
                        treeFunction.ForeColor = System.Drawing.Color.Blue;
                        treeFunction.Tag = node;
                        this.trGatKey.Nodes.Add(treeFunction);
                    }
                }
            }
            else
            {
                return;
            }
            if (this.trGatKey.Nodes.Count > 0)
            {
                this.trGatKey.SelectedNode = this.trGatKey.Nodes[0];
            }
        }
        private void trKey_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
            if (this.trKey.SelectedNode != null)
            {
                System.Xml.XmlNode selNode = (System.Xml.XmlNode)this.trKey.SelectedNode.Tag;
                this.txtName.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode as System.Xml.XmlElement, "Name");
                this.txtCap.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode as System.Xml.XmlElement, "Text");
                this.txtKey.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode as System.Xml.XmlElement, "KeyText");
                this.ckKeyIsUsed.Checked = UFIDA.Retail.Common.Tools.GetBoolAttribute(selNode as System.Xml.XmlElement, "IsDisplay");
                this.txtCommand.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode.ChildNodes[0] as System.Xml.XmlElement, "名称");

                if (UFIDA.Retail.Common.Tools.GetBoolAttribute(selNode.ChildNodes[0] as System.Xml.XmlElement, "内部命令") == true)
                {
                    this.lbInner.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0008;

                    this.btCommand.Visible = false;
                    this.txtCommand.Enabled = false;
                    this.btDelete.Enabled = false;
                }
                else
                {
                    this.lbInner.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0009;
                    this.btCommand.Visible = true;
                    this.txtCommand.Enabled = true;
                    this.btDelete.Enabled = true;
                }
                this.trKey.SelectedNode.BackColor = System.Drawing.Color.Black;
                this.trKey.SelectedNode.ForeColor = System.Drawing.Color.White;

                bool isTouch = CommonOperator.Condition(selNode, true);//是否为触摸
                this.ckKeyIsUsed.Visible = isTouch;
                this.lbKeyCommand.Visible = !isTouch;
                this.cbKeyCommand.Visible = !isTouch;
                this.cbKeyCommand.Enabled = false;
            }
        }
        private void trGatKey_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
            if (this.trGatKey.SelectedNode != null)
            {
                System.Xml.XmlNode selNode = (System.Xml.XmlNode)this.trGatKey.SelectedNode.Tag;
                this.txtName.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode as System.Xml.XmlElement, "Name");
                this.txtCap.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode as System.Xml.XmlElement, "Text");
                this.txtKey.Text = UFIDA.Retail.Common.Tools.GetStringAttribute(selNode as System.Xml.XmlElement, "KeyText");
                this.trGatKey.SelectedNode.BackColor = System.Drawing.Color.Black;
                this.trGatKey.SelectedNode.ForeColor = System.Drawing.Color.White;
            }
        }

        /// <summary>
        /// 设置节点按键
        /// </summary>
        private void SetKey()
        {
            if (this.trColumn.SelectedNode == null)
            {
                return;
            }
            string strKeyText = this.txtKey.Text.Trim().Replace("无", "");

            if (this.txtName.Text.Trim().Equals(""))
            {
                return;
            }
            if (this.tabControl1.SelectedTab == tabVoch)
            {
                this.trKey.SelectedNode.Text = this.txtCap.Text;
                System.Xml.XmlNode node = (XmlNode)this.trKey.SelectedNode.Tag;
                node.Attributes["Text"].Value = this.txtCap.Text.ToString();
                node.Attributes["Name"].Value = this.txtName.Text.ToString();
                node.Attributes["Ctrl"].Value = strKeyText.Contains("Ctrl") == true ? "Control" : "";
                node.Attributes["Alt"].Value = strKeyText.Contains("Alt") == true ? "Alt" : "";
                strKeyText = strKeyText.Split("+".ToCharArray())[strKeyText.Split("+".ToCharArray()).Length - 1];
                node.Attributes["Key"].Value = strKeyText.Contains("Esc") == true ? "Escape" : strKeyText;//采用skey值能对应 
                node.Attributes["KeyText"].Value = this.txtKey.Text.Trim();
                node.Attributes["IsDisplay"].Value = this.ckKeyIsUsed.Checked.ToString();
                node.ChildNodes[0].Attributes["名称"].Value = this.txtCommand.Text.Trim();
                this.trKey.SelectedNode.Tag = node;
            }
            else
            {
                this.trGatKey.SelectedNode.Text = this.txtCap.Text;
                System.Xml.XmlNode node1 = (XmlNode)this.trGatKey.SelectedNode.Tag;
                node1.Attributes["Text"].Value = this.txtCap.Text.ToString();
                node1.Attributes["Name"].Value = this.txtName.Text.ToString();
                node1.Attributes["Ctrl"].Value = strKeyText.Contains("Ctrl") == true ? "Control" : "";
                node1.Attributes["Alt"].Value = strKeyText.Contains("Alt") == true ? "Alt" : "";
                strKeyText = strKeyText.Split("+".ToCharArray())[strKeyText.Split("+".ToCharArray()).Length - 1];
                node1.Attributes["Key"].Value = strKeyText.Contains("Esc") == true ? "Escape" : strKeyText;//采用skey值能对应 
                node1.Attributes["KeyText"].Value = this.txtKey.Text.Trim();
                this.trGatKey.SelectedNode.Tag = node1;
            }
        }

        private bool IsGroupKey(string strKeyName)
        {
            if (!strKeyName.Equals(""))
            {
                return true;
            }
            return false;
        }

        private string GetCustCommand()
        {
            System.Xml.XmlNodeList nodeList = this.xmlDoc.SelectNodes("Root/单据功能描述区/功能键[starts-with(@Name,'CustCommand')]");
            if (nodeList.Count == 0)
            {
                return "CustCommand1";
            }
            else
            {
                int iMax = 1;
                foreach (XmlNode node in nodeList)
                {
                    string strText = node.Attributes["Name"].InnerText.Substring(11);
                    if (!strText.Equals(string.Empty))
                    {
                        try
                        {
                            int iCur = Convert.ToInt32(strText);
                            if (iCur > iMax)
                            {
                                iMax = iCur;
                            }
                        }
                        catch { }
                    }
                }
                return string.Format("CustCommand{0}", (iMax + 1));
            }
        }

        private void btAdd_Click(object sender, System.EventArgs e)
        {
            string stext = string.Empty;
            if (Common.SysPara.GetString("UICultureName") == "zh-TW")
                stext = "[按鈕標題]";
            else if (Common.SysPara.GetString("UICultureName") == "en-US")
                stext = "[Button Text]";
            else
                stext = "[按钮标题]";
            System.Xml.XmlNode node = ((XmlNode)trKey.Nodes[trKey.Nodes.Count - 1].Tag).Clone();
            node.Attributes["Name"].Value = GetCustCommand();
            node.Attributes["Text"].Value = stext;
            node.Attributes["Ctrl"].Value = "";
            node.Attributes["Key"].Value = "";
            node.Attributes["KeyText"].Value = "";
            node.Attributes["IsDisplay"].Value = "Tree";
            node.Attributes["Type"].Value = "4";
            node.ChildNodes[0].Attributes["名称"].Value = "";
            node.ChildNodes[0].Attributes["内部命令"].Value = "False";
            System.Xml.XmlNode nodePre = (XmlNode)trKey.Nodes[trKey.Nodes.Count - 1].Tag;
            nodePre.ParentNode.InsertAfter(node, nodePre);
            System.Windows.Forms.TreeNode tn = new System.Windows.Forms.TreeNode();
            tn.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0010;
            tn.Tag = node;
            trKey.Nodes.Add(tn);
            trKey.SelectedNode = tn;
        }

        private void btCommand_Click(object sender, System.EventArgs e)
        {
            System.Windows.Forms.OpenFileDialog dt = new System.Windows.Forms.OpenFileDialog();
            dt.Filter = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0252;
            if (dt.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                txtCommand.Text = dt.FileName;
                SetKey();
            }
        }

        private void btDelete_Click(object sender, System.EventArgs e)
        {
            System.Xml.XmlNode nodeRootFun = this.xmlDoc.SelectSingleNode("Root/单据功能描述区");
            System.Xml.XmlNode node = (XmlNode)this.trKey.SelectedNode.Tag;
            nodeRootFun.RemoveChild(node);
            this.trKey.SelectedNode.Remove();

        }

        /// <summary>
        /// 控制设定按键（不能并发）
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (this.tabSetBool.SelectedTab == this.tabKey && this.txtKey.Focused == true)
            {
                char[] keysplit = new char[] { ',' };//Ctrl,LShiftKey,F10
                string keydata = keyData.ToString(); //Alt,Control,O     Control,F10
                string aText;
                int iSel;
                string temp = "";
                if (keydata.Contains("Alt") && keydata.Contains("Control"))   //Alt,Control,O 
                {
                    if (keydata.Split(keysplit).Length > 2)
                    {
                        iSel = keydata.Split(keysplit)[0].Length;
                        if (iSel.Equals(1))
                        {
                            if (!IsAllowRepeatKey("Control", "Alt", keydata.Split(keysplit)[0])) { return true; }
                            aText = "Ctrl+Alt+" + keydata.Split(keysplit)[0];
                            this.txtKey.Text = aText;
                            SetKey();
                            return true;
                        }
                    }
                }
                if (keydata.Contains("Control"))          //Control,F10,Control,F5
                {
                    iSel = keydata.Split(keysplit)[0].Length;
                    if (iSel.Equals(1) && keydata.Split(keysplit).Length == 2)
                    {
                        if (!IsAllowRepeatKey("Control", "", keydata.Split(keysplit)[0])) { return true; }
                        temp = "Ctrl+" + keydata.Split(keysplit)[0];
                        this.txtKey.Text = temp;
                        SetKey();
                        return true;
                    }
                }
                if (keydata.Split(keysplit)[0].Length.Equals(2) || keydata.Split(keysplit)[0].Length.Equals(3))
                {
                    if (keydata.Split(keysplit).Length == 1)//F1 input 
                    {
                        int j;
                        if (keydata.Substring(0, 1).Equals("F") && int.TryParse(keydata.Substring(1, 1), out j))
                        {
                            if (!IsAllowRepeatKey("", "", keydata)) { return true; }
                            this.txtKey.Text = keydata;
                            SetKey();
                            return true;
                        }
                    }
                }
                if (keydata.Contains("Control"))
                {
                    if (keydata.Split(keysplit).Length.Equals(2) || keydata.Split(keysplit).Length.Equals(3))//Control,F10,Control,F5
                    {
                        if (keydata.Split(keysplit)[0].Length <= 1 || keydata.Split(keysplit)[0].Length >= 4 || !keydata.Split(keysplit)[0].Contains("F"))
                        {
                            return false;
                        }
                        if (keydata.Contains("Alt"))
                        {
                            this.txtKey.Text = "Ctrl+Alt+" + keydata.Split(keysplit)[0];
                        }
                        else
                        {
                            this.txtKey.Text = "Ctrl+" + keydata.Split(keysplit)[0];
                        }
                        SetKey();
                        return true;
                    }
                }
                if (keydata.Equals("Delete"))//防止误操作，Delete键全局占用 
                {
                    if (!IsAllowRepeatKey("", "", keydata)) { return true; }
                    this.txtKey.Text = "Delete";
                    SetKey();
                    return true;
                }
                if (keydata.Equals("Escape"))
                {
                    if (!IsAllowRepeatKey("", "", keydata)) { return true; }
                    this.txtKey.Text = "Esc";//Esc
                    SetKey();
                    return true;
                }
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
        private bool IsAllowRepeatKey(string Ctrl, string Alt, string key)
        {
            System.Xml.XmlNode node;
            string node_Ctrl = "";
            string node_Alt = "";
            string node_Key = "";
            if (this.trKey.SelectedNode != null)
            {
                node = (System.Xml.XmlNode)this.trKey.SelectedNode.Tag;
                node_Ctrl = UFIDA.Retail.Common.Tools.GetStringAttribute(node as System.Xml.XmlElement, "Ctrl");
                node_Alt = UFIDA.Retail.Common.Tools.GetStringAttribute(node as System.Xml.XmlElement, "Alt");
                node_Key = UFIDA.Retail.Common.Tools.GetStringAttribute(node as System.Xml.XmlElement, "Key");
                if (node_Ctrl.Equals(Ctrl) && node_Alt.Equals(Alt) && node_Key.Equals(key))//如果与当前节点按下的键相同，则不做比较
                {
                    return true;
                }
            }
            TreeView treeForCheck;
            if (this.tabControl1.SelectedTab == tabVoch)
            {
                treeForCheck = trKey;
            }
            else
            {
                treeForCheck = trGatKey;
            }
            for (int i = 0; i < treeForCheck.Nodes.Count; i++)
            {
                node = (System.Xml.XmlNode)treeForCheck.Nodes[i].Tag;
                node_Ctrl = UFIDA.Retail.Common.Tools.GetStringAttribute(node as System.Xml.XmlElement, "Ctrl");
                node_Alt = UFIDA.Retail.Common.Tools.GetStringAttribute(node as System.Xml.XmlElement, "Alt");
                node_Key = UFIDA.Retail.Common.Tools.GetStringAttribute(node as System.Xml.XmlElement, "Key");
                if (node_Ctrl.Equals(Ctrl) && node_Alt.Equals(Alt) && node_Key.Equals(key))
                {
                    if (UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0006").Equals(System.Windows.Forms.DialogResult.Yes))
                    {
                        return true;
                    }
                    return false;
                }
            }
            return true;
        }

        private void btSetKey_Click(object sender, System.EventArgs e)
        {
        }


        private void txtKey_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (Convert.ToInt32(e.KeyChar).Equals(8))//back 
            {
                this.txtKey.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0011;
            }
            e.Handled = true;
        }

        private void txtKey_MouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            this.txtKey.SelectionStart = this.txtKey.Text.Length;
        }
    }
}

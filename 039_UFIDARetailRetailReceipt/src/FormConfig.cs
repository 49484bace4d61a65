/*
 * Lets the user edit a receipt-screen layout held in the shared XmlDocument xmlDoc and save it as
 * a template file. The column members under Root/开单实体区/SingleItem and Root/促销活动区 are listed in two
 * tree views, and each tree node carries its XmlNode in Tag. Selecting a node copies that node's
 * attributes into editor controls. The edits flow back into the XML only when a Set...Operation
 * method runs, which happens when a node is left (BeforeSelect), before a move, and before a save.
 * The move buttons reorder the XML siblings and the tree nodes together, and set the shared
 * isUpDown flag so the selection change they cause does not copy the editors into the wrong node.
 * Other handlers reload xmlDoc from a chosen file or the default template, or write it to a chosen
 * path with a logo picture beside it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using System.Xml;
using System.IO;
using System.Data.SqlClient;
using UFIDA.Retail.Discount;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormConfig : Form
    {
        /// <summary>
        /// Rebuilds trColumn from the SingleItem members that pass IsConfig, keeping their XML
        /// order so that tree index i and the i-th listed sibling stay in step. The move buttons
        /// rely on that correspondence.
        /// </summary>
        private void IniGrid()
        {
            //初始化库存项次数据
            SetItemFreeUsedColumn();
            //清空treeView
            XmlNode xmlNode = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");
            XmlNode node;
            bool isDisplay = false;
            this.trColumn.Nodes.Clear();
            // The used user-defined item captions are read once before the loop, so each member
            // lookup below is an in-memory DataTable.Select rather than another query.
            string oleConn = "SELECT fchrDicDbName , fchrItem  FROM RMUserDefBase with (nolock) WHERE fbitUsed = 1";
            DataTable dtUsed = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, oleConn);

            for (int i = 0; i < xmlNode.ChildNodes.Count; i++)
            {
                isDisplay = IsConfig(xmlNode.ChildNodes[i]);
                if (isDisplay)
                {
                    node = xmlNode.ChildNodes[i];
                    //给设置页面的dataGridView设值
                    TreeNode treeNode = new TreeNode();
                    treeNode.Text = string.Format("{0}", node.Attributes["Caption"].Value);
                    // For members whose MappingName contains fchrItemCDef, the caption comes from
                    // the RMUserDefBase row whose fchrDicDbName equals that mapping name. When no
                    // row matches, the XML Caption is kept.
                    if (node.Attributes["MappingName"].Value.Contains("fchrItemCDef"))
                    {
                        DataRow[] drRows = dtUsed.Select(string.Format("fchrDicDbName='{0}'", node.Attributes["MappingName"].Value));
                        if (drRows.Length > 0)
                        {
                            treeNode.Text = Tools.GetStringColumnValue(drRows[0]["fchrItem"]);
                        }
                    }
                    // Displayed members are drawn blue with image 0 and hidden ones use image 1.
                    // tree_BeforeSelect and btUp_Click restore the same convention when a node
                    // stops being highlighted.
                    if (Tools.GetBoolAttribute(node as XmlElement, "IsDisplay"))
                    {
                        treeNode.ForeColor = Color.Blue;
                        treeNode.ImageIndex = 0;
                    }
                    else
                    {
                        treeNode.ImageIndex = 1;
                    }
                    // Tag is the only link from a tree node back to its XML member; every edit and
                    // move handler reads and writes the XML through it.
                    treeNode.Tag = node;
                    this.trColumn.Nodes.Add(treeNode);
                }
            }
            // Setting SelectedNode raises AfterSelect, which fills the editor controls for the
            // first member. An empty tree leaves the editors unchanged.
            if (this.trColumn.Nodes.Count > 0)
            {
                this.trColumn.SelectedNode = this.trColumn.Nodes[0];
            }
            // The move handlers cast the sender's Tag to a TreeView, so one handler can serve any
            // button whose Tag is set this way.
            this.btUp.Tag = this.trColumn;
            this.btDown.Tag = this.trColumn;
            this.btGridFirst.Tag = this.trColumn;
            this.btGridEnd.Tag = this.trColumn;
        }
        /// <summary>
        /// 初始化促销管理的实体列
        /// </summary>
        private void IniPromotionGrid()
        {
            //清空treeView
            XmlNode xmlNode = xmlDoc.SelectSingleNode("Root/促销活动区");
            XmlNode node;
            bool isDisplay = false;
            //Pro
            this.trProColumn.Nodes.Clear();
            // Uses the same IsConfig filtering and colouring as IniGrid, but without the
            // RMUserDefBase caption lookup.
            for (int i = 0; i < xmlNode.ChildNodes.Count; i++)
            {
                isDisplay = IsConfig(xmlNode.ChildNodes[i]);
                if (isDisplay)
                {
                    node = xmlNode.ChildNodes[i];
                    //给设置页面的dataGridView设值
                    TreeNode treeNode = new TreeNode();
                    treeNode.Text = string.Format("{0}", node.Attributes["Caption"].Value);
                    if (Tools.GetBoolAttribute(node as XmlElement, "IsDisplay"))
                    {
                        treeNode.ForeColor = Color.Blue;
                        treeNode.ImageIndex = 0;
                    }
                    else
                    {
                        treeNode.ImageIndex = 1;
                    }
                    treeNode.Tag = node;
                    //Pro
                    this.trProColumn.Nodes.Add(treeNode);
                }
            }
            if (this.trProColumn.Nodes.Count > 0)
            {
                //Pro
                this.trProColumn.SelectedNode = this.trProColumn.Nodes[0];
            }
            //Pro
            this.btProUp.Tag = this.trProColumn;
            this.btProDown.Tag = this.trProColumn;
            this.btProGridFirst.Tag = this.trProColumn;
            this.btProGridEnd.Tag = this.trProColumn;
        }

        /// <summary>
        /// 获取零售实体库存项次内容
        /// </summary>
        /// <returns></returns>
        private DataTable GetItemFreeUsedColumn()
        {
            // Starts as an empty table, so the caller's row loop does nothing when the query
            // yields no tables.
            DataTable dataSource = new DataTable();
            try
            {
                // Uses the SysConn parameter as the connection string, which is not the
                // SysPara.ConnectionString that IniGrid queries.
                string oleConn = SysPara.GetSysPara("SysConn").ToString();
                string oleSql = "SELECT fchrItemName , fchrFieldName FROM UserDefine";
                //获取零售实体使用的项次信息
                DataSet ds = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(oleConn, System.Data.CommandType.Text, oleSql);
                if (ds.Tables.Count > 0)
                {
                    dataSource = ds.Tables[0];
                }
            }
            catch
            {
                // Any failure while connecting or querying is swallowed and produces an empty
                // table, not an exception.
                dataSource = new DataTable();
            }
            return dataSource;
        }

        /// <summary>
        /// 设置开单实体设置界面的列显示内容
        /// </summary>
        private void SetItemFreeUsedColumn()
        {
            XmlNode itemNode = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");
            // The IsInitialized attribute makes the caption copy run only once per document. Once
            // a document saved with "True" is loaded, the UserDefine table is no longer consulted.
            bool config = Tools.GetBoolAttribute(itemNode as XmlElement, "IsInitialized");
            if (!config)
            {
                DataTable dt = this.GetItemFreeUsedColumn();
                string MappingName = "";
                string Caption = "";
                string path = "";
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    MappingName = Tools.GetStringColumnValue(dt.Rows[i]["fchrFieldName"]);
                    Caption = Tools.GetStringColumnValue(dt.Rows[i]["fchrItemName"]);
                    // The field name is lowercased before it is placed in the XPath, and XPath
                    // comparison is case-sensitive. A field "ABC" therefore matches only a member
                    // whose MappingName is exactly "abc".
                    path = string.Format("Root/开单实体区/SingleItem/Member[@MappingName='{0}']", MappingName.ToLower());
                    XmlNode valueNode = xmlDoc.SelectSingleNode(path);
                    // Field names with no matching member are skipped silently.
                    if (valueNode != null)
                    {
                        valueNode.Attributes["Caption"].Value = Caption;
                    }
                }
                // The flag is set even when the table is empty. It changes only the in-memory
                // document until xmlDoc is saved.
                itemNode.Attributes["IsInitialized"].Value = "True";
            }
        }

        /// <summary>
        /// 检查是否符合：“IsConfig=True”及满足Conditions的条件。
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private bool IsConfig(XmlNode node)
        {
            // A member is offered for configuration only if it has a non-empty Caption, IsConfig
            // is true, and any Conditions expression evaluates true. A member with no Conditions
            // skips the last test.
            XmlElement attr = node as XmlElement;
            //判断是否有显示的项次
            if (Tools.GetStringAttribute(attr, "Caption") == string.Empty)
            {
                return false;
            }
            if (!Tools.GetBoolAttribute(attr, "IsConfig"))
            {
                return false;
            }
            string conditions = Tools.GetStringAttribute(attr, "Conditions");
            if (conditions.Length > 0)
            {
                // Conditions is evaluated by SysPara.ExecuteParamLogic, so whether a member
                // appears can depend on system parameters at load time.
                if (!SysPara.ExecuteParamLogic(conditions))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Maps a stored Align value, case-insensitively, to the combo box text. For example,
        /// "Right", "r" and "1" give 居右, "2", "c" and "center" give 居中, and anything unrecognised,
        /// including an empty string, gives 居左.
        /// </summary>
        private string GetAlign(string align)
        {
            align = align.ToLower();
            string ret = "";
            switch (align)
            {
                case "right":
                case "1":
                case "r":
                    ret = "居右";
                    break;
                case "left":
                case "l":
                case "3":
                    ret = "居左";
                    break;
                case "c":
                case "center":
                case "2":
                    ret = "居中";
                    break;
                default:
                    ret = "居左";
                    break;
            }
            return ret;
        }
        /// <summary>
        /// Maps the combo box text back to the value stored in Align. For example, 居右 or "1" gives
        /// "Right", 居中 or "2" gives "Center", and any other text gives "Left". The initial "Center"
        /// is always overwritten by a case.
        /// </summary>
        private string SetAlign(string align)
        {
            string ret = "Center";
            switch (align)
            {
                case "1":
                case "居右":
                    ret = "Right";
                    break;
                case "居左":
                case "3":
                    ret = "Left";
                    break;
                case "居中":
                case "2":
                    ret = "Center";
                    break;
                default:
                    ret = "Left";
                    break;
            }
            return ret;
        }

        /// <summary>
        /// Copies the newly selected member's attributes into the editors. The caption comes from
        /// the tree text rather than the XML, so a caption taken from RMUserDefBase is what gets
        /// edited.
        /// </summary>
        private void trColumn_AfterSelect(object sender, TreeViewEventArgs e)
        {
            XmlNode node = this.trColumn.SelectedNode.Tag as XmlNode;
            this.txtCaption.Text = this.trColumn.SelectedNode.Text;
            this.txtWidth.Text = Tools.GetStringAttribute(node as XmlElement, "Width");
            this.cbAlign.Text = this.GetAlign(Tools.GetStringAttribute(node as XmlElement, "Align"));
            this.cbIsDisplay.Checked = Tools.GetBoolAttribute(node as XmlElement, "IsDisplay");
            this.cbIsDisplayGrid.Checked = Tools.GetBoolAttribute(node as XmlElement, "IsInGrid");
            this.lbMappingName.Text = Tools.GetStringAttribute(node as XmlElement, "MappingName");

            // Black-on-white marks the current node. tree_BeforeSelect undoes it when another node
            // is chosen.
            this.trColumn.SelectedNode.BackColor = Color.Black;
            this.trColumn.SelectedNode.ForeColor = Color.White;
        }

        private void trProColumn_AfterSelect(object sender, TreeViewEventArgs e)
        {
            XmlNode node = this.trProColumn.SelectedNode.Tag as XmlNode;
            this.txtProCaption.Text = this.trProColumn.SelectedNode.Text;
            this.txtProWidth.Text = Tools.GetStringAttribute(node as XmlElement, "Width");
            this.cbProAlign.Text = this.GetAlign(Tools.GetStringAttribute(node as XmlElement, "Align"));
            this.cbProIsDisplay.Checked = Tools.GetBoolAttribute(node as XmlElement, "IsDisplay");
            this.cbProIsDisplayGrid.Checked = Tools.GetBoolAttribute(node as XmlElement, "IsInGrid");
            this.lbProMappingName.Text = Tools.GetStringAttribute(node as XmlElement, "MappingName");

            this.trProColumn.SelectedNode.BackColor = Color.Black;
            this.trProColumn.SelectedNode.ForeColor = Color.White;
        }
        /// <summary>
        /// Writes the editor values into the selected member's XML attributes. It returns without
        /// writing anything when nothing is selected or GridValidate fails, so an invalid caption
        /// or width is kept out of the XML and is lost when the selection moves.
        /// </summary>
        private void SetColumnOperation()
        {
            if (this.trColumn.SelectedNode == null)
            {
                return;
            }
            bool ret = GridValidate();
            if (!ret)
            {
                return;
            }
            // The tree text and the XML Caption are updated together, so a later move, which
            // copies text and Tag separately, stays consistent.
            this.trColumn.SelectedNode.Text = string.Format("{0}", this.txtCaption.Text.Trim());
            XmlNode node = this.trColumn.SelectedNode.Tag as XmlNode;
            node.Attributes["Caption"].Value = this.txtCaption.Text.Trim();
            // bool.ToString stores "True" or "False", which is the form Tools.GetBoolAttribute
            // reads back elsewhere in the form.
            node.Attributes["IsDisplay"].Value = this.cbIsDisplay.Checked.ToString();
            node.Attributes["IsInGrid"].Value = this.cbIsDisplayGrid.Checked.ToString();
            node.Attributes["Width"].Value = this.txtWidth.Text.Trim();
            node.Attributes["Align"].Value = SetAlign(this.cbAlign.Text);
        }
        /// <summary>
        /// Unlike SetColumnOperation, only a non-empty caption is required here. The width text is
        /// stored exactly as typed.
        /// </summary>
        private void SetProColumnOperation()
        {
            if (this.trProColumn.SelectedNode == null)
            {
                return;
            }
            if (this.txtProCaption.Text.Trim().Equals(""))
            {
                return;
            }
            this.trProColumn.SelectedNode.Text = string.Format("{0}", this.txtProCaption.Text.Trim());
            XmlNode node = this.trProColumn.SelectedNode.Tag as XmlNode;
            node.Attributes["Caption"].Value = this.txtProCaption.Text.Trim();
            node.Attributes["IsDisplay"].Value = this.cbProIsDisplay.Checked.ToString();
            node.Attributes["IsInGrid"].Value = this.cbProIsDisplayGrid.Checked.ToString();
            node.Attributes["Width"].Value = this.txtProWidth.Text.Trim();
            node.Attributes["Align"].Value = SetAlign(this.cbProAlign.Text);
        }
        /// <summary>
        /// Accepts a non-empty caption and a width that parses as an Int32 no greater than 512. For
        /// example, "512" passes, while "513" or "abc" fail.
        /// </summary>
        private bool GridValidate()
        {
            int width = 0;

            if (this.txtCaption.Text.Trim().Equals(""))
            {
                return false;
            }
            if (!Int32.TryParse(this.txtWidth.Text.Trim(), out width))
            {
                return false;
            }
            if (width > 512)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// //选择前事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tree_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
            // BeforeSelect fires while tv.SelectedNode is still the node being left, so this is
            // the point where the editors are flushed into that node's XML. Both column writers
            // run whichever tree raised the event, and each one returns early when its own tree
            // has no selection.
            TreeView tv = sender as TreeView;
            if (tv.SelectedNode == null)
            {
                return;
            }
            // A move handler sets isUpDown before changing the selection. The node being left then
            // already holds swapped Text and Tag, and writing the editors would put the moved
            // member's values into its neighbour.
            if (!isUpDown)
            {
                this.SetColumnOperation();
                SetProColumnOperation();
                this.SetKey();
                this.SetVip();
            }
            // The flag is consumed here so that only the one selection change caused by a move
            // skips the flush.
            isUpDown = false;
            XmlNode node = tv.SelectedNode.Tag as XmlNode;
            if (Tools.GetBoolAttribute(node as XmlElement, "IsDisplay"))
            {
                tv.SelectedNode.BackColor = Color.White;
                tv.SelectedNode.ForeColor = Color.Blue;
                tv.SelectedNode.ImageIndex = 0;
            }
            else
            {
                tv.SelectedNode.BackColor = Color.White;
                tv.SelectedNode.ForeColor = Color.Black;
                tv.SelectedNode.ImageIndex = 1;
            }
            // A member that fails CommonOperator.Condition keeps image 1 even when IsDisplay is
            // true.
            bool blnCondition = CommonOperator.Condition(node, true);
            if (!blnCondition)
            {
                tv.SelectedNode.ImageIndex = 1;
            }
        }

        /// <summary>
        /// 获取零售快捷键 选择事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Gettree_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
            // Flushes the shortcut-key editors into the node being left unless a move is in
            // progress. It then always redraws that node blue with image 0. This handler does not
            // clear isUpDown.
            TreeView tv = sender as TreeView;
            if (tv.SelectedNode == null)
            {
                return;
            }
            if (!isUpDown)
            {
                this.SetGatKey();
            }
            XmlNode node = tv.SelectedNode.Tag as XmlNode;
            tv.SelectedNode.BackColor = Color.White;
            tv.SelectedNode.ForeColor = Color.Blue;
            tv.SelectedNode.ImageIndex = 0;
        }
        /// <summary>
        /// 设置快捷键 选择事件
        /// </summary>
        private void SetGatKey()
        {
            // Writes the shortcut editors into the selected trKey node's XML. It requires a
            // selection in trColumn and a non-empty txtName before anything is written.
            if (this.trColumn.SelectedNode == null)
            {
                return;
            }
            // The text "无" is removed before parsing, so a key text of exactly "无" produces empty
            // Ctrl, Alt and Key values.
            string Key = this.txtKey.Text.Trim().Replace("无", "");

            if (this.txtName.Text.Trim().Equals(""))
            {
                return;
            }
            this.trKey.SelectedNode.Text = this.txtCap.Text;
            XmlNode node = this.trKey.SelectedNode.Tag as XmlNode;
            node.Attributes["Text"].Value = this.txtCap.Text;
            node.Attributes["Name"].Value = this.txtName.Text;
            // Example: "Ctrl+Alt+F5" gives Ctrl="Control", Alt="Alt" and, after the split on '+',
            // Key="F5". Any segment containing "Esc" is stored as "Escape". KeyText keeps the full
            // typed text so it can be shown again.
            node.Attributes["Ctrl"].Value = Key.Contains("Ctrl") ? "Control" : "";
            node.Attributes["Alt"].Value = Key.Contains("Alt") ? "Alt" : "";
            Key = Key.Split("+".ToCharArray())[Key.Split("+".ToCharArray()).Length - 1];
            node.Attributes["Key"].Value = Key.Contains("Esc") ? "Escape" : Key;
            node.Attributes["KeyText"].Value = this.txtKey.Text.Trim();
            // The command name is stored on the member's first child element, so every key member
            // needs at least one child that has this attribute.
            node.ChildNodes[0].Attributes["名称"].Value = this.txtCommand.Text.Trim();
            this.trKey.SelectedNode.Tag = node;
        }
        /// <summary>
        /// Moves the selected member up by one position in both the XML and the tree. Index 0 is
        /// left unchanged.
        /// </summary>
        private void btUp_Click(object sender, EventArgs e)
        {
            Button bt = (Button)sender;
            TreeView treeView = (TreeView)bt.Tag;
            if (treeView.SelectedNode.Index > 0)
            {
                // Pending edits are flushed before isUpDown is set, while the tree node and its
                // Tag still refer to the same member.
                this.SetColumnOperation();
                this.SetKey();
                this.SetVip();
                isUpDown = true;
                int currIndex = treeView.SelectedNode.Index;
                XmlNode preNode = treeView.Nodes[currIndex - 1].Tag as XmlNode;
                XmlNode currentNode = treeView.SelectedNode.Tag as XmlNode;

                // The member is cloned and the clone inserted before its predecessor, and then the
                // original is removed. The original becomes detached, which is why the tree node's
                // Tag is switched to the clone below.
                XmlNode index = currentNode.Clone() as XmlNode;
                XmlNode parent = currentNode.ParentNode as XmlNode;
                string preText = treeView.Nodes[currIndex - 1].Text;
                string currText = treeView.SelectedNode.Text;

                parent.InsertBefore(index, preNode);
                parent.RemoveChild(currentNode);

                // Instead of moving TreeNode objects, the two neighbours swap Text and Tag.
                // Setting SelectedNode then raises BeforeSelect with isUpDown true, so no editors
                // are written.
                treeView.Nodes[currIndex - 1].Text = currText;
                treeView.Nodes[currIndex - 1].Tag = index;
                treeView.SelectedNode = treeView.Nodes[currIndex - 1];

                treeView.Nodes[currIndex].Text = preText;
                treeView.Nodes[currIndex].Tag = preNode;
                // The node now holding the predecessor gets its display colour and image back from
                // that member's IsDisplay value.
                if (Tools.GetBoolAttribute(preNode as XmlElement, "IsDisplay"))
                {
                    treeView.Nodes[currIndex].BackColor = Color.White;
                    treeView.Nodes[currIndex].ForeColor = Color.Blue;
                    treeView.Nodes[currIndex].ImageIndex = 0;
                }
                else
                {
                    treeView.Nodes[currIndex].BackColor = Color.White;
                    treeView.Nodes[currIndex].ForeColor = Color.Black;
                    treeView.Nodes[currIndex].ImageIndex = 1;
                }
            }
        }
        /// <summary>
        /// Moves the selected member down by one position, mirroring btUp_Click: clone, insert
        /// after the next sibling, remove the original, then swap Text and Tag between the two tree
        /// nodes.
        /// </summary>
        private void btDown_Click(object sender, EventArgs e)
        {
            Button bt = (Button)sender;
            TreeView treeView = (TreeView)bt.Tag;
            if (treeView.SelectedNode.Index < treeView.Nodes.Count - 1)
            {
                this.SetColumnOperation();
                this.SetKey();
                this.SetVip();
                isUpDown = true;
                XmlNode nextNode = treeView.Nodes[treeView.SelectedNode.Index + 1].Tag as XmlNode;//下节点
                XmlNode currentNode = treeView.SelectedNode.Tag as XmlNode;
                XmlNode preNode = currentNode.Clone() as XmlNode;
                XmlNode parent = currentNode.ParentNode as XmlNode;
                parent.InsertAfter(preNode, nextNode);
                parent.RemoveChild(currentNode);
                string nextText = treeView.Nodes[treeView.SelectedNode.Index + 1].Text;
                string currText = treeView.SelectedNode.Text;

                // SelectedNode still refers to the upper tree node here, so "Index + 1" keeps
                // pointing at the lower neighbour until the selection moves at the end.
                treeView.SelectedNode.Text = nextText;
                treeView.SelectedNode.Tag = treeView.Nodes[treeView.SelectedNode.Index + 1].Tag as XmlNode;//下节点
                treeView.Nodes[treeView.SelectedNode.Index + 1].Text = currText;
                treeView.Nodes[treeView.SelectedNode.Index + 1].Tag = preNode;
                // The final selection change raises BeforeSelect on the upper node with isUpDown
                // true, which redraws it from the member it now holds.
                treeView.SelectedNode = treeView.Nodes[treeView.SelectedNode.Index + 1];
            }
        }

        /// <summary>
        /// Moves the selected member to the end of both the XML list and the tree. isUpDown is set
        /// before the flush, unlike in btUp_Click and btDown_Click.
        /// </summary>
        private void btGridEnd_Click(object sender, EventArgs e)
        {
            Button bt = (Button)sender;
            TreeView treeView = (TreeView)bt.Tag;
            if (treeView.SelectedNode.Index < treeView.Nodes.Count - 1)
            {
                isUpDown = true;
                this.SetColumnOperation();
                this.SetKey();
                this.SetVip();

                XmlNode node = treeView.SelectedNode.Tag as XmlNode;
                XmlNode newNode = node.Clone() as XmlNode;
                XmlNode frstNode = treeView.Nodes[0].Tag as XmlNode;

                // The parent is reached through the first tree node's member, which relies on all
                // tree members being siblings under one XML element.
                XmlNode parentNode = frstNode.ParentNode as XmlNode;
                parentNode.RemoveChild(node);
                // AppendChild places the clone after every child of the parent, including members
                // that IsConfig kept out of the tree.
                parentNode.AppendChild(newNode);

                TreeNode frstTreeNode = new TreeNode();
                frstTreeNode.Tag = newNode;
                frstTreeNode.Text = treeView.SelectedNode.Text;

                // The old tree node is removed and a new one is appended with the same text.
                // Colour and image are not copied, so the new node starts with default styling.
                treeView.Nodes.RemoveAt(treeView.SelectedNode.Index);

                treeView.Nodes.Add(frstTreeNode);
                treeView.SelectedNode = frstTreeNode;
            }
        }

        /// <summary>
        /// Moves the selected member to the top. The clone is inserted before the member shown
        /// first in the tree, so members hidden from the tree that precede it stay ahead of it in
        /// the XML.
        /// </summary>
        private void btGridFirst_Click(object sender, EventArgs e)
        {
            Button bt = (Button)sender;
            TreeView treeView = (TreeView)bt.Tag;
            if (treeView.SelectedNode.Index > 0)
            {
                isUpDown = true;
                this.SetColumnOperation();
                this.SetKey();
                this.SetVip();

                XmlNode node = treeView.SelectedNode.Tag as XmlNode;
                XmlNode newNode = node.Clone() as XmlNode;
                XmlNode frstNode = treeView.Nodes[0].Tag as XmlNode;

                XmlNode parentNode = frstNode.ParentNode as XmlNode;
                parentNode.RemoveChild(node);
                parentNode.InsertBefore(newNode, frstNode);

                TreeNode frstTreeNode = new TreeNode();
                frstTreeNode.Tag = newNode;
                frstTreeNode.Text = treeView.SelectedNode.Text;

                treeView.Nodes.RemoveAt(treeView.SelectedNode.Index);

                // The replacement tree node is inserted at index 0 and selected, so the editors
                // follow the moved member.
                treeView.Nodes.Insert(0, frstTreeNode);
                treeView.SelectedNode = frstTreeNode;
            }
        }

        private void FormConfig_Load(object sender, EventArgs e)
        {
            // IniForm is called first, before the tab page is removed.
            this.IniForm();
            // tabPage3 is removed from the tab control when the form loads, so it is never shown.
            this.tabSetBool.TabPages.Remove(this.tabPage3);
        }

        private void btOK_Click(object sender, EventArgs e)
        {
            // IsAllDisplay flushes pending edits and requires at least one displayed column with a
            // non-zero width before anything is saved.
            if (this.IsAllDisplay())
            {//保存当前设置 关闭窗口
                if (this.fontManager != null)
                {
                    this.fontManager.Apply();
                }

                // The discount section is cloned before the save and passed to TemplateSave.
                XmlNode rateNode = xmlDoc.SelectSingleNode("Root/折扣").Clone();
                // Resolves to <DataPath>\xml\Receipt\<template file>.xml, where the file name is
                // taken from templateName through Tools.GetTemplateFile.
                string path = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), Tools.GetTemplateFile(templateName));
                TemplateSave(rateNode, path, "", false);
                this.Close();
            }
            else
            {
                // When the check fails, nothing is written and the form stays open with the first
                // tab brought forward.
                ItemData.MessageBox("开单界面设置", "KDJM0010");
                this.tabSetBool.SelectedTab = this.tabPage1;
            }
        }

        /// <summary>
        /// Enables or disables the exit, OK, export, import and reset buttons together, as one
        /// group.
        /// </summary>
        private void SetButtonNotEnabled()
        {
            this.btExit.Enabled = false;
            this.btOK.Enabled = false;
            this.btExport.Enabled = false;
            this.btImport.Enabled = false;
            this.btResumeDefault.Enabled = false;
        }
        private void SetButtonEnabled()
        {
            this.btExit.Enabled = true;
            this.btOK.Enabled = true;
            this.btExport.Enabled = true;
            this.btImport.Enabled = true;
            this.btResumeDefault.Enabled = true;
        }
        /// <summary>
        /// Returns true as soon as a SingleItem member has IsDisplay true and a width other than 0.
        /// For example, if the only displayed member has Width="0", the loop ends with false. An
        /// empty member list also gives false.
        /// </summary>
        private bool IsAllDisplay()
        {
            // Running the editor writers first makes the check see the values currently on screen,
            // not only the values last stored in the XML.
            this.SetColumnOperation();
            this.SetKey();
            this.SetVip();

            XmlNode gridNode = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");//  Root/开单实体区/SingleItem
            XmlNode node;
            int iWidth = 0;
            bool isDisplay1 = false;
            for (int i = 0; i < gridNode.ChildNodes.Count; i++)
            {
                node = gridNode.ChildNodes[i];
                isDisplay1 = Tools.GetBoolAttribute(node as XmlElement, "IsDisplay");
                iWidth = Tools.GetIntAttribute(node as XmlElement, "Width");
                if (isDisplay1 && iWidth.Equals(0))
                {
                    isDisplay1 = false;
                }
                if (isDisplay1)//当有一项isdisplay==Ture 终止循环 
                {
                    break;
                }
            }
            return isDisplay1;
        }
        /// <summary>
        /// txtWidth 限制只能输入数字 和backspace
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtWidth_KeyPress(object sender, KeyPressEventArgs e)
        {
            int result = 0;
            // A single character parses as an Int32 only if it is a digit, so minus, plus and
            // letters are rejected. Character code 8 is still allowed.
            if (Int32.TryParse(e.KeyChar.ToString(), out result)
                || Convert.ToInt32(e.KeyChar).Equals(8))//8表示backspace
            {
                e.Handled = false;
                return;
            }
            e.Handled = true;
        }
        /// <summary>
        /// txtWidth输入数据改变
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtWidth_TextChanged(object sender, EventArgs e)
        {
            // Leading zeros are stripped once the text is longer than one character. For example,
            // "007" becomes "7" and "00" becomes "" and then "0". Assigning Text raises this event
            // again, but a one-character value stops the loop.
            TextBox tb = (TextBox)sender;
            if (tb.Text.Trim().Length > 1)
            {
                tb.Text = tb.Text.Trim().TrimStart("0".ToCharArray());
                if (tb.Text.Trim().Equals(""))
                {
                    tb.Text = "0";
                }
            }
        }
        /// <summary>
        /// 恢复默认设置事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btResumeDefault_Click(object sender, EventArgs e)
        {
            // After confirmation, reloads the default template "单据_零售单", applies the resources for
            // the UI culture, and overwrites the user's template file with the result.
            if (!UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0005").Equals(DialogResult.Yes))
            {
                return;
            }
            objColorDialog.Reset();
            // The culture comes from the UICultureName setting and selects which resource file
            // Tools.GetResFile picks for the default template.
            System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"));
            XmlNode rateNode = xmlDoc.SelectSingleNode("Root/折扣").Clone();
            string resTemName = "单据_零售单";
            string defaultPath = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), resTemName);
            // Loading replaces everything in xmlDoc, including any edits that have not been saved.
            xmlDoc.Load(defaultPath);
            Tools.ApplyXmlResource(xmlDoc, Tools.GetResFile(defaultPath, culture));
            string userPath = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), this.GetTemplateFile(this.templateName));
            // The logo is reset to the default one, and picLog.Tag is cleared so that no custom
            // picture path remains.
            XmlNode corpLogo = xmlDoc.SelectSingleNode("Root/CorpLogo");
            if (corpLogo != null)
            {
                corpLogo.Attributes["IsDefaultLogo"].Value = "True";
                this.picLog.Tag = "";
            }

            if (File.Exists(userPath))
            {
                // Clearing attributes such as read-only lets the following Save overwrite an
                // existing file.
                File.SetAttributes(userPath, FileAttributes.Normal);
            }
            xmlDoc.Save(userPath);
            // IniForm rebuilds the editors from the reloaded document.
            this.IniForm();
        }

        /// <summary>
        /// 导出零售折扣模板的XML文件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btExport_Click(object sender, EventArgs e)
        {
            XmlDocument xmlOldDoc = new XmlDocument();
            // After confirmation, reads a template file chosen by the user into xmlDoc and saves
            // it under templateName.
            if (!UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0007").Equals(DialogResult.Yes))
            {
                return;
            }
            OpenFileDialog objSFDialog = new OpenFileDialog();

            objSFDialog.Filter = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0253;
            objSFDialog.FileName = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0013;
            if (objSFDialog.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    string path = objSFDialog.FileName;
                    XmlDocument tempDoc = new XmlDocument();
                    // With XmlResolver set to null, the loader does not fetch external resources
                    // such as DTDs referenced by the file.
                    tempDoc.XmlResolver = null;
                    tempDoc.Load(path);

                    XmlNode itemNode1 = tempDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                    // The file is rejected unless three sections have at least 139, 103 and 29
                    // child nodes. A missing section makes SelectSingleNode return null, which
                    // throws and takes the catch path.
                    if (itemNode1.ChildNodes.Count < 139)
                    {
                        UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0009");
                        return;
                    }
                    //Root/录入区/商品填充事件 item15
                    itemNode1 = tempDoc.SelectSingleNode("Root/录入区/商品填充事件");
                    if (itemNode1.ChildNodes.Count < 103)
                    {
                        UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0009");
                        return;
                    }
                    //Root/单据功能描述区
                    itemNode1 = tempDoc.SelectSingleNode("Root/单据功能描述区");
                    if (itemNode1.ChildNodes.Count < 29)
                    {
                        UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0009");
                        return;
                    }

                    XmlNode rateNode = xmlDoc.SelectSingleNode("Root/折扣").Clone();
                    xmlDoc.XmlResolver = null;
                    // The chosen file is loaded only after the checks on tempDoc pass, so a
                    // rejected file leaves xmlDoc untouched.
                    xmlDoc.Load(path);
                    // templateName is used directly as the file name here, without
                    // Tools.GetTemplateFile.
                    string savePath = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), this.templateName);
                    XmlNode corpLogo = xmlDoc.SelectSingleNode("Root/CorpLogo");

                    //判断是否是缺省logo图片
                    string isDefaultLogo = "";
                    if (corpLogo != null)
                    {
                        isDefaultLogo = corpLogo.Attributes["IsDefaultLogo"].Value;
                    }

                    //提取logo路径
                    string xmlName = Path.GetFileName(path).Split(".".ToCharArray())[0];
                    // The logo is expected beside the XML file, named after the part of the file
                    // name before the first dot. For example, dir\shop.v2.xml gives dir\shop.jpg.
                    string xmlPath = Path.GetDirectoryName(path);
                    string picPath;
                    picPath = string.Format(@"{0}\{1}.jpg", xmlPath, xmlName);
                    // When the loaded template marks its logo as the default, picLog.Tag is
                    // cleared so that no picture path is kept.
                    if (isDefaultLogo.Equals("True"))
                    {
                        this.picLog.Tag = "";
                    }
                    else
                    {
                        this.picLog.Tag = picPath;
                    }
                    TemplateSave(rateNode, savePath, "", false);
                }
                catch
                {
                    // On any failure, xmlDoc is reloaded from the "单据_零售单模板" template and the form
                    // is rebuilt. This replaces the edits made before the attempt.
                    string resTemName = "单据_零售单模板";

                    string defaultPath = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), UFIDA.Retail.Common.Tools.GetTemplateFile(resTemName));
                    xmlDoc.Load(defaultPath);
                    this.IniForm();
                    UFIDA.Retail.Discount.ItemData.MessageBox("开单界面设置", "KDJM0008");
                }
            }
        }

        private void btImport_Click(object sender, EventArgs e)
        {
            // Writes the current settings to a file chosen by the user, with a logo picture saved
            // beside it.
            SaveFileDialog objSFDialog = new SaveFileDialog();//没加Exception写入方式
            XmlDocument xmlTempDoc = new XmlDocument();
            objSFDialog.Filter = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0253;
            objSFDialog.FileName = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0013;
            if (objSFDialog.ShowDialog() == DialogResult.OK)
            {
                string path = objSFDialog.FileName;
                string picPath = "";

                //提取logo路径
                string xmlName = Path.GetFileName(path).Split(".".ToCharArray())[0];
                string xmlPath = Path.GetDirectoryName(path);
                // The chosen name is normalised to the part before the first dot. For example,
                // dir\shop.v2.xml is written as dir\shop.xml, and its logo as dir\shop.jpg.
                path = string.Format(@"{0}\{1}.xml", xmlPath, xmlName);
                picPath = string.Format(@"{0}\{1}.jpg", xmlPath, xmlName);

                XmlNode rateNode = xmlDoc.SelectSingleNode("Root/折扣").Clone();

                this.TemplateSave(rateNode, path, picPath, true);
            }
        }

        /// <summary>
        /// Every settings writer (columns, keys, VIP, dock, percentage, promotion columns, common
        /// items, detail, display type) runs before the save. Any caller reaches the file only
        /// after all on-screen edits are in xmlDoc.
        /// </summary>
        private void TemplateSave(XmlNode xmlOldDiscounts, string path, string picPath, bool isImport)
        {
            this.SetColumnOperation();
            this.SetKey();
            this.SetVip();
            this.SetItemDock();
            this.SetItemPercentage();
            SetProColumnOperation();
            this.SetCommonlyUsedItems();
            this.SetItemDetail();
            //新增是否使用商品显示类别和商品类别设置内容是否启用的配置
            this.SetDisplayItemType();

            // Clearing attributes such as read-only on an existing target lets xmlDoc.Save
            // overwrite it.
            if (File.Exists(path))
            {
                File.SetAttributes(path, FileAttributes.Normal);
            }
            //保存Logo到指定路径
            //isNewLogo 为真，修改Xml中的相应路径和标识；
            bool isNewLogo = this.SaveLog(picPath);
            // When SaveLog reports false and a CorpLogo element exists, IsDefaultLogo is set to
            // "False" before writing.
            XmlNode corpLogo = xmlDoc.SelectSingleNode("Root/CorpLogo");
            if (!isNewLogo && corpLogo != null)
            {
                corpLogo.Attributes["IsDefaultLogo"].Value = "False";
            }

            // The whole in-memory document is written, including IsInitialized and any order
            // changes made by the move buttons.
            xmlDoc.Save(path);
        }

        /// <summary>
        /// Resets the discount state under Root/折扣 in the given document. Rates go to 100, amounts
        /// to 0.00, card and ID fields to empty, and each 折扣状态 to "False", except the 抹零折扣 status,
        /// which is set to empty. Any missing node or attribute throws.
        /// </summary>
        public void SetDisInfo(ref XmlDocument objDoc)
        {
            XmlNode rateNode = objDoc.SelectSingleNode("Root/折扣/折扣卡");
            rateNode.Attributes["折扣率"].Value = "100";
            rateNode.Attributes["折扣卡号"].Value = "";
            rateNode.Attributes["折扣状态"].Value = "False";

            XmlNode vipNode = objDoc.SelectSingleNode("Root/折扣/VIP折扣");
            vipNode.Attributes["VIP卡号"].Value = "";
            vipNode.Attributes["VIP等级"].Value = "0";
            vipNode.Attributes["折扣等级"].Value = "";
            vipNode.Attributes["折扣状态"].Value = "False";

            XmlNode midNode = objDoc.SelectSingleNode("Root/折扣/现场折扣");
            midNode.Attributes["折扣单价"].Value = "0.00";
            midNode.Attributes["折扣率"].Value = "100";
            midNode.Attributes["折扣授权人"].Value = "";
            midNode.Attributes["实销金额"].Value = "0.00";
            midNode.Attributes["折扣状态"].Value = "False";
            midNode.Attributes["是整单折扣"].Value = "False";
            midNode.Attributes["选择方式"].Value = "0";

            XmlNode manyNode = objDoc.SelectSingleNode("Root/折扣/促销组合");
            manyNode.Attributes["促销组合ID"].Value = "";
            manyNode.Attributes["是启用组合"].Value = "True";
            manyNode.Attributes["折扣状态"].Value = "False";
            manyNode.Attributes["撤消折扣"].Value = "False";

            XmlNode pNode = objDoc.SelectSingleNode("Root/折扣/促销活动");
            pNode.Attributes["方案ID"].Value = "";
            pNode.Attributes["活动ID"].Value = "";
            pNode.Attributes["折扣状态"].Value = "False";
            pNode.Attributes["活动名称"].Value = "";
            pNode.Attributes["活动主题"].Value = "";
            pNode.Attributes["方案名称"].Value = "";
            XmlNode cutNode = objDoc.SelectSingleNode("Root/折扣/抹零折扣");
            cutNode.Attributes["抹零的单位"].Value = "";
            cutNode.Attributes["舍入规则"].Value = "";
            cutNode.Attributes["是整单抹零"].Value = "";
            cutNode.Attributes["折扣状态"].Value = "";
        }

        /// <summary>
        /// 关闭按钮事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btExit_Click(object sender, EventArgs e)
        {
            // The handler closes the form without saving anything itself. xmlDoc changes made
            // since the last save are not written to disk by this path.
            this.Close();
        }
    }
}

/*
 * Fills and edits three parts of the receipt configuration form: the item-type tree in tvTree, the
 * panel palItems of commonly used item buttons, and the font preview on the sample buttons
 * btnItem1 and btnItem2. BuildTree loads ItemType rows and nests them by level, and readAllNodes
 * and SetDisplayItemType later turn the unchecked nodes into a quoted ID list under
 * Root/NoDisplayItemType in the shared xmlDoc. Item buttons are keyed by item ID, their child
 * order in palItems is the saved order, and SetCommonlyUsedItems writes that order to
 * Root/CommonlyUsedItems. Both writers return early unless their changed flag is set, and the add,
 * delete and move handlers here set the flag for the item list. One highlighted button, tracked in
 * btnHightLight, is the target of the delete and move buttons, while each button's context menu
 * acts on the button it was opened from.
 */
#region Using directives

using System;
using System.Xml;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Resources;

using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Data;

#endregion Using directives

namespace UFIDA.Retail.RetailReceipt
{



    public partial class FormConfig : System.Windows.Forms.Form
    {
        /// <summary>
        /// 生成树
        /// </summary>
        private void BuildTree(string NoCheckItemTypes)
        {
            XmlDocument dom = new XmlDocument();

            string strTemplateName = "";
            string strRootName = "所有";

            TreeNode rootNode;

            DataSet ds = new DataSet();
            XmlDocument xml = new XmlDocument();
            xml.LoadXml("<Data/>");
            xml.DocumentElement.SetAttribute("TemplateName", strTemplateName);
            xml.DocumentElement.SetAttribute("PageSize", "10000");
            xml.DocumentElement.SetAttribute("PageIndex", "1");
            // The ItemType table is read over the connection string held in the SysConn system
            // parameter.
            string strConn = SysPara.GetSysPara("SysConn").ToString();
            // The nesting loop below can only attach a row to the last placed node or one of its
            // ancestors, so it depends on this ordering putting each type after its parent.
            string strSQL = "select fchrItemTypeID,fchrItemTypeName,fchrItemType,fintLevel,fbitEnd,fbitIngredient,fintSaleType from ItemType order by fchrItemType ";
            ds = SqlAccess.ExecuteDataset(strConn, CommandType.Text, strSQL);
            // With no result table the method returns before clearing tvTree, so any nodes already
            // shown stay as they were.
            if (ds.Tables.Count <= 0)
            {
                return;
            }
            else
            {
                //添加节点
                tvTree.Nodes.Clear();

                // The root node gets no Name and no Tag; the null Tag is what stops the upward
                // walk below, and the empty Name keeps readAllNodes from ever listing it.
                rootNode = new TreeNode(strRootName);
                tvTree.Nodes.Add(rootNode);

                string strItemTypeID = "fchrItemTypeID";
                string strItemTypeName = "fchrItemTypeName";
                string strLevel = "fintLevel";
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    // Name holds the type ID and Text the display name; Name is the key that both
                    // the initial checked state and readAllNodes use.
                    TreeNode node = new TreeNode();
                    if (ds.Tables[0].Columns.Contains(strItemTypeID))
                    {
                        node.Name = Tools.GetStringColumnValue(dr[strItemTypeID]);
                    }
                    if (ds.Tables[0].Columns.Contains(strItemTypeName))
                    {
                        node.Text = Tools.GetStringColumnValue(dr[strItemTypeName]);
                    }
                    // The whole DataRow is kept in Tag so its level can be read back when later
                    // rows look for their parent.
                    node.Tag = dr;
                    
                    // The ID is upper-cased to match the upper-case IDs that readAllNodes writes;
                    // the test is a plain substring search in the NoCheckItemTypes string, so with
                    // "'A1','B2'" node A1 starts unchecked and a type whose ID is absent from the
                    // string starts checked.
                    node.Checked = !NoCheckItemTypes.Contains(node.Name.ToUpper());

                    // Level-1 rows hang directly under the root and become the new cursor in
                    // rootNode, which from here on means the most recently placed node rather than
                    // the tree root.
                    if (ds.Tables[0].Columns.Contains(strLevel) && Tools.GetIntColumnValue(dr[strLevel]) == 1)
                    {
                        tvTree.Nodes[0].Nodes.Add(node);
                        rootNode = node;
                    }
                    else
                    {
                        // For deeper rows, walk up from the cursor until a node one level higher
                        // is found. Example with levels 1,2,3,2 for rows A,B,C,D: B goes under A,
                        // C under B, then for D the walk tries C (3), B (2) and A (1), and D is
                        // added under A. The walk stops at the root, whose Tag is null, so a row
                        // with no matching ancestor, such as a level-2 row before any level-1 row,
                        // is never added to the tree.
                        while (rootNode != null && rootNode.Tag != null && Tools.GetIntColumnValue((rootNode.Tag as DataRow)[strLevel]) > 0)
                        {
                            if (Tools.GetIntColumnValue((rootNode.Tag as DataRow)[strLevel]) == (Tools.GetIntColumnValue((node.Tag as DataRow)[strLevel]) - 1))
                            {
                                rootNode.Nodes.Add(node);
                                rootNode = node;
                                break;
                            }
                            else
                            {
                                rootNode = rootNode.Parent;
                            }
                        }
                    }
                }

                ImageList imageList = new ImageList();
                string strOpenText = string.Format("打开"); // 使用打开文件夹的图标
                string strCloseText = string.Format("分组"); // 使用关闭文件夹的图标
                // Image index 0 is the closed-folder icon ("分组"), used for nodes that are not
                // selected. Index 1 is the open-folder icon, used for the selected node. The order
                // of these two Add calls must match ImageIndex and SelectedImageIndex.
                // Path.Combine: the native image loader under Mono does not map backslashes.
                imageList.Images.Add(Image.FromFile(System.IO.Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, strCloseText + ".ico")));
                imageList.Images.Add(Image.FromFile(System.IO.Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, strOpenText + ".ico")));
                tvTree.ImageList = imageList;
                tvTree.ImageIndex = 0;
                tvTree.SelectedImageIndex = 1;
                //打开所有的根结点
                tvTree.Nodes[0].Expand();
                // Selecting the root shows it with the open-folder image at index 1, while
                // unselected nodes use index 0.
                tvTree.SelectedNode = tvTree.Nodes[0];
            }
        }

        /// <summary>
        /// Opens the item picker in multi-select mode and appends the chosen rows as item buttons.
        /// </summary>
        private void btnAdd_Click(object sender, EventArgs e)
        {
            frmSelect dlg = new frmSelect();
            dlg.TemplateID = "Ref_BarCodeForSale";
            dlg.Width = 800;
            dlg.Height = 600;
            dlg.SelectedPanelVisible = true;
            dlg.PageNumber = 1;
            dlg.MultiSelect = true;
            // The condition string is handed to the picker as it stands and limits the rows it
            // offers.
            dlg.ParentCondition = " fbitCanSale=1 AND  ftinItemModel >0 ";
            dlg.IsShowType = true;
            dlg.TypeTemplateID = "Ref_ItemTypeForSaleTree";
            dlg.Init();
            // The choice is read from dlg.DialogResult once Init returns; on any other result
            // nothing is added.
            if (dlg.DialogResult == DialogResult.OK)
            {
                DataSet ds = dlg.SelectedDataSet;
                if (null != ds && ds.Tables.Count > 0)
                {
                    // An empty order selects append mode in AddItemButton, which skips items that
                    // already have a button and marks the list as changed.
                    this.AddItemButton(ds.Tables[0], string.Empty);
                }
            }
        }

        /// <summary>
        /// Creates the button that opens the picker; its Name "add" is the key RemoveAddButton
        /// looks up and the one SetCommonlyUsedItems leaves out of the saved list.
        /// </summary>
        private void AddButton()
        {
            UFIDA.Retail.Components.UButton btn = new UFIDA.Retail.Components.UButton();
            btn.Name = "add";
            btn.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0298;
            btn.Font = new System.Drawing.Font("黑体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            btn.Size = new System.Drawing.Size(78, 60);
            btn.Margin = new System.Windows.Forms.Padding(5, 4, 4, 4);
            btn.BackColor = System.Drawing.Color.FromArgb(35, 155, 255);
            btn.MouseDownBackColor = System.Drawing.Color.FromArgb(254, 245, 230);
            btn.BorderColor = System.Drawing.Color.FromArgb(126, 159, 202);
            btn.HightLightBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            btn.Click += new System.EventHandler(this.btnAdd_Click);

            // It joins palItems as an ordinary child, so it shares the child order with the item
            // buttons that the move commands shift around.
            this.palItems.Controls.Add(btn);
        }

        private void RemoveAddButton()
        {
            // Checking the key first makes the call do nothing when the add button is absent, so
            // it can be called more than once.
            if (this.palItems.Controls.ContainsKey("add"))
            {
                this.palItems.Controls.Remove(this.palItems.Controls["add"]);
            }
        }

        /// <summary>
        /// Turns item rows into buttons in palItems, each named by its 存货id value and labelled with
        /// 存货名称, with a context menu to delete it or move it one place earlier or later. The
        /// button's Name is the key every later lookup uses, and the child order of palItems is the
        /// order that is saved.
        /// </summary>
        private void AddItemButton(DataTable dt, string order)
        {
            if (null != dt)
            {
                // Append mode: buttons follow the row order of dt, rows whose ID already has a
                // button are skipped, and the changed flag is set so SetCommonlyUsedItems will
                // write the list.
                if (string.IsNullOrEmpty(order))
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        if (!this.palItems.Controls.ContainsKey(Tools.GetStringColumnValue(dr["存货id"])))
                        {
                            UFIDA.Retail.Components.UButton btnItem = new UFIDA.Retail.Components.UButton();
                            //增加设置优先顺序的菜单按钮
                            MenuItem menuItemDelete = new MenuItem();
                            menuItemDelete.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0299;
                            menuItemDelete.Click += new EventHandler(menuItemDelete_Click);

                            MenuItem menuItemPre = new MenuItem();
                            menuItemPre.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0300;
                            menuItemPre.Click += new EventHandler(menuItemPre_Click);

                            MenuItem menuItemNext = new MenuItem();
                            menuItemNext.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0301;
                            menuItemNext.Click += new EventHandler(menuItemNext_Click);

                            MenuItem[] menuItems = new MenuItem[] { menuItemDelete, menuItemPre, menuItemNext };
                            ContextMenu contextMenu = new ContextMenu(menuItems);
                            btnItem.ContextMenu = contextMenu;

                            btnItem.Name = Tools.GetStringColumnValue(dr["存货id"]);
                            btnItem.Text = Tools.GetStringColumnValue(dr["存货名称"]);
                            btnItem.Font = new System.Drawing.Font("黑体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
                            btnItem.ForeColor = System.Drawing.Color.FromArgb(96, 95, 95);
                            btnItem.Size = new System.Drawing.Size(78, 60);
                            btnItem.Margin = new System.Windows.Forms.Padding(5, 4, 4, 4);
                            btnItem.BackColor = System.Drawing.Color.FromArgb(230, 244, 255);
                            btnItem.MouseDownBackColor = System.Drawing.Color.FromArgb(254, 245, 230);
                            btnItem.BorderColor = System.Drawing.Color.FromArgb(126, 159, 202);
                            btnItem.HightLightBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
                            btnItem.Click += new System.EventHandler(this.btn_Click);


                            this.palItems.Controls.Add(btnItem);
                        }
                    }
                    this.blnCommonlyUsedItemsChanged = true;
                }
                else
                {
                    // Ordered mode: order is a comma-separated ID list and buttons are created in
                    // that list's order, so "3,1" yields the button for ID 3 before the one for 1.
                    // IDs with no matching row are skipped; this branch neither checks for an
                    // existing button nor sets the changed flag.
                    string[] strOrder = order.Split(new char[] { ',' });
                    foreach (string strID in strOrder)
                    {
                        DataRow[] drs = dt.Select(string.Format("存货id={0}", strID));
                        if (null != drs && drs.Length > 0)
                        {
                            UFIDA.Retail.Components.UButton btnItem = new UFIDA.Retail.Components.UButton();
                            MenuItem menuItemDelete = new MenuItem();
                            menuItemDelete.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0299;
                            menuItemDelete.Click += new EventHandler(menuItemDelete_Click);

                            MenuItem menuItemPre = new MenuItem();
                            menuItemPre.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0300;
                            menuItemPre.Click += new EventHandler(menuItemPre_Click);

                            MenuItem menuItemNext = new MenuItem();
                            menuItemNext.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0301;
                            menuItemNext.Click += new EventHandler(menuItemNext_Click);

                            MenuItem[] menuItems = new MenuItem[] { menuItemDelete, menuItemPre, menuItemNext };
                            ContextMenu contextMenu = new ContextMenu(menuItems);
                            btnItem.ContextMenu = contextMenu;

                            // Select can return several rows for one ID, but only the first one
                            // names and labels the button.
                            btnItem.Name = Tools.GetStringColumnValue(drs[0]["存货id"]);
                            btnItem.Text = Tools.GetStringColumnValue(drs[0]["存货名称"]);
                            btnItem.Font = new System.Drawing.Font("黑体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
                            btnItem.ForeColor = System.Drawing.Color.FromArgb(96, 95, 95);
                            btnItem.Size = new System.Drawing.Size(78, 60);
                            btnItem.Margin = new System.Windows.Forms.Padding(5, 4, 4, 4);
                            btnItem.BackColor = System.Drawing.Color.FromArgb(230, 244, 255);
                            btnItem.MouseDownBackColor = System.Drawing.Color.FromArgb(254, 245, 230);
                            btnItem.BorderColor = System.Drawing.Color.FromArgb(126, 159, 202);
                            btnItem.HightLightBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
                            btnItem.Click += new System.EventHandler(this.btn_Click);

                            this.palItems.Controls.Add(btnItem);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Moves the single highlight tracked in btnHightLight. The tracked button is switched off
        /// first, so clicking a different button moves the highlight to it, and clicking the button
        /// that is already highlighted turns it off and then back on, leaving it highlighted.
        /// </summary>
        private void btn_Click(object sender, EventArgs e)
        {
            UFIDA.Retail.Components.UButton btn = sender as UFIDA.Retail.Components.UButton;
            if (null != this.btnHightLight)
            {
                this.btnHightLight.IsHightLight = false;
            }

            // This branch is reached only when the clicked button is still highlighted after that
            // reset, that is when it was highlighted without being the tracked one.
            if (btn.IsHightLight)
            {
                this.btnHightLight = null;
            }
            else
            {
                this.btnHightLight = btn;
            }
            btn.IsHightLight = !btn.IsHightLight;
        }

        /// <summary>
        /// SourceControl of the menu's owner is the item button the menu was opened on, so the
        /// delete acts on that button whether or not it is highlighted.
        /// </summary>
        private void menuItemDelete_Click(object sender, EventArgs e)
        {
            if (this.palItems.Controls.ContainsKey((sender as MenuItem).GetContextMenu().SourceControl.Name))
            {
                this.palItems.Controls.Remove(this.palItems.Controls[(sender as MenuItem).GetContextMenu().SourceControl.Name]);
                this.blnCommonlyUsedItemsChanged = true;
            }
        }

        /// <summary>
        /// Moves the button the menu was opened on one place earlier in palItems. Example: with
        /// children X,Y,Z and the menu opened on Z, index 2 becomes 1 and the order reads X,Z,Y. At
        /// index 0 nothing moves, but the list is still marked changed.
        /// </summary>
        private void menuItemPre_Click(object sender, EventArgs e)
        {
            if (this.palItems.Controls.ContainsKey((sender as MenuItem).GetContextMenu().SourceControl.Name))
            {
                int i = this.palItems.Controls.IndexOfKey((sender as MenuItem).GetContextMenu().SourceControl.Name);
                if (i > 0)
                {
                    this.palItems.Controls.SetChildIndex(this.palItems.Controls[i], i - 1);
                }
                this.blnCommonlyUsedItemsChanged = true;
            }
        }

        /// <summary>
        /// Mirror of menuItemPre_Click: moves the button one place later, leaving the last child
        /// where it is while still marking the list changed.
        /// </summary>
        private void menuItemNext_Click(object sender, EventArgs e)
        {
            if (this.palItems.Controls.ContainsKey((sender as MenuItem).GetContextMenu().SourceControl.Name))
            {
                int i = this.palItems.Controls.IndexOfKey((sender as MenuItem).GetContextMenu().SourceControl.Name);
                if (i < this.palItems.Controls.Count - 1)
                {
                    this.palItems.Controls.SetChildIndex(this.palItems.Controls[i], i + 1);
                }
                this.blnCommonlyUsedItemsChanged = true;
            }
        }

        /// <summary>
        /// Writes the panel's button order to the Value attribute of Root/CommonlyUsedItems in
        /// xmlDoc, and does nothing unless some edit set blnCommonlyUsedItemsChanged.
        /// </summary>
        private void SetCommonlyUsedItems()
        {
            if (!this.blnCommonlyUsedItemsChanged)
            {
                return;
            }

            string strItemIDs = string.Empty;
            // Walks palItems in child order, so the saved list follows what the move commands
            // produced. IDs are upper-cased and single-quoted: buttons a1 and b2 give "'A1','B2'",
            // and a panel holding only the add button gives an empty string.
            foreach (Control control in this.palItems.Controls)
            {
                if (control.Name != "add")
                {
                    if (string.IsNullOrEmpty(strItemIDs))
                    {
                        strItemIDs = string.Format("'{0}'", control.Name.ToUpper());
                    }
                    else
                    {
                        strItemIDs = string.Format("{0},'{1}'", strItemIDs, control.Name.ToUpper());
                    }
                }
            }

            // An existing element gets its Value attribute created if needed and then overwritten.
            XmlNode xmlNode = xmlDoc.SelectSingleNode(string.Format("Root/CommonlyUsedItems"));
            if (null != xmlNode)
            {
                if (null == xmlNode.Attributes["Value"])
                {
                    xmlNode.Attributes.Append(xmlDoc.CreateAttribute("Value"));
                }
                xmlNode.Attributes["Value"].Value = strItemIDs;
            }
            else
            {
                // Otherwise a new element is built and appended under Root; if Root itself is
                // absent the new element is never attached, so the value does not reach xmlDoc.
                xmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "CommonlyUsedItems", "");
                if (null == xmlNode.Attributes["Value"])
                {
                    xmlNode.Attributes.Append(xmlDoc.CreateAttribute("Value"));
                }
                xmlNode.Attributes["Value"].Value = strItemIDs;

                XmlNode root = xmlDoc.SelectSingleNode(string.Format("Root"));
                if (null != root)
                {
                    root.AppendChild(xmlNode);
                }
            }
        }

        /// <summary>
        /// Depth-first walk that collects the Name of every unchecked node, parent before children,
        /// as an upper-cased, single-quoted, comma-separated list; with the field empty and
        /// unchecked nodes 01 and its child 0102, the result is "'01','0102'". It appends to the
        /// field strItemTypeIDs rather than a local, and every call returns that same field, so the
        /// result begins with whatever the field held before the top-level call.
        /// </summary>
        private string readAllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                // Nodes without a Name, such as the root built by BuildTree, are never listed, but
                // their children are still visited.
                if (!node.Checked && !string.IsNullOrEmpty(node.Name))
                {
                    if (string.IsNullOrEmpty(strItemTypeIDs))
                    {
                        strItemTypeIDs = string.Format("'{0}'", node.Name.ToUpper());
                    }
                    else
                    {
                        strItemTypeIDs = string.Format("{0},'{1}'", strItemTypeIDs, node.Name.ToUpper());
                    }
                }
                // The recursive call's return value is not kept here because the call has already
                // written into the shared field.
                readAllNodes(node.Nodes);
            }
            return strItemTypeIDs;
        }

        /// <summary>
        /// Saves the unchecked item types from tvTree to the Value attribute of
        /// Root/NoDisplayItemType, skipping the work unless blnNoDisplayItemTypeChanged is set.
        /// </summary>
        private void SetDisplayItemType()
        {
            if (!this.blnNoDisplayItemTypeChanged)
            {
                return;
            }
            strItemTypeIDs = readAllNodes(tvTree.Nodes);

                XmlNode xmlNode = xmlDoc.SelectSingleNode(string.Format("Root/NoDisplayItemType"));
                if (null != xmlNode)
                {
                    if (null == xmlNode.Attributes["Value"])
                    {
                        xmlNode.Attributes.Append(xmlDoc.CreateAttribute("Value"));
                    }
                    xmlNode.Attributes["Value"].Value = strItemTypeIDs;
                }
                else
                {
                    // Same create-or-update pattern as SetCommonlyUsedItems: a missing element is
                    // created and appended under Root, and stays detached if Root is absent.
                    xmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "NoDisplayItemType", "");
                    if (null == xmlNode.Attributes["Value"])
                    {
                        xmlNode.Attributes.Append(xmlDoc.CreateAttribute("Value"));
                    }
                    xmlNode.Attributes["Value"].Value = strItemTypeIDs;

                    XmlNode root = xmlDoc.SelectSingleNode(string.Format("Root"));
                    if (null != root)
                    {
                        root.AppendChild(xmlNode);
                    }
                }
        }

        /// <summary>
        /// Deletes the highlighted button and passes the highlight to the control that slides into
        /// its index. Example: deleting Y from X,Y,Z removes index 1, Z moves to index 1 and
        /// becomes highlighted. When the deleted button was the last child, no new highlight is
        /// set.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            // Without a highlighted button still present in palItems, the resource message
            // RES_STR_INFO_0302 is shown instead.
            if (null != this.btnHightLight && this.palItems.Controls.ContainsKey(this.btnHightLight.Name))
            {
                int i = this.palItems.Controls.IndexOfKey(this.btnHightLight.Name);
                this.palItems.Controls.RemoveAt(i);
                if (this.palItems.Controls.Count > i)
                {
                    // The cast takes whatever control is now at that index, which can also be the
                    // add button, since it is a UButton too.
                    UFIDA.Retail.Components.UButton btn = this.palItems.Controls[i] as UFIDA.Retail.Components.UButton;
                    btn.IsHightLight = true;
                    this.btnHightLight = btn;
                }
                this.blnCommonlyUsedItemsChanged = true;
            }
            else
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0302);
            }
        }

        /// <summary>
        /// Moves the highlighted button one place earlier with the same index rule as
        /// menuItemPre_Click; the highlight stays with the button because btnHightLight holds it by
        /// reference.
        /// </summary>
        private void btnPre_Click(object sender, EventArgs e)
        {
            if (null != this.btnHightLight && this.palItems.Controls.ContainsKey(this.btnHightLight.Name))
            {
                int i = this.palItems.Controls.IndexOfKey(this.btnHightLight.Name);
                if (i > 0)
                {
                    this.palItems.Controls.SetChildIndex(this.palItems.Controls[i], i - 1);
                }
                this.blnCommonlyUsedItemsChanged = true;
            }
            else
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0302);
            }
        }

        /// <summary>
        /// Moves the highlighted button one place later; at the last index nothing moves, yet the
        /// list is still marked changed.
        /// </summary>
        private void btnNext_Click(object sender, EventArgs e)
        {
            if (null != this.btnHightLight && this.palItems.Controls.ContainsKey(this.btnHightLight.Name))
            {
                int i = this.palItems.Controls.IndexOfKey(this.btnHightLight.Name);
                if (i < this.palItems.Controls.Count - 1)
                {
                    this.palItems.Controls.SetChildIndex(this.palItems.Controls[i], i + 1);
                }
                this.blnCommonlyUsedItemsChanged = true;
            }
            else
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0302);
            }
        }

        /// <summary>
        /// Sets the tooltip to the label's own text each time the pointer enters, so the tooltip
        /// always matches the current text.
        /// </summary>
        private void label6_MouseEnter(object sender, EventArgs e)
        {
            Label label = sender as Label;
            toolTip1.SetToolTip(label, label.Text);
        }

        private void chkVIPList_MouseEnter(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// Updates IsDisplay on Root/VipConsumer/PointValidateDate: when checked it follows the
        /// boolean system parameter VIPPointCtrlValidDate, so it is "True" only when both the box
        /// and the parameter are on; when unchecked it is always "False". The node and its
        /// IsDisplay attribute must already exist in xmlDoc.
        /// </summary>
        private void chkValidate_CheckedChanged(object sender, EventArgs e)
        {
            XmlNode xmlNode = xmlDoc.SelectSingleNode("Root/VipConsumer/PointValidateDate");
            if (chkValidate.Checked)
            {
                xmlNode.Attributes["IsDisplay"].Value = SysPara.GetBoolean("VIPPointCtrlValidDate") ? "True" : "False";
            }
            else
            {
                xmlNode.Attributes["IsDisplay"].Value = "False";
            }
        }

        //增加设置价格字体的方法，普通按钮的方法会影响左右两个按钮的字体
        private void btnSetPriceFont_Click(object sender, EventArgs e)
        {
            // Lets the user pick the price font for the selected setting and redraws the two
            // sample buttons with it; any other selection shows error RES_STR_INFO_0005.
            TreeNode treeNode = treeItems.SelectedNode;

            //选的父节点如果为商品节点的话
            if (treeNode != null && treeNode.Index == 1)
            {
                XmlNode xmlSetting = treeNode.Tag as XmlNode;
                if (xmlSetting == null)
                {
                    return;
                }
                // The font attributes live on the Button child of the setting stored in the tree
                // node's Tag; without either, the handler returns without a message.
                XmlNode xmlButton = xmlSetting.SelectSingleNode("Button");
                if (xmlButton == null)
                {
                    return;
                }
                //如果没有价格的字型，则增加字型，否则根据价格的字型进行重新设置
                float fontSize;
                string fontfamily;
                string fontstyle ;
                // The first time, the four price attributes are added empty and the dialog is
                // seeded from the regular FontSize, FontFamily and FontStyle; afterwards it is
                // seeded from the saved price font. The else branch expects FontPriceFamily and
                // FontPriceStyle to exist whenever FontPriceSize does.
                if (xmlButton.Attributes["FontPriceSize"] == null)
                {
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("IsShowPrice"));
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("FontPriceSize"));
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("FontPriceFamily"));
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("FontPriceStyle"));

                    fontSize = (float)Tools.GetDblColumnValue(xmlButton.Attributes["FontSize"].Value);
                    fontfamily = xmlButton.Attributes["FontFamily"].Value;
                    fontstyle = xmlButton.Attributes["FontStyle"].Value;
                }
                else
                {
                    fontSize = (float)Tools.GetDblColumnValue(xmlButton.Attributes["FontPriceSize"].Value);
                    fontfamily = xmlButton.Attributes["FontPriceFamily"].Value;
                    fontstyle = xmlButton.Attributes["FontPriceStyle"].Value;
                }

                // The style string is parsed back into a FontStyle; a combined value such as
                // "Bold, Italic", as written by FontStyle.ToString, parses to both flags.
                object enumFontStyle = Enum.Parse(typeof(FontStyle), fontstyle);
                FontStyle fontStyle_V = FontStyle.Regular;
                if (null != enumFontStyle)
                {
                    fontStyle_V = (FontStyle)enumFontStyle;
                }

                FontDialog fontDialog = new FontDialog();
                // If the stored family cannot be created, the exception is swallowed and the
                // dialog opens with its own default font instead of the saved one.
                try
                {
                    FontFamily fontFamily_V = new FontFamily(System.Drawing.Text.GenericFontFamilies.SansSerif);
                    fontFamily_V = new FontFamily(fontfamily);
                    fontDialog.Font = new Font(fontFamily_V, fontSize, fontStyle_V);
                }
                catch
                {

                }
                // Only on OK are the size, family name and style written back and the preview
                // redrawn; cancelling skips both.
                if (fontDialog.ShowDialog() == DialogResult.OK)
                {
                    //字体的大小，字体的类型，字体是什么粗细等等。
                    xmlButton.Attributes["FontPriceSize"].Value = fontDialog.Font.Size.ToString();
                    xmlButton.Attributes["FontPriceFamily"].Value = fontDialog.Font.FontFamily.Name.ToString();
                    xmlButton.Attributes["FontPriceStyle"].Value = fontDialog.Font.Style.ToString();

                    XmlAttribute FontPriceSize = xmlButton.Attributes["FontPriceSize"];
                    XmlAttribute FontPriceFamily = xmlButton.Attributes["FontPriceFamily"];
                    XmlAttribute FontPriceStyle = xmlButton.Attributes["FontPriceStyle"];
                    if (null != FontPriceSize && null != FontPriceFamily && null != FontPriceStyle)
                    {
                        object enumFontstyle = Enum.Parse(typeof(FontStyle), FontPriceStyle.Value);
                        Font font;
                        if (null != enumFontstyle)
                        {
                            font = new Font(FontPriceFamily.Value, (float)Tools.GetDblColumnValue(FontPriceSize.Value), (FontStyle)enumFontstyle);
                        }
                        else
                        {
                            font = new Font(FontPriceFamily.Value, (float)Tools.GetDblColumnValue(FontPriceSize.Value));
                        }

                        StringBuilder sb = new StringBuilder();
                        string strTitle = "商品名称";
                        string strPrice = "￥99.99";
                        // The backgrounds are cleared before the snapshot so the new bitmap is
                        // drawn over the plain button and not over the previous preview.
                        btnItem1.BackgroundImage = null;
                        btnItem2.BackgroundImage = null;

                        // The preview is btnItem1 rendered into a bitmap, with the sample name
                        // drawn at the top, 5 pixels down, in the button's own font, and the
                        // sample price at the bottom in the chosen price font; the same bitmap
                        // then becomes the background of both sample buttons.
                        Bitmap myBitmap = new Bitmap(btnItem1.Width, btnItem1.Height);
                        btnItem1.DrawToBitmap(myBitmap, new Rectangle(0, 0, btnItem1.Width, btnItem1.Height));
                        Graphics OGraphics = Graphics.FromImage(myBitmap);
                        Brush brush = new SolidBrush(Color.Black);
                        Pen p = new Pen(Color.Black, 5);
                       

                        //创建字符串格式对象
                        StringFormat sf = new StringFormat();
                        //指定字符串格式化对齐方式
                        sf.Alignment = StringAlignment.Center;
                        //指定字符串格式化纵向对齐方式
                        sf.LineAlignment = StringAlignment.Near;
                        //创建字符串格式对象
                        StringFormat sf1 = new StringFormat();
                        //指定字符串格式化对齐方式
                        sf1.Alignment = StringAlignment.Center;
                        //指定字符串格式化纵向对齐方式
                        sf1.LineAlignment = StringAlignment.Far;
                        OGraphics.DrawString(strTitle, btnItem1.Font, brush, new Rectangle(0, 5, btnItem1.Width, btnItem1.Height),sf );
                        OGraphics.DrawString(strPrice, font, brush, new Rectangle(0, 0, btnItem1.Width, btnItem1.Height), sf1); 

                        btnItem1.BackgroundImage = myBitmap;
                        btnItem2.BackgroundImage = myBitmap;
                    }
                }
            }
            else
            {
                UFIDA.Retail.Common.RetailMessageBox.ShowError(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0005);
            }
        }

        /// <summary>
        /// Turns the price line on or off for the selected setting, storing "true" or "false" in
        /// IsShowPrice on its Button element and updating the sample buttons to match.
        /// </summary>
        private void cbIsDisplayPrice_CheckedChanged(object sender, EventArgs e)
        {
            TreeNode treeNode = treeItems.SelectedNode;
            XmlNode xmlSetting = treeNode.Tag as XmlNode;
            if (xmlSetting == null)
            {
                return;
            }
            XmlNode xmlButton = xmlSetting.SelectSingleNode("Button");
            if (xmlButton == null)
            {
                return;
            }

            if (cbIsDisplayPrice.Checked)
            {
                btnSetPriceFont.Visible = true;
                btnSetFont.Text = "设置商品字体";
                // The button texts are cleared so the snapshot taken below holds no caption and
                // only the drawn name and price show.
                btnItem1.Text = "";
                btnItem2.Text = "";
                btnItem1.BackgroundImage = null;
                btnItem2.BackgroundImage = null;
                Font font;
                XmlAttribute FontPriceSize = xmlButton.Attributes["FontPriceSize"];
                XmlAttribute FontPriceFamily = xmlButton.Attributes["FontPriceFamily"];
                XmlAttribute FontPriceStyle = xmlButton.Attributes["FontPriceStyle"];
                // If any of the three price font attributes is missing, all four price attributes
                // are appended and the price font starts as a copy of the regular font, so the
                // first preview shows the price in the same font as the name.
                if (null == FontPriceSize || null == FontPriceFamily || null == FontPriceStyle)
                {
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("IsShowPrice"));
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("FontPriceSize"));
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("FontPriceFamily"));
                    xmlButton.Attributes.Append(xmlDoc.CreateAttribute("FontPriceStyle"));

                    xmlButton.Attributes["FontPriceSize"].Value = xmlButton.Attributes["FontSize"].Value;
                    xmlButton.Attributes["FontPriceFamily"].Value = xmlButton.Attributes["FontFamily"].Value;
                    xmlButton.Attributes["FontPriceStyle"].Value = xmlButton.Attributes["FontStyle"].Value;

                    // The locals are read again because they may have been null before the
                    // attributes were appended.
                    FontPriceSize = xmlButton.Attributes["FontPriceSize"];
                    FontPriceFamily = xmlButton.Attributes["FontPriceFamily"];
                    FontPriceStyle = xmlButton.Attributes["FontPriceStyle"];
                }
                xmlButton.Attributes["IsShowPrice"].Value = "true";

                object enumFontstyle = Enum.Parse(typeof(FontStyle), FontPriceStyle.Value);
                if (null != enumFontstyle)
                {
                    font = new Font(FontPriceFamily.Value, (float)Tools.GetDblColumnValue(FontPriceSize.Value), (FontStyle)enumFontstyle);
                }
                else
                {
                    font = new Font(FontPriceFamily.Value, (float)Tools.GetDblColumnValue(FontPriceSize.Value));
                }

                StringBuilder sb = new StringBuilder();
                string strTitle = "商品名称";
                string strPrice = "￥99.99";
                // Same rendering as in btnSetPriceFont_Click: the name at the top in the button's
                // font, the price at the bottom in the price font, one bitmap shared by both
                // sample buttons.
                Bitmap myBitmap = new Bitmap(btnItem1.Width, btnItem1.Height);
                btnItem1.DrawToBitmap(myBitmap, new Rectangle(0, 0, btnItem1.Width, btnItem1.Height));
                Graphics OGraphics = Graphics.FromImage(myBitmap);
                Brush brush = new SolidBrush(Color.Black);
                Pen p = new Pen(Color.Black, 1);
                

                //创建字符串格式对象
                StringFormat sf = new StringFormat();
                //指定字符串格式化对齐方式
                sf.Alignment = StringAlignment.Center;
                //指定字符串格式化纵向对齐方式
                sf.LineAlignment = StringAlignment.Near;
                //创建字符串格式对象
                StringFormat sf1 = new StringFormat();
                //指定字符串格式化对齐方式
                sf1.Alignment = StringAlignment.Center;
                //指定字符串格式化纵向对齐方式
                sf1.LineAlignment = StringAlignment.Far;
                OGraphics.DrawString(strTitle, btnItem1.Font, brush, new Rectangle(0, 5, btnItem1.Width, btnItem1.Height), sf);
                OGraphics.DrawString(strPrice, font, brush, new Rectangle(0, 0, btnItem1.Width, btnItem1.Height), sf1);

                btnItem1.BackgroundImage = myBitmap;
                btnItem2.BackgroundImage = myBitmap;
            }
            else
            {
                // Unchecking needs IsShowPrice to exist already; the price font attributes are
                // kept, so turning the box back on reuses them.
                xmlButton.Attributes["IsShowPrice"].Value = "false";

                btnSetPriceFont.Visible = false;
                btnSetFont.Text = "设置字体";
                btnItem1.Text = "演示按钮1";
                btnItem2.Text = "演示按钮2";
                btnItem1.BackgroundImage = null;
                btnItem2.BackgroundImage = null;
            }
        }
    }
}

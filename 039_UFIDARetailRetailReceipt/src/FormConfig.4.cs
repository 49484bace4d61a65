/*
 * Handles the config form's tab switching, cascading check boxes in tree views and a font import.
 * Switching tabs shows or hides the key-command controls, refreshes the selected tree through its
 * AfterSelect handler and stores that tree in the Tag of the four move buttons. Checking a tree
 * node by mouse pushes the same state down to all its descendants.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Data.SqlClient;

using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
	public partial class FormConfig : System.Windows.Forms.Form
	{
        private void tabControl1_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // Each branch stores its own tree in the move buttons' Tag, so they act on whichever
            // tree's tab is shown.
            if (tabControl1.SelectedTab == tabVoch)
            {
                ckKeyIsUsed.Visible = true;
                label13.Visible = true;
                btAdd.Enabled = true;
                txtCap.Enabled = true;
                // The AfterSelect handler is called directly with null event args to refresh the
                // controls for the current node.
                trKey_AfterSelect(sender, null);
                this.btKeyEnd.Tag = this.btKeyFirst.Tag = this.btKeyUp.Tag = this.btKeyDown.Tag = trKey;
            }
            else
            {
                lbKeyCommand.Visible = false;
                cbKeyCommand.Visible = false;
                ckKeyIsUsed.Visible = false;
                label13.Visible = false;
                btAdd.Enabled = false;
                txtCap.Enabled = false;
                trGatKey_AfterSelect(sender, null);
                this.btKeyEnd.Tag = this.btKeyFirst.Tag = this.btKeyUp.Tag = this.btKeyDown.Tag = trGatKey;
            }
        }

        /// <summary>
        /// 树节点上的CheckBox的点击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tvTree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            //如果操作是鼠标点击，则判断节点是否点击，否则程序自己触发check事件时不会触发 
            if (e.Action == TreeViewAction.ByMouse)
            {
                // Checks set in code report an action other than ByMouse, so the recursive child
                // updates do not re-enter this cascade.
                if (e.Node.Checked)
                {
                    //递归选中节点下面的所有子节点
                    this.setChildNodeCheckedState(e.Node, true);
                }
                else if (!e.Node.Checked)
                {
                    //递归不选中节点下面的所有子节点
                    this.setChildNodeCheckedState(e.Node, false);
                }
            }
            // Set on every check change, including ones made in code.
            blnNoDisplayItemTypeChanged = true;
        }

        /// <summary>
        /// 设置上级节点的选中状态。
        /// </summary>
        /// <param name="currNode">当前节点。</param>
        /// <param name="state">是否选中上级节点。</param>
        private void setParentNodeCheckedState(TreeNode currNode, bool state)
        {
            // Requires currNode to have a parent; it sets each ancestor up to and including the
            // root, e.g. a third-level node updates its parent and the root.
            TreeNode parentNode = currNode.Parent;
            parentNode.Checked = state;
            if (currNode.Parent.Parent != null)
            {
                this.setParentNodeCheckedState(currNode.Parent, state);
            }
        }

        /// <summary>
        /// 设置下级节点的选中状态。
        /// </summary>
        /// <param name="currNode">当前节点。</param>
        /// <param name="state">是否选中下级节点。</param>
        private void setChildNodeCheckedState(TreeNode currNode, bool state)
        {
            // Depth-first: each child is set before its own children, reaching every descendant.
            TreeNodeCollection nodes = currNode.Nodes;
            if (nodes.Count > 0)
            {
                foreach (TreeNode tn in nodes)
                {
                    tn.Checked = state;
                    this.setChildNodeCheckedState(tn, state);
                }
            }
        }

        /// <summary>
        /// 导入字体
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btFontSet_Click(object sender, System.EventArgs e)
        {
            string fileSource = Tools.GetStringSysPara("DataPath") + @"\xml\Config\MSYH.TTF";
            FileInfo source = new FileInfo(fileSource);
            try
            {
                string fileDestination = @"C:\Windows\Fonts\MSYH.TTF";
                // File.Copy without overwrite throws if the font is already present, and that
                // throw leads to the "already exists" message.
                File.Copy(fileSource, fileDestination);
                RetailMessageBox.ShowInformation("导入成功！");
            }
            catch (Exception ex)
            {
                // Every failure, not just an existing file, shows this message and logs the
                // exception.
                RetailMessageBox.ShowInformation("字体已存在！");
                Logger.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Static, so one dialog instance is shared by all FormConfig instances.
        /// </summary>
        static ColorDialog objColorDialog = new ColorDialog();

	}
}

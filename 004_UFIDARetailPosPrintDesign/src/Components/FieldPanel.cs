/*
 * Shows a report template's fields as a flat list of tree nodes and lets the user add, edit,
 * rename, delete and drag them. Each node's Tag holds its ReportField, and the fields can be
 * parameter, data, formula or special fields. Toolbar buttons, context-menu items, double-click
 * and F2 lead to selection dialogs or label editing. After each change the panel rebuilds
 * TemplateDocument.Fields from the node order and raises its events so other views can follow. The
 * ReportFieldTextHelper and ForumaParserTextHelper singletons keep display text and formula text
 * keyed by field name, and are updated alongside the tree. LoadFields fills the tree, and
 * TemplateDocument (plus ReportParameters for parameter picks) must be set before the edit
 * commands work; dragging a node starts a copy drag carrying a new TextLayoutElement.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using UFIDA.Retail.PosPrint.Interfaces;

using System.Drawing.Drawing2D;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Design.Components
{
    /// <summary>
    /// The top-level tree nodes are the only field list the panel keeps; no child nodes are ever
    /// created, so every lookup below walks treeViewField.Nodes and reads each node's Tag.
    /// </summary>
    public class FieldPanel : UserControl
    {
        #region 组件设计器生成的代码

        /// <summary>
        /// Owns the context menu and the image list, which were created with this container, so
        /// disposing it releases both.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.TreeView treeViewField;
        private System.Windows.Forms.ToolStrip toolStrip1;
        private System.Windows.Forms.ToolStripButton toolStripButtonAddParameterField;
        private System.Windows.Forms.ToolStripButton toolStripButtonRemove;
        private System.Windows.Forms.ToolStripButton toolStripButtonAddDataField;
        private System.Windows.Forms.ToolStripButton toolStripButtonAddFormulaField;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
        private System.Windows.Forms.ToolStripMenuItem AddParameterFieldToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem AddDataFieldToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem AddFolumaToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem DeleteFeildToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem UpdateFieldToolStripMenuItem;
        private System.Windows.Forms.ToolStripButton toolStripButtonUpdateField;
        private System.Windows.Forms.ToolStripMenuItem EditToolStripMenuItem;
        /// <summary>
        /// Supplies the node icons; the constructor assigns it to the tree, and nodes pick an entry
        /// through the ImageIndexHelperForFieldPanel indexes.
        /// </summary>
        private System.Windows.Forms.ImageList imageList1;

        /// <summary>
        /// Disposes the designer container only when called from Dispose(), not from the finalizer
        /// path.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the tree, menu and toolbar. The tree is added to Controls before the tool strip,
        /// so the strip takes the top edge and the docked tree fills the rest. Every menu item and
        /// button is wired to a handler below.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FieldPanel));
            this.treeViewField = new System.Windows.Forms.TreeView();
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.AddParameterFieldToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.AddDataFieldToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.AddFolumaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.UpdateFieldToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.DeleteFeildToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.EditToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.toolStripButtonAddParameterField = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonAddDataField = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonAddFormulaField = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonUpdateField = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonRemove = new System.Windows.Forms.ToolStripButton();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.contextMenuStrip1.SuspendLayout();
            this.toolStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // treeViewField
            // 
            this.treeViewField.ContextMenuStrip = this.contextMenuStrip1;
            this.treeViewField.Dock = System.Windows.Forms.DockStyle.Fill;
            this.treeViewField.LabelEdit = true;
            this.treeViewField.Location = new System.Drawing.Point(0, 25);
            this.treeViewField.Name = "treeViewField";
            this.treeViewField.Size = new System.Drawing.Size(189, 270);
            this.treeViewField.TabIndex = 1;
            this.treeViewField.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler(this.treeViewField_AfterLabelEdit);
            this.treeViewField.DoubleClick += new System.EventHandler(this.treeViewField_DoubleClick);
            this.treeViewField.MouseDown += new System.Windows.Forms.MouseEventHandler(this.treeViewField_MouseDown);
            this.treeViewField.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.treeViewField_NodeMouseClick);
            this.treeViewField.KeyDown += new System.Windows.Forms.KeyEventHandler(this.treeViewField_KeyDown);
            this.treeViewField.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.treeViewField_ItemDrag);
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.AddParameterFieldToolStripMenuItem,
            this.AddDataFieldToolStripMenuItem,
            this.AddFolumaToolStripMenuItem,
            this.UpdateFieldToolStripMenuItem,
            this.DeleteFeildToolStripMenuItem,
            this.EditToolStripMenuItem});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(143, 136);
            // 
            // AddParameterFieldToolStripMenuItem
            // 
            this.AddParameterFieldToolStripMenuItem.Name = "AddParameterFieldToolStripMenuItem";
            this.AddParameterFieldToolStripMenuItem.Size = new System.Drawing.Size(142, 22);
            this.AddParameterFieldToolStripMenuItem.Text = "选择参数字段";
            this.AddParameterFieldToolStripMenuItem.Click += new System.EventHandler(this.AddParameterFieldToolStripMenuItem_Click);
            // 
            // AddDataFieldToolStripMenuItem
            // 
            this.AddDataFieldToolStripMenuItem.Name = "AddDataFieldToolStripMenuItem";
            this.AddDataFieldToolStripMenuItem.Size = new System.Drawing.Size(142, 22);
            this.AddDataFieldToolStripMenuItem.Text = "添加数据字段";
            this.AddDataFieldToolStripMenuItem.Click += new System.EventHandler(this.AddDataFieldToolStripMenuItem_Click);
            // 
            // AddFolumaToolStripMenuItem
            // 
            this.AddFolumaToolStripMenuItem.Name = "AddFolumaToolStripMenuItem";
            this.AddFolumaToolStripMenuItem.Size = new System.Drawing.Size(142, 22);
            this.AddFolumaToolStripMenuItem.Text = "添加公式字段";
            this.AddFolumaToolStripMenuItem.Click += new System.EventHandler(this.AddFolumaToolStripMenuItem_Click);
            // 
            // UpdateFieldToolStripMenuItem
            // 
            this.UpdateFieldToolStripMenuItem.Name = "UpdateFieldToolStripMenuItem";
            this.UpdateFieldToolStripMenuItem.Size = new System.Drawing.Size(142, 22);
            this.UpdateFieldToolStripMenuItem.Text = "修改字段";
            this.UpdateFieldToolStripMenuItem.Click += new System.EventHandler(this.UpdateFieldToolStripMenuItem_Click);
            // 
            // DeleteFeildToolStripMenuItem
            // 
            this.DeleteFeildToolStripMenuItem.Name = "DeleteFeildToolStripMenuItem";
            this.DeleteFeildToolStripMenuItem.Size = new System.Drawing.Size(142, 22);
            this.DeleteFeildToolStripMenuItem.Text = "删除字段";
            this.DeleteFeildToolStripMenuItem.Click += new System.EventHandler(this.DeleteFeildToolStripMenuItem_Click);
            // 
            // EditToolStripMenuItem
            // 
            this.EditToolStripMenuItem.Name = "EditToolStripMenuItem";
            this.EditToolStripMenuItem.Size = new System.Drawing.Size(142, 22);
            this.EditToolStripMenuItem.Text = "编辑文本";
            this.EditToolStripMenuItem.Click += new System.EventHandler(this.EditToolStripMenuItem_Click);
            // 
            // toolStrip1
            // 
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripButtonAddParameterField,
            this.toolStripButtonAddDataField,
            this.toolStripButtonAddFormulaField,
            this.toolStripButtonUpdateField,
            this.toolStripButtonRemove});
            this.toolStrip1.Location = new System.Drawing.Point(0, 0);
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.Size = new System.Drawing.Size(189, 25);
            this.toolStrip1.TabIndex = 3;
            this.toolStrip1.Text = "toolStrip1";
            // 
            // toolStripButtonAddParameterField
            // 
            this.toolStripButtonAddParameterField.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonAddParameterField.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonAddParameterField.Image")));
            this.toolStripButtonAddParameterField.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonAddParameterField.Name = "toolStripButtonAddParameterField";
            this.toolStripButtonAddParameterField.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonAddParameterField.Text = "选择参数字段";
            this.toolStripButtonAddParameterField.Click += new System.EventHandler(this.toolStripButtonAddParameterField_Click);
            // 
            // toolStripButtonAddDataField
            // 
            this.toolStripButtonAddDataField.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonAddDataField.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonAddDataField.Image")));
            this.toolStripButtonAddDataField.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonAddDataField.Name = "toolStripButtonAddDataField";
            this.toolStripButtonAddDataField.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonAddDataField.Text = "选择数据字段";
            this.toolStripButtonAddDataField.Click += new System.EventHandler(this.toolStripButtonAddDataField_Click);
            // 
            // toolStripButtonAddFormulaField
            // 
            this.toolStripButtonAddFormulaField.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonAddFormulaField.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonAddFormulaField.Image")));
            this.toolStripButtonAddFormulaField.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonAddFormulaField.Name = "toolStripButtonAddFormulaField";
            this.toolStripButtonAddFormulaField.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonAddFormulaField.Text = "添加公式字段";
            this.toolStripButtonAddFormulaField.Click += new System.EventHandler(this.toolStripButtonAddFormulaField_Click);
            // 
            // toolStripButtonUpdateField
            // 
            this.toolStripButtonUpdateField.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonUpdateField.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonUpdateField.Image")));
            this.toolStripButtonUpdateField.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonUpdateField.Name = "toolStripButtonUpdateField";
            this.toolStripButtonUpdateField.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonUpdateField.Text = "修改字段";
            this.toolStripButtonUpdateField.Click += new System.EventHandler(this.toolStripButtonUpdateField_Click);
            // 
            // toolStripButtonRemove
            // 
            this.toolStripButtonRemove.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonRemove.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonRemove.Image")));
            this.toolStripButtonRemove.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonRemove.Name = "toolStripButtonRemove";
            this.toolStripButtonRemove.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonRemove.Text = "删除字段";
            this.toolStripButtonRemove.Click += new System.EventHandler(this.toolStripButtonRemove_Click);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "Beta.ico");
            this.imageList1.Images.SetKeyName(1, "D.ico");
            this.imageList1.Images.SetKeyName(2, "P.ico");
            this.imageList1.Images.SetKeyName(3, "S.ico");
            // 
            // FieldPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.treeViewField);
            this.Controls.Add(this.toolStrip1);
            this.Name = "FieldPanel";
            this.Size = new System.Drawing.Size(189, 295);
            this.contextMenuStrip1.ResumeLayout(false);
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        /// <summary>
        /// 加载界面文本资源
        /// </summary>
        private void ApplyUIText()
        {
            // Runs after InitializeComponent in the constructor, so these resource strings replace
            // the texts the designer assigned.
            this.AddParameterFieldToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_AddParameterFieldToolStripMenuItem_Text;
            this.AddDataFieldToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_AddDataFieldToolStripMenuItem_Text;
            this.AddFolumaToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_AddFolumaToolStripMenuItem_Text;
            this.UpdateFieldToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_UpdateFieldToolStripMenuItem_Text;
            this.DeleteFeildToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_DeleteFeildToolStripMenuItem_Text;
            this.EditToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_EditToolStripMenuItem_Text;
            this.toolStrip1.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_toolStrip1_Text;
            this.toolStripButtonAddParameterField.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_toolStripButtonAddParameterField_Text;
            this.toolStripButtonAddDataField.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_toolStripButtonAddDataField_Text;
            this.toolStripButtonAddFormulaField.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_toolStripButtonAddFormulaField_Text;
            this.toolStripButtonUpdateField.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_toolStripButtonUpdateField_Text;
            this.toolStripButtonRemove.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_FieldPanel_toolStripButtonRemove_Text;
        }

        /// <summary>
        /// Candidate parameters handed to the parameter selection dialog; while this is null the
        /// add-parameter command returns at once.
        /// </summary>
        private List<IReportParameter> reportParameters = null;

        public  List<IReportParameter> ReportParameters
        {
            get { return reportParameters; }
            set { reportParameters = value; }
        }
        private List<ReportField> fields = null;

        public List<ReportField> Fields
        {
            get { return fields; }
            set { fields = value; }
        }
        /// <summary>
        /// Document whose Fields list is overwritten from the tree after every successful edit; the
        /// data and formula add commands return early while it is null.
        /// </summary>
        private TemplateDocument templateDocument = null;

        public TemplateDocument TemplateDocument
        {
            get { return templateDocument; }
            set { templateDocument = value; }
        }



        #region  事件
        /// <summary>
        /// 撤销、重做 预留
        /// </summary>
        public event EventHandler ValueChange;
        /// <summary>
        /// 删除、修改字段
        /// </summary>
        public event DeleteReportFieldEventHandler DeleteReportFieldValueChange;
        /// <summary>
        /// 添加字段
        /// </summary>
        public event AddReportFieldEventHandler AddReportFieldValueChange;
        /// <summary>
        /// 当添加文本 修改文本 事件产生
        /// </summary>
        public event UpdateReportFieldTextEventHandler UpdateReportFieldValueEventChange;
        #endregion

        /// <summary>
        /// 当前 修改的
        /// </summary>
        private TreeNode myNode = new TreeNode();

        /// <summary>
        /// InitializeComponent must run first so the controls exist before their texts and image
        /// list are set.
        /// </summary>
        public FieldPanel()
        {
            InitializeComponent();
            this.ApplyUIText();
            treeViewField.ImageList = this.imageList1;
            treeViewField.ImageIndex = -1;
            treeViewField.SelectedImageIndex = -1;
        }

        /// <summary>
        /// 添加字段
        /// </summary>
        /// <param name="reportField"></param>
        private void AddReportField(ReportField reportField)
        {
            // Appends one node at the end of the tree and registers the field with the shared text
            // stores. Only one of the type checks can match, because Type is a single value; a
            // field of any other type gets a node with no icon and no registration.
            TreeNode node = new TreeNode(reportField.Text);
            node.Tag = reportField;
            if (reportField.Type==ReportFieldType.FORUMAFIELD)
            {
                // Formula fields store their Value under their Name in the formula store, while
                // data and parameter fields store their display Text.
                UFIDA.Retail.PosPrint.Common.ValueParse.ForumaParserTextHelper.GetInstance().SetNameValue(reportField.Name, reportField.Value);
                node.ImageIndex = ImageIndexHelperForFieldPanel.FormulaFieldImageIndex;
                node.SelectedImageIndex = ImageIndexHelperForFieldPanel.FormulaFieldImageIndex;
            }
            if (reportField.Type == ReportFieldType.DATAFIELD)
            {
                UFIDA.Retail.PosPrint.Common.ValueParse.ReportFieldTextHelper.GetInstance().SetText(reportField.Name, reportField.Text);
                node.ImageIndex = ImageIndexHelperForFieldPanel.DataFieldImageIndex;
                node.SelectedImageIndex = ImageIndexHelperForFieldPanel.DataFieldImageIndex;
            }
            if (reportField.Type == ReportFieldType.PARAMETERFIELD)
            {
                UFIDA.Retail.PosPrint.Common.ValueParse.ReportFieldTextHelper.GetInstance().SetText(reportField.Name, reportField.Text);
                node.ImageIndex = ImageIndexHelperForFieldPanel.ParameterFieldImageIndex;
                node.SelectedImageIndex = ImageIndexHelperForFieldPanel.ParameterFieldImageIndex;
            }
            // Special fields get an icon only; nothing is written to either text store for them.
            if(reportField.Type==ReportFieldType.SPECAILFIELD)
            {
                node.ImageIndex = ImageIndexHelperForFieldPanel.SpecailFieldImageIndex;
                node.SelectedImageIndex = ImageIndexHelperForFieldPanel.SpecailFieldImageIndex;
            }
           
           
            this.treeViewField.Nodes.Add(node);
        }

        /// <summary>
        /// 重置样式
        /// </summary>
        private void ResetTreeView()
        {
            this.treeViewField.Nodes.Clear();
        }
       /// <summary>
        /// 加载字段列表
       /// </summary>
       /// <param name="reportFieldList"></param>
        public void LoadFields(List<ReportField> reportFieldList)
        {
            // Clearing first means a reload replaces the nodes rather than adding duplicates.
            // reportFieldList must not be null, because the foreach would throw on it.
            this.ResetTreeView();
            
            foreach (ReportField reportField in reportFieldList)
            {
                AddReportField(reportField);
            }
            this.treeViewField.ExpandAll();
        }

        /// <summary>
        /// 重置
        /// </summary>
        public void Reset()
        {
            // Only the nodes are cleared; the text stores and TemplateDocument.Fields keep their
            // contents.
            this.ResetTreeView();
        }

       private void treeViewField_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
       {
           // The context-menu commands act on SelectedNode, so a right-click selects the clicked
           // node first. A left click leaves selection to the tree's default handling.
           if(e.Button==MouseButtons.Right)
           {
               this.treeViewField.SelectedNode = e.Node;
           }
       }

        /// <summary>
        /// 更新参数面板上的 字段列表
       /// </summary>
       /// <param name="reportParameterList"></param>
        private void ReBindTreeForParameterField(List<IReportParameter> reportParameterList)
        {
            // Replaces every parameter node with nodes built from reportParameterList, starting
            // where the first parameter used to be. If no parameter node exists, or the first one
            // sits at position 0, index stays 0, and ReBindTreeForField treats 0 as "append at the
            // end".
            int index = 0;
            //寻找 参数所在的 索引位置
            for (int i = 0; i < this.treeViewField.Nodes.Count; i++)
            {
                ReportField reportFielddd= treeViewField.Nodes[i].Tag as ReportField;
                if (reportFielddd.Type == ReportFieldType.PARAMETERFIELD)
                {
                    index = i;
                    break;
                }
            }
            //得到原来是所有的参数字段 

            List<TreeNode> myChangeNodeList = new List<TreeNode>();

            // The nodes are collected first and removed afterwards, so that removing does not
            // shift positions while the loop is still indexing the collection.
            for (int i = 0; i < this.treeViewField.Nodes.Count; i++)
            {
                ReportField reportFielddd = treeViewField.Nodes[i].Tag as ReportField;
                if (reportFielddd.Type == ReportFieldType.PARAMETERFIELD)
                {
                    myChangeNodeList.Add(treeViewField.Nodes[i]);
                }
            }

            //删除旧的 TreeNode
            foreach (TreeNode removeNode in myChangeNodeList)
            {
                // Example: [Special, P1, P2, Data] gives index 1, and after removal the tree is
                // [Special, Data], ready for the new parameters to go in at 1.
                treeViewField.Nodes.Remove(removeNode);
            }

            // The converted fields take their text from the text store when it has an entry, so
            // labels renamed earlier survive this rebuild.
            List<ReportField> reportFieldList = ConvertToReportFieldList(reportParameterList);

            ReBindTreeForField(reportFieldList, index);
        }

        /// <summary>
        /// 更新数据面板上的字段列表
        /// </summary>
        /// <param name="fieldList"></param>
        private void ReBindTreeForDataField(List<ReportField> fieldList)
        {
            // Same pattern as the parameter rebuild: remember where the first data node was,
            // remove all data nodes, then insert the new list there.
            int index = 0;
            //寻找 第一个数据字段 的索引位置
            for(int i=0;i<this.treeViewField.Nodes.Count;i++)
            {
                ReportField reportField = this.treeViewField.Nodes[i].Tag as ReportField;
                if(reportField.Type==ReportFieldType.DATAFIELD)
                {
                    index = i;
                    break;
                }
            }

            List<TreeNode> myChangeNodeList = new List<TreeNode>();

            // Caching Count in j is safe here because this loop only collects nodes; removal
            // happens in the next loop.
            for (int i = 0, j = this.treeViewField.Nodes.Count; i < j; i++)
            {
               
                TreeNode node = this.treeViewField.Nodes[i];
                
                ReportField reportField = node.Tag as ReportField;
                
                if (reportField.Type == ReportFieldType.DATAFIELD)
                {
                    myChangeNodeList.Add(node);
                }
            }
            //删除字段
            foreach (TreeNode removeNode in myChangeNodeList)
            {
                // Removing by node reference is unaffected by positions shifting during the loop.
                this.treeViewField.Nodes.Remove(removeNode);
            }

            // Sorts the caller's list in place with ReportField's default comparer. That list came
            // from the dialog, and the same sorted list is later sent with the add event.
            fieldList.Sort();//数据字段排序
            //插入字段

            ReBindTreeForField(fieldList, index);
        }

       /// <summary>
       /// 字段树形图的 树生成
       /// </summary>
       /// <param name="fieldList"></param>
       /// <param name="index"></param>
        private void ReBindTreeForField(List<ReportField> fieldList, int index)
        {
            //生成 Tree 中的节点
            foreach (ReportField field in fieldList)
            {
                // The text store wins over field.Text. When the store has no entry for the name,
                // it is seeded with field.Text, so later rebuilds and renames use one source.
                string myNewText= ReportFieldTextHelper.GetInstance().GetText(field.Name);
                if(myNewText==null)
                {
                    ReportFieldTextHelper.GetInstance().SetText(field.Name, field.Text); ;
                    myNewText = field.Text;
                }
                TreeNode node = new TreeNode(myNewText);
                node.Tag = field;

                //解决 没有 Index 时 往TreeView 后面加
                if (index == 0)
                {
                    // 0 stands for "no position found". Count + 1 lies past the end, and
                    // TreeNodeCollection.Insert clamps it to the end. The value is then kept for
                    // the remaining fields, so with two existing nodes and fields [A, B, C] the
                    // tree becomes [x, y, A, C, B].
                    index = this.treeViewField.Nodes.Count + 1;
                }
                // Only parameter and data icons are set, because the two rebuild methods are the
                // only callers.
                if (field.Type == ReportFieldType.PARAMETERFIELD)
                {
                    node.ImageIndex = ImageIndexHelperForFieldPanel.ParameterFieldImageIndex;
                    node.SelectedImageIndex = ImageIndexHelperForFieldPanel.ParameterFieldImageIndex;
                }
                if (field.Type == ReportFieldType.DATAFIELD)
                {
                    node.ImageIndex = ImageIndexHelperForFieldPanel.DataFieldImageIndex;
                    node.SelectedImageIndex = ImageIndexHelperForFieldPanel.DataFieldImageIndex;
                }
                
                // Every field is inserted at the same index, so with a non-zero index later fields
                // land before earlier ones. Example: fields [A, B] at index 1 in [S, D] give [S,
                // B, A, D].
                this.treeViewField.Nodes.Insert(index, node);
            }
        }
        /// <summary>
        /// 转换和TemplateDocument格式相同的值类型
        /// </summary>
        /// <param name="reportParameterList"></param>
        /// <returns></returns>
        private List<ReportField> ConvertToReportFieldList(List<IReportParameter> reportParameterList)
        {
            // Builds new ReportField objects on each call. For a parameter named StoreCode, Value
            // becomes "@StoreCode"; GetDataTypeFromReportField and ChangeTreeNodeByDeleteParameter
            // both depend on this "@" prefix.
            List<ReportField> reportFieldList =new List<ReportField>();
            foreach (IReportParameter item in reportParameterList)
            {
                ReportField field = new ReportField();
                field.Name = item.Name;
                //先读取配置文件
                string newText= ReportFieldTextHelper.GetInstance().GetText(item.Name);
                // A null from the text store means no custom label was saved, so the parameter's
                // own Text is used.
                if (newText == null)
                {
                    field.Text = item.Text;
                }
                else
                {
                    field.Text = newText;
                }
                field.Value = "@" + item.Name;
                field.Type = ReportFieldType.PARAMETERFIELD;
                reportFieldList.Add(field);
            }
            return reportFieldList;
        }


       /// <summary>
       /// 修改 特殊字段
       /// </summary>
        /// <param name="field"></param>
        private void UpdateSpecailField(ReportField field)
        {
            // The dialog receives the field itself; on OK its ReportField becomes the node's Tag,
            // with Type forced back to special.
            UpdateSpecailForm frm = new UpdateSpecailForm();
            frm.ReportField = field;
            if(frm.ShowDialog(this)==DialogResult.OK)
            {
                ReportField myReportField = this.treeViewField.SelectedNode.Tag as ReportField;
                myReportField = frm.ReportField;
                myReportField.Type = ReportFieldType.SPECAILFIELD;
                this.treeViewField.SelectedNode.Text = myReportField.Text;
                this.treeViewField.SelectedNode.Tag = myReportField;

                // Order matters: the text store and TemplateDocument.Fields are updated before the
                // events, so subscribers read the new state.
                ReportFieldTextHelper.GetInstance().UpdateText(myReportField.Name, myReportField.Text);
                this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
                this.FrieValueChange();
                UpdateReportFieldValueChange(myReportField);        //更新报表操作 
            }
            
        }
       /// <summary>
       /// 修改 参数字段
       /// </summary>
        /// <param name="field"></param>
        private void UpdateParameterField(ReportField field)
        {
            // The dialog is given the document as well as the field. Its returned field replaces
            // the node's Tag, with Type forced to parameter.
            UpdateParameterFieldForm frm = new UpdateParameterFieldForm();
            frm.TemplateDocument = this.TemplateDocument;
            frm.ReportField = field;
            if (frm.ShowDialog(this) == DialogResult.OK)
            {
                 ReportField myReportField =frm.ReportField;
                myReportField.Type = ReportFieldType.PARAMETERFIELD;
                this.treeViewField.SelectedNode.Text = myReportField.Text;
                this.treeViewField.SelectedNode.Tag = myReportField;

                ReportFieldTextHelper.GetInstance().UpdateText(myReportField.Name, myReportField.Text);
                this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
                this.FrieValueChange();
                UpdateReportFieldValueChange(myReportField);        //更新报表操作 
            }
        }
        /// <summary>
        /// 修改数据字段
        /// </summary>
        /// <param name="field"></param>
        private void  UpdateDataField(ReportField field)
        {
        }
       /// <summary>
       /// 修改 公式字段
       /// </summary>
       /// <param name="field"></param>
        private void UpdateForumaField(ReportField field)
        {
            // Only the formula content comes from the dialog. The new field keeps the old Name and
            // Text, so the node label and the formula-store key do not change.
            EditForumaForm frm = new EditForumaForm();
            frm.Text = UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0012;
            // The window icon is read from a file under the configured template directory each
            // time this dialog opens.
            Icon myicon =new  Icon( PosPrintConfig.Instance.TemplateDirectory + "\\Images\\Browse.ico");
            frm.Icon = myicon;
            frm.TemplateDocument = this.TemplateDocument;
            frm.FieldName = field.Name;
            if (frm.ShowDialog(this) == DialogResult.OK)
            {
                ReportField formualField = frm.Field;
                formualField.Name = field.Name;
                formualField.Text = field.Text;
                formualField.Type = ReportFieldType.FORUMAFIELD;
                this.treeViewField.SelectedNode.Text = formualField.Text;
                this.treeViewField.SelectedNode.Tag = formualField;
                this.TemplateDocument.Fields = this.GetAllFieldFromTree();
                // The formula store is updated with the dialog's raw text box content under the
                // existing name, while the node's Tag keeps the ReportField the dialog built.
                ForumaParserTextHelper.GetInstance().UpdateValue(field.Name, frm.TextBoxText);
                this.FrieValueChange();
                UpdateReportFieldValueChange(formualField);//更新报表操作 
            }
        }

        /// <summary>
        /// Dispatches on the selected node's type. Data fields have no edit dialog of their own and
        /// reopen the data-field selection dialog, which rebuilds all data nodes. Nothing happens
        /// when no node is selected.
        /// </summary>
        private void toolStripButtonUpdateField_Click(object sender, EventArgs e)
        {
            if (this.treeViewField.SelectedNode != null)
            {
                ReportField reportField = this.treeViewField.SelectedNode.Tag as ReportField;
                if (reportField.Type == ReportFieldType.SPECAILFIELD)
                {
                    UpdateSpecailField(reportField);
                }
                if (reportField.Type == ReportFieldType.PARAMETERFIELD)
                {

                    UpdateParameterField(reportField);

                }
                if (reportField.Type == ReportFieldType.DATAFIELD)
                {
                    this.toolStripButtonAddDataField_Click(this, e);

                }
                if (reportField.Type == ReportFieldType.FORUMAFIELD)
                {
                    UpdateForumaField(reportField);
                }

            }
        }

        /// <summary>
        /// Special fields cannot be deleted and only produce a warning. Other types are deleted
        /// after a Yes answer: their text-store entry is cleared, the node is removed, the document
        /// is rebuilt and the delete event is raised with the removed field.
        /// </summary>
        private void toolStripButtonRemove_Click(object sender, EventArgs e)
        {
            if (this.treeViewField.SelectedNode != null)
            {
                ReportField reportField=this.treeViewField.SelectedNode.Tag as ReportField;
                if (reportField.Type == ReportFieldType.SPECAILFIELD)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0011);
                }
                else
                {
                    if (RetailMessageBox.ShowQuestion("是否删除字段?") == DialogResult.Yes)
                    {

                        if (reportField.Type == ReportFieldType.FORUMAFIELD)
                        {
                            // Formula fields live in the formula store; parameter and data fields
                            // are removed from the display-text store.
                            ForumaParserTextHelper.GetInstance().RemoveNameValue(reportField.Name);
                        }
                        if (reportField.Type == ReportFieldType.PARAMETERFIELD)
                        {
                            ReportFieldTextHelper.GetInstance().Delete(reportField.Name);
                        }
                        if (reportField.Type == ReportFieldType.DATAFIELD)
                        {
                            ReportFieldTextHelper.GetInstance().Delete(reportField.Name);
                        }

                        // The node must be removed before GetAllFieldFromTree runs, so the rebuilt
                        // document list no longer contains it.
                        this.treeViewField.Nodes.Remove(this.treeViewField.SelectedNode);

                        this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
                        FrieValueChange();
                        DeleteReportValueChange(reportField);
                    }
                }
            }
        }

        /// <summary>
        /// Each context-menu item forwards to the matching toolbar handler, so both entry points
        /// share one code path.
        /// </summary>
        private void AddParameterFieldToolStripMenuItem_Click(object sender, EventArgs e)
        {
            toolStripButtonAddParameterField_Click(this, e);
        }

        private void AddDataFieldToolStripMenuItem_Click(object sender, EventArgs e)
        {
            toolStripButtonAddDataField_Click(this, e);
        }

        private void AddFolumaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            toolStripButtonAddFormulaField_Click(this, e);
        }

        private void DeleteFeildToolStripMenuItem_Click(object sender, EventArgs e)
        {
            toolStripButtonRemove_Click(this, e);
        }

        private void UpdateFieldToolStripMenuItem_Click(object sender, EventArgs e)
        {
            toolStripButtonUpdateField_Click(this, e);
        }

        /// <summary>
        /// Edits the node under the mouse at the last mouse-down, not just the selected one. A
        /// right-click on empty space leaves myEditNode null and shows a warning instead.
        /// </summary>
        private void EditToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (this.myEditNode != null)
            {
                this.treeViewField.SelectedNode = this.myEditNode;

                // LabelEdit is already true from the designer; it is set again so that BeginEdit
                // always has editing enabled.
                this.treeViewField.LabelEdit = true;
                if (!this.myEditNode.IsEditing)
                    this.myEditNode.BeginEdit();
            }
            else
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0006);
            }
            
        }

        /// <summary>
        /// Double-click means "update the selected field" and follows the same type dispatch as the
        /// toolbar button.
        /// </summary>
        private void treeViewField_DoubleClick(object sender, EventArgs e)
        {
            toolStripButtonUpdateField_Click(this, e); 
        }

        /// <summary>
        /// Set on every mouse-down, including left clicks, so it always reflects the last press on
        /// the tree.
        /// </summary>
        private TreeNode myEditNode;
      
        private void treeViewField_MouseDown(object sender, MouseEventArgs e)
        {
            // GetNodeAt returns null when the press is not over a node.
            this.myEditNode = this.treeViewField.GetNodeAt(e.X, e.Y);
        }

        /// <summary>
        /// Validates a finished rename. A null Label means the edit ended without a new label, so
        /// nothing is done. Every rejection sets CancelEdit, which keeps the old text, and calls
        /// BeginEdit to reopen the editor.
        /// </summary>
        private void treeViewField_AfterLabelEdit(object sender, NodeLabelEditEventArgs e)
        {
            if (e.Label != null)
            {
                if (e.Label.Length > 0)
                {
                    // Rejects labels starting with '.' or containing + - * / =. For example,
                    // "Total-Tax" is refused, while "TotalTax" passes on to the duplicate check.
                    if ( !e.Label.StartsWith(".") &&e.Label.IndexOfAny(new char[] { '+', '-', '*', '/', '=' })==-1)
                    {
                        // The node's own current text is included in the check, so changing only
                        // case, for example "Total" to "total", counts as a duplicate.
                        if (this.IsExistsTextInTree(e.Label))//检查Text不能相同
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0007);
                            e.CancelEdit = true;
                            e.Node.BeginEdit();
                        }
                        else
                        {
                            // Commits the label first; ChangeNodeTagValue then copies it into the
                            // field and the text store.
                            e.Node.EndEdit(false); 
                            ChangeNodeTagValue(e.Node, e.Label);
                        }
                    }
                    else
                    {
                        e.CancelEdit = true;
                        RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0008);
                        e.Node.BeginEdit();
                    }
                }
                else
                {
                    e.CancelEdit = true;
                    RetailMessageBox.ShowWarning(UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0009);
                    e.Node.BeginEdit();
                  
                }
            }

            
        }
        /// <summary>
        /// 添加参数字段
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void toolStripButtonAddParameterField_Click(object sender, EventArgs e)
        {
            // The current parameter fields are passed to the dialog as the existing choice. On OK,
            // the rebuild removes every parameter node and inserts one per parameter the dialog
            // returns, so a parameter left out of that list disappears from the tree.
            if (this.ReportParameters == null)
                return;

            List<ReportField> existFields = new List<ReportField>();
            foreach (TreeNode node in this.treeViewField.Nodes)
            {
                ReportField rf = node.Tag as ReportField;
                if (rf.Type == ReportFieldType.PARAMETERFIELD)
                {
                    existFields.Add(rf);
                }
            }
        
            SelectParameterFieldForm frm = new SelectParameterFieldForm();
            frm.ReportParameters = this.ReportParameters;
            frm.FieldList = existFields;
            if (frm.ShowDialog(this) == DialogResult.OK)
            {
                List<IReportParameter> myReportParameterList = frm.ReportParameters;      //参数列表
                // This event fires before the tree is rebuilt. Its fields come from a separate
                // ConvertToReportFieldList call, so they are different objects from the ones
                // placed in the node Tags.
                AddReporFieldValueChange(ConvertToReportFieldList(myReportParameterList), ReportFieldType.PARAMETERFIELD);//反应更新操作
               
                this.ReBindTreeForParameterField(myReportParameterList);

               
                this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
                FrieValueChange();
            }
        }
        /// <summary>
        /// 添加数据字段
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void toolStripButtonAddDataField_Click(object sender, EventArgs e)
        {
            // The data fields already in the tree are passed to the dialog as the current choice.
            // On OK, all data nodes are replaced by the dialog's CheckFieldList.
            if(this.TemplateDocument==null) return;

            SelectDataFieldForm frm = new SelectDataFieldForm();
            frm.TemplateDocument = this.TemplateDocument;
            List<ReportField> myReportFieldList = this.GetDataFieldFromTree();
            frm.DataFieldList = myReportFieldList;
            if (frm.ShowDialog(this) == DialogResult.OK)
            { 
                List<ReportField> dataFieldList=new List<ReportField>();
                dataFieldList = frm.CheckFieldList;
                this.ReBindTreeForDataField(dataFieldList);

                this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面

                // Unlike the parameter path, this event fires after the tree and document are
                // rebuilt, and it carries the same list objects that now sit in the node Tags.
                this.AddReporFieldValueChange(dataFieldList, ReportFieldType.DATAFIELD);//反应更新操作

                this.FrieValueChange();
              
            }

        }
        /// <summary>
        /// 添加公式字段
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void toolStripButtonAddFormulaField_Click(object sender, EventArgs e)
        {
            // Appends one formula node built from the dialog result. The name and label are
            // numbered from the current formula-node count; with two formula nodes present, the
            // new field is named "formulaField3" and its label ends in 3.
            if(this.TemplateDocument==null) return;

            EditForumaForm frm = new EditForumaForm();
            frm.TemplateDocument = this.TemplateDocument;
            if (frm.ShowDialog(this) == DialogResult.OK)
            {
                ReportField formualField = frm.Field;
                formualField.Type = ReportFieldType.FORUMAFIELD;
                // Both counts are taken before the node is added, so the name and the label get
                // the same number.
                formualField.Name = "formulaField" + (this.GetFormualFieldFromTree().Count + 1);
                formualField.Text = UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0010 + (this.GetFormualFieldFromTree().Count + 1);
                TreeNode node = new TreeNode();
                node.Text = formualField.Text;
                node.Tag = formualField;
                node.ImageIndex = ImageIndexHelperForFieldPanel.FormulaFieldImageIndex;
                node.SelectedImageIndex = ImageIndexHelperForFieldPanel.FormulaFieldImageIndex;
                this.treeViewField.Nodes.Add(node);
                // The formula store maps the new name to the dialog's raw text, matching how
                // UpdateForumaField later updates it.
                ForumaParserTextHelper.GetInstance().SetNameValue(formualField.Name, frm.TextBoxText);
                this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
                FrieValueChange();
                List<ReportField> myReportFieldList = new List<ReportField>();
                myReportFieldList.Add(formualField);
                // Unlike the parameter and data paths, the add event here follows ValueChange and
                // carries a single-element list.
                this.AddReporFieldValueChange(myReportFieldList, ReportFieldType.FORUMAFIELD);                                       //反应更新操作
            }
        }

       /// <summary>
       /// 当参数字段 公式字段 相应用关系更改时   反应添加 到 字段面板
       /// </summary>
        public void FrieValueChange()
        {
            // Raises ValueChange with empty arguments, and does nothing when no handler is
            // attached. It is public, so other components can raise it too.
            if (ValueChange != null)
            {
                ValueChange(this, new EventArgs());
            }
        }
        /// <summary>
        /// 当参数字段 公式字段 相应用关系更改时   反应添加 到 字段面板
        /// </summary>
        public void DeleteReportValueChange(ReportField reportField)
        {
            // Passes the removed field to subscribers in DeleteReportFieldEventArgs; nothing
            // happens without a handler.
            if (DeleteReportFieldValueChange != null)
            {
                DeleteReportFieldValueChange(this, new DeleteReportFieldEventArgs(reportField));
            }
        }
       /// <summary>
        /// 当添加参数字段，添加公式字段	 反应更新 布局面板 事件
       /// </summary>
        /// <param name="reportFieldList"></param>
       /// <param name="type"></param>
        public void AddReporFieldValueChange(List<ReportField> reportFieldList,ReportFieldType type )
        {
            // Sends the added fields together with their type, so a subscriber can tell which kind
            // of fields arrived.
            if (AddReportFieldValueChange != null)
            {
                AddReportFieldValueChange(this, new AddReportFieldEventArgs(reportFieldList,type));
            }
        }
        /// <summary>
        /// 当启动布局操作 可拖动文本 修改文本
        /// </summary>
        /// <param name="reportField"></param>
        public void UpdateReportFieldValueChange(ReportField reportField)
        {
            // Sends the changed field after a rename or edit dialog; nothing happens without a
            // handler.
            if (UpdateReportFieldValueEventChange != null)
            {
                UpdateReportFieldValueEventChange(this, new UpdateReportFieldTextEventArgs(reportField));
            }
        }

        /// <summary>
        /// Maps a field to a data type name for the layout element built on drag. A value that
        /// matches nothing falls through to an empty string.
        /// </summary>
        public string GetDataTypeFromReportField(ReportField reportField)
        {
            if (reportField.Type == ReportFieldType.SPECAILFIELD)
            {
                // The special token is trimmed and compared case-sensitively; any special value
                // other than these four returns an empty string.
                string myValue = reportField.Value.Trim();
                switch (myValue)
                {
                    case "@@CurrentRowIndex"://行号
                        {
                            return "int";
                        }
                    case "@@CurrentTime":  //当前时间 
                        {
                            return "DateTime";
                        }
                    case "@@CurrentDate"://当前日期 
                        {
                            return "DateTime";
                        }
                    case "@@CurrentDateTime"://当前日期时间 
                        {
                            return "DateTime";
                        }

                }

            }

            if(reportField.Type==ReportFieldType.FORUMAFIELD)
            {
                return "string"  ;
            }
            if(reportField.Type==ReportFieldType.PARAMETERFIELD)
            {
                // Parameter values look like "@StoreCode"; Substring(1) drops the "@" so the
                // lookup uses "StoreCode".
                return TemplateDocument.GetParameterByName(reportField.Value.Substring(1)).DataType;
            }
            if (reportField.Type == ReportFieldType.DATAFIELD)
            {

                // A data value is split into source, table and column; for example
                // "Sales.Header.Amount" returns the DataType of column Amount in table Header of
                // source Sales. Once a source and table match, the value needs all three parts, or
                // indexing the missing part throws.
                string[] dataName = reportField.Value.Split('.');
                List<IReportDataSource> dataSourceList = TemplateDocument.DataSources;

                foreach (IReportDataSource sc in dataSourceList)
                {
                    if (sc.Name == dataName[0])
                    {
                        foreach (IReportDataSourceTable st in sc.Tables)
                        {
                            if (st.Name == dataName[1])
                            {

                                foreach (IReportDataSourceColumn sb in st.Columns)
                                {
                                    if (sb.Name == dataName[2])
                                    {
                                        return sb.DataType;
                                    }
                                }

                            }
                        }
                    }
                }
            }
           

            return string.Empty;
        }
        /// <summary>
        /// 获取所有字段
        /// </summary>
        /// <returns></returns>
        private List<ReportField> GetAllFieldFromTree()
        {
            // Returns the Tag objects themselves in tree order, so TemplateDocument.Fields shares
            // field instances with the nodes.
            List<ReportField> reportFieldList = new List<ReportField>();
            foreach (TreeNode node in this.treeViewField.Nodes)
            {

                ReportField field = node.Tag as ReportField;
                reportFieldList.Add(field);
            }
            return reportFieldList;
        }

        /// <summary>
        /// 从Tree中获取所有参数字段
        /// </summary>
        /// <returns></returns>
        private List<ReportField> GetParameterReportFieldFromTree()
        {
            // Keeps only parameter fields, in tree order.
            List<ReportField> reportFieldList = new List<ReportField>();
            foreach (TreeNode node in this.treeViewField.Nodes)
            {

                ReportField field = node.Tag as ReportField;
                if (field.Type == ReportFieldType.PARAMETERFIELD)
                {
                    reportFieldList.Add(field);
                }
            }
            return reportFieldList;
        }

        /// <summary>
        /// 从Tree中获取所有数据字段
        /// </summary>
        /// <returns></returns>
        private List<ReportField> GetDataFieldFromTree()
        {
            // Keeps only data fields, in tree order; the add-data dialog receives this list as the
            // current choice.
            List<ReportField> reportFieldList = new List<ReportField>();
            foreach (TreeNode node in this.treeViewField.Nodes)
            {

                ReportField field = node.Tag as ReportField;
                if (field.Type == ReportFieldType.DATAFIELD)
                {
                    reportFieldList.Add(field);
                }
            }
            return reportFieldList;
        }

        /// <summary>
        /// 从Tree中获取所有公式字段
        /// </summary>
        /// <returns></returns>
        private List<ReportField> GetFormualFieldFromTree()
        {
            // Keeps only formula fields; the add-formula command numbers new names from this
            // count.
            List<ReportField> reportFieldList = new List<ReportField>();
            foreach (TreeNode node in this.treeViewField.Nodes)
            {
                ReportField field = node.Tag as ReportField;
                if (field.Type == ReportFieldType.FORUMAFIELD)
                {
                    reportFieldList.Add(field);
                }
            }
            return reportFieldList;
        }

        private void treeViewField_KeyDown(object sender, KeyEventArgs e)
        {
            // F2 starts an inline rename of the selected node; the result is checked in
            // treeViewField_AfterLabelEdit.
            if(e.KeyCode==Keys.F2 && this.treeViewField.SelectedNode != null)
            {
                this.treeViewField.SelectedNode.BeginEdit();
            }
        }

        /// <summary>
        /// Compares trimmed, upper-cased texts, so " Total " and "TOTAL" count as the same label.
        /// </summary>
        private bool IsExistsTextInTree(string text)
        {
            foreach (TreeNode node in this.treeViewField.Nodes)
            {
                if (node.Text.Trim().ToUpper() == text.Trim().ToUpper())
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Changes the field in place; because the document list holds the same objects, the new
        /// Text is visible there too. The store entry keeps the field's Name as key, and only the
        /// display text changes. Here the update event fires before ValueChange, the reverse of the
        /// edit dialogs.
        /// </summary>
        private void ChangeNodeTagValue(TreeNode node,string newLabel)
        {
            ReportField reportField = node.Tag as ReportField;
            reportField.Text = newLabel;
            node.Tag = reportField;
            ReportFieldTextHelper.GetInstance().UpdateText(reportField.Name, newLabel);
            this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
            this.UpdateReportFieldValueChange(reportField);            //修改报表字段
            FrieValueChange();
        }


        /// <summary>
        /// Removes the nodes whose Value is "@" plus the deleted parameter's name, rebuilding
        /// TemplateDocument.Fields and raising ValueChange after each removal. It raises no delete
        /// event and leaves the text store untouched.
        /// </summary>
        public void ChangeTreeNodeByDeleteParameter(IReportParameter parameter)
        {
            if (this.treeViewField.Nodes.Count <= 0) return;
            foreach (TreeNode node in this.treeViewField.Nodes)
            {
                ReportField reportField = node.Tag as ReportField;
                if (reportField.Value == "@" + parameter.Name)
                {
                    this.treeViewField.Nodes.Remove(node);
                    this.TemplateDocument.Fields = this.GetAllFieldFromTree();        //添加到字段界面
                    FrieValueChange();
                }
            }
         
        }

        /// <summary>
        /// Starts a copy drag carrying a new layout element built from the dragged field; nodes
        /// whose Tag is not a ReportField start no drag.
        /// </summary>
        private void treeViewField_ItemDrag(object sender, ItemDragEventArgs e)
        {
            TreeNode node = e.Item as TreeNode;
            ReportField reportField = node.Tag as ReportField;
            if (reportField == null) return;

                // Text and Value both get the field's Value, such as "@StoreCode", and the element
                // gets a fresh GUID name, so each drop creates a distinct element whose data type
                // comes from GetDataTypeFromReportField.
                TextLayoutElement textL = new TextLayoutElement();
                textL.Text = reportField.Value;
                textL.Value = reportField.Value;
                ((LayoutElement)textL).Name = Guid.NewGuid().ToString();
                textL.DataType = GetDataTypeFromReportField(reportField);
                this.treeViewField.DoDragDrop(textL, DragDropEffects.Copy);

        }

    }

}

/*
 * A dialog that edits the shared data-source list in memory and writes it back as XML. The
 * constructor reloads the list through the ReportDataSourceManager singleton and keeps that
 * singleton's MainDataSource object. The tree, the property grid and deletions all work on that
 * same object. Save writes one element per data source, table and column to the custom file,
 * reloads the manager from disk and closes with OK. Cancel closes without writing the file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 数据源维护：左边数据源和数据表的树，右边所选对象的属性；保存到自定义目录的 DataSouceList.xml
    /// </summary>
    public class ReportDataSourceManageForm : Form
    {
        /// <summary>
        /// Each node's Tag holds the object the node shows: the main data source at the root, data
        /// sources below it, and tables below those.
        /// </summary>
        public TreeView treeDataSouse;
        private GroupBox groupBox2;
        private PropertyGrid propertyGrid;
        private Button btnSave;
        private Button btnCancel;
        private ContextMenuStrip contextMenuStrip;
        private ToolStripMenuItem DeleteToolStripMenuItem;
        /// <summary>
        /// This is the manager's own MainDataSource instance as it stood after the constructor's
        /// Load, not a separate copy.
        /// </summary>
        private ReportMainDataSource mainDataSource;

        public ReportDataSourceManageForm()
        {
            InitializeComponent();
            // 数据表集合编辑器通过它更新树
            AppDomain.CurrentDomain.SetData("ReportDataSourceManageForm", this);
            // Load runs before the field is read, so the form starts from the file on disk and
            // gets a freshly built object tree.
            ReportDataSourceManager.Instance.Load();
            mainDataSource = ReportDataSourceManager.Instance.MainDataSource;
            BindReportDataSourcesForTree();
        }

        private void InitializeComponent()
        {
            treeDataSouse = new TreeView();
            groupBox2 = new GroupBox();
            propertyGrid = new PropertyGrid();
            btnSave = new Button();
            btnCancel = new Button();
            contextMenuStrip = new ContextMenuStrip();
            DeleteToolStripMenuItem = new ToolStripMenuItem();

            contextMenuStrip.Items.Add(DeleteToolStripMenuItem);
            DeleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_ReportDataSourceManageForm_DeleteToolStripMenuItem_Text;
            DeleteToolStripMenuItem.Click += new EventHandler(DeleteToolStripMenuItem_Click);

            treeDataSouse.Dock = DockStyle.Left;
            treeDataSouse.Width = 220;
            treeDataSouse.HideSelection = false;
            treeDataSouse.ContextMenuStrip = contextMenuStrip;
            treeDataSouse.AfterSelect += new TreeViewEventHandler(treeDataSouse_AfterSelect);

            propertyGrid.Dock = DockStyle.Fill;
            groupBox2.Dock = DockStyle.Fill;
            groupBox2.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_ReportDataSourceManageForm_groupBox2_Text;
            groupBox2.Controls.Add(propertyGrid);

            Panel panelButtons = new Panel();
            panelButtons.Dock = DockStyle.Bottom;
            panelButtons.Height = 36;
            btnSave.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_ReportDataSourceManageForm_btnSave_Text;
            btnSave.SetBounds(420, 6, 80, 24);
            btnSave.Click += new EventHandler(btnSave_Click);
            btnCancel.Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_ReportDataSourceManageForm_btnCancel_Text;
            btnCancel.SetBounds(510, 6, 80, 24);
            btnCancel.DialogResult = DialogResult.Cancel;
            panelButtons.Controls.Add(btnSave);
            panelButtons.Controls.Add(btnCancel);

            Controls.Add(groupBox2);
            Controls.Add(treeDataSouse);
            Controls.Add(panelButtons);
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(600, 450);
            StartPosition = FormStartPosition.CenterParent;
            Text = UFIDA_Retail_PosPrint_DataSource.RES_STR_CONTROL_ReportDataSourceManageForm_Text;
        }

        private void BindReportDataSourcesForTree()
        {
            treeDataSouse.Nodes.Clear();
            // A null name gives an empty root label.
            TreeNode rootNode = treeDataSouse.Nodes.Add(mainDataSource.Name ?? string.Empty);
            rootNode.Tag = mainDataSource;
            foreach (IReportDataSource dataSource in mainDataSource.DataSources)
            {
                TreeNode node = rootNode.Nodes.Add(dataSource.ToString());
                node.Tag = dataSource;
                BindReportDataSourceTablesForTree(dataSource.Tables, node);
            }
            rootNode.Expand();
        }

        /// <summary>
        /// 在数据源节点下列出它的数据表
        /// </summary>
        public void BindReportDataSourceTablesForTree(List<IReportDataSourceTable> tables, TreeNode dataSourceNode)
        {
            foreach (IReportDataSourceTable table in tables)
            {
                // A table shows its display Text, or its Name when Text is empty.
                TreeNode node = dataSourceNode.Nodes.Add(string.IsNullOrEmpty(table.Text) ? table.Name : table.Text);
                node.Tag = table;
            }
        }

        private void treeDataSouse_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // The grid edits the tagged object directly, so property changes apply to the shared
            // data-source objects at once.
            propertyGrid.SelectedObject = e.Node.Tag;
        }

        private void DeleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            TreeNode node = treeDataSouse.SelectedNode;
            // Nothing happens without a selection or on the root node. The root stands for the
            // whole list and is not deletable.
            if (node == null || node.Parent == null)
            {
                return;
            }
            // The object is removed from its owner's list before the node is removed. A table's
            // owner is the data source tagged on its parent node.
            if (node.Tag is IReportDataSource)
            {
                mainDataSource.DataSources.Remove((IReportDataSource)node.Tag);
            }
            else if (node.Tag is IReportDataSourceTable)
            {
                ((IReportDataSource)node.Parent.Tag).Tables.Remove((IReportDataSourceTable)node.Tag);
            }
            node.Remove();
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            XmlDocument document = new XmlDocument();
            // The root element takes the main source's name, so a list loaded from a root named X
            // is saved under X again. An empty name falls back to "DataSources".
            XmlElement root = document.CreateElement(string.IsNullOrEmpty(mainDataSource.Name) ? "DataSources" : mainDataSource.Name);
            document.AppendChild(root);
            foreach (IReportDataSource dataSource in mainDataSource.DataSources)
            {
                XmlElement xnDataSource = document.CreateElement("DataSource");
                xnDataSource.SetAttribute("Name", dataSource.Name);
                xnDataSource.SetAttribute("Text", dataSource.Text);
                foreach (IReportDataSourceTable table in dataSource.Tables)
                {
                    xnDataSource.AppendChild(GetTableNode(document, table));
                }
                root.AppendChild(xnDataSource);
            }
            // The file always goes to the custom path, creating its directory when needed. Once
            // that file exists, the manager prefers it on later loads.
            string filePath = PosPrintConfig.Instance.DataSourceListCustomDirectory;
            Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            document.Save(filePath);
            // Reloading replaces the manager's MainDataSource with objects read back from the file
            // just saved.
            ReportDataSourceManager.Instance.Load();
            DialogResult = DialogResult.OK;
        }

        private static XmlElement GetTableNode(XmlDocument document, IReportDataSourceTable table)
        {
            XmlElement xnTable = document.CreateElement("Table");
            xnTable.SetAttribute("Name", table.Name);
            xnTable.SetAttribute("Text", table.Text);
            // A parameter table records its parameter name and table name. Any other table is cast
            // to ReportDataTable and records its query text.
            if (table is ReportParameterTable)
            {
                xnTable.SetAttribute("TableType", "ParameterTable");
                xnTable.SetAttribute("ParmeterName", ((ReportParameterTable)table).ParmeterName);
                xnTable.SetAttribute("TableName", ((ReportParameterTable)table).TableName);
            }
            else
            {
                xnTable.SetAttribute("TableType", "DataTable");
                xnTable.SetAttribute("QueryText", ((ReportDataTable)table).QueryText);
            }
            foreach (ReportDataSourceColumn column in table.Columns)
            {
                XmlElement xnColumn = document.CreateElement("Column");
                xnColumn.SetAttribute("Name", column.Name);
                xnColumn.SetAttribute("Text", column.Text);
                xnColumn.SetAttribute("MappingName", column.MappingName);
                xnColumn.SetAttribute("DataType", column.DataType);
                xnColumn.SetAttribute("Decrypt", column.Decrypt ? "True" : "False");
                xnTable.AppendChild(xnColumn);
            }
            return xnTable;
        }
    }
}

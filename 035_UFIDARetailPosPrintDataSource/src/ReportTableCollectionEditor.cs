/*
 * Collection editor for a data source's Tables that keeps a tree on the manage form in step with
 * the edits. The constructor fetches the form from the AppDomain data slot
 * "ReportDataSourceManageForm". The overrides that touch the tree all work on its selected node,
 * which is expected to be the data source being edited. New items can be a ReportDataTable or a
 * ReportParameterTable. SetItems rebuilds the node's children from the committed list, and
 * CancelChanges removes the nodes of tables recorded in deleteList.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common;
using System.Security.Cryptography.X509Certificates;
using System.ComponentModel.Design.Serialization;

namespace  UFIDA.Retail.PosPrint.DataSource
{
    public class ReportTableCollectionEditor : CollectionEditor
    {
        ReportDataSourceManageForm frmManager;
        /// <summary>
        /// Collects each instance passed to GetObjectsFromInstance. Nothing in this class clears
        /// it.
        /// </summary>
        List<IReportDataSourceTable> deleteList = new List<IReportDataSourceTable>();
        public ReportTableCollectionEditor(Type type)
            : base(type)
        {
            // The cast yields null if the slot is empty or holds another type. The overrides that
            // touch the tree then throw when they reach frmManager.
            frmManager = System.AppDomain.CurrentDomain.GetData("ReportDataSourceManageForm") as ReportDataSourceManageForm;
        }

        protected override bool CanSelectMultipleInstances()
        {
            return false;
        }


        protected override Type[] CreateNewItemTypes()
        {
            return new Type[] { typeof(ReportDataTable), typeof(ReportParameterTable) };
        }



        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.Modal;
        }

        protected override bool CanRemoveInstance(object value)
        {
            return true;
        }

        protected override void CancelChanges()
        {
            // Removes every child of the selected node whose table name matches a recorded table,
            // so tables added during a cancelled edit leave the tree.
            if (frmManager.treeDataSouse != null)
            {
                TreeNode selectedNode = frmManager.treeDataSouse.SelectedNode;
                foreach (TreeNode item in selectedNode.Nodes)
                {
                    ReportDataSourceTable table = item.Tag as ReportDataSourceTable;
                    foreach (IReportDataSourceTable reportDataSourceTable in deleteList)
                    {
                        if (table.Name == reportDataSourceTable.Name)
                        {
                            selectedNode.Nodes.Remove(item);
                            break;
                        }
                    }
                }
                frmManager.treeDataSouse.SelectedNode.Expand();
            }
        }

        protected override System.Collections.IList GetObjectsFromInstance(object instance)
        {
            // New instances get the same TableType labels that the FromXmlNode methods assign.
            if (instance is ReportDataTable)
            {
                (instance as ReportDataTable).TableType = "数据表";
            }
            if (instance is ReportParameterTable)
            {
                (instance as ReportParameterTable).TableType = "参数表";
            }
            deleteList.Add(instance as IReportDataSourceTable);
            return base.GetObjectsFromInstance(instance);
        }

        protected override void DestroyInstance(object instance)
        {
            TreeNode selectedNode = frmManager.treeDataSouse.SelectedNode;
            foreach (TreeNode item in selectedNode.Nodes)
            {
                ReportDataSourceTable table = item.Tag as ReportDataSourceTable;
                // Matches by Name, so any child node whose table has the destroyed table's name is
                // removed.
                if (table.Name == (instance as ReportDataSourceTable).Name)
                {
                    selectedNode.Nodes.Remove(item);
                }
            }
            frmManager.treeDataSouse.SelectedNode.Expand();
            base.DestroyInstance(instance);
        }

        protected override object SetItems(object editValue, object[] value)
        {
            // Clearing the children and rebinding from the final array makes the tree's order and
            // contents match the committed list. Only items that are IReportDataSourceTable are
            // passed to the form.
            frmManager.treeDataSouse.SelectedNode.Nodes.Clear();
            frmManager.BindReportDataSourceTablesForTree(GetReportDataTableList(value), frmManager.treeDataSouse.SelectedNode);
            frmManager.treeDataSouse.SelectedNode.Expand();
            return base.SetItems(editValue, value);
        }



        private List<IReportDataSourceTable> GetReportDataTableList(object[] value)
        {
            List<IReportDataSourceTable> list = new List<IReportDataSourceTable>();
            foreach (object item in value)
            {
                if (item is IReportDataSourceTable)
                {
                    list.Add(item as IReportDataSourceTable);
                }
            }
            return list;
        }


    }
}

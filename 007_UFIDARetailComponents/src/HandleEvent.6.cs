/*
 * Takes the values entered for one detail line and commits them to the detail table bound to the
 * grid. FinishClick copies a base row from that table into a scratch row and lets SetRowValue
 * overlay the control values. Depending on attribute values of the button's element, it saves that
 * row to the database through SaveToDatabase or ModiToDatabase, or updates a tree node from the
 * save's output XML. It then writes the scratch values back into the table, either as a single
 * insert or edit, or as one row per Item node of a free-item control in matrix mode, deleting
 * queued rows. Finally it clears the controls, sets the form flags by reflection, removes empty
 * rows and reselects a grid row. The helper methods match grid indexes to non-deleted rows, test
 * rows for emptiness and run a FinishClicking handler configured in XML.
 */
using System;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Infragistics.Shared;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.RetailPrint;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.Components
{
    public partial class HandleEvent
    {
        #region Event Handle Function
        /// <summary>
        /// 判断grid的行是否为空行，为空返回true,不为空返回false
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="oRow"></param>
        /// <returns></returns>
        private bool IsEmptyRow(ExUltraGrid grid, DataRow oRow)
        {
            //如果oRow为空，返回
            if (oRow == null)
            {
                // A null row is reported as not empty, so a caller never treats a missing row as
                // one to remove.
                return false;
            }

            //如果oRow.RowState 为删除，返回true
            if (oRow.RowState == DataRowState.Deleted)
            {
                // Deleted rows count as empty. This test must come before any value is read,
                // because reading the current values of a deleted DataRow throws
                // DeletedRowInaccessibleException.
                return true;
            }

            //如果oRow.RowState 不为删除，判断是否为空行
            for (int i = 0; i < grid.DisplayLayout.Bands[0].Columns.Count;i++ )
            {
                //取值时如果列数超出范围则终止循环
                if (i >= oRow.ItemArray.Length)
                    break;
                // Columns are matched by position, not by name. The loop stops at the shorter of
                // the grid's band-0 column count and the row's item count, so a 10-column grid
                // over an 8-column table checks positions 0 to 7 only.
                if (oRow[i] != DBNull.Value)
                {
                    // Any value other than DBNull makes the row non-empty, including an empty
                    // string or zero.
                    return false;
                }
            }

            // Reached when every checked position holds DBNull, or when there are no columns to
            // check.
            return true;

        }

        /// <summary>
        /// This overload decides emptiness from one key column only. The row counts as filled only
        /// when the table has a column named keyfieldname and that column holds a non-DBNull value.
        /// </summary>
        private bool IsEmptyRow(ExUltraGrid grid, DataRow oRow, string keyfieldname)
        {
            //如果oRow为空，返回
            if (oRow == null)
            {
                return false;
            }

            //如果oRow.RowState 为删除，返回true
            if (oRow.RowState == DataRowState.Deleted)
            {
                return true;
            }

            // IndexOf returns -1 for an unknown name, and the && short-circuits, so the indexer is
            // never called with a missing column. A missing key column therefore makes the row
            // count as empty.
            if (oRow.Table.Columns.IndexOf(keyfieldname) != -1 && oRow[keyfieldname] != DBNull.Value)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Maps a grid position to a DataRow by counting only non-deleted rows, because the grid
        /// does not show deleted rows while dt.Rows still holds them. For example, with rows A, B
        /// (deleted) and C, index 1 returns C.
        /// </summary>
        public DataRow GetCurrentRow(int iGridCurrentIndex, DataTable dt)
        {
            // A negative index, as the grid reports when it has no current row, gives null.
            if (iGridCurrentIndex < 0)
                return null;

            if (dt == null || dt.Rows.Count <= 0)
                return null;

            int j = 0;
            foreach (DataRow oRow in dt.Rows)
            {

                // j counts only visible rows. It is compared before it is incremented, so index 0
                // matches the first non-deleted row.
                if (oRow.RowState != DataRowState.Deleted)
                {
                    if (j == iGridCurrentIndex)
                        return oRow;
                    j++;
                }
            }
            // An index past the number of visible rows gives null.
            return null;
        }

        /// <summary>
        /// Searches the whole owner document, not just configNode, for EventHandler elements whose
        /// eventName is FinishClicking, and the first match decides the result. That match's
        /// assembly is loaded, its type is created with a parameterless constructor, and the named
        /// public method is invoked with this object and a DetailEventArgs carrying both forms, the
        /// node and this handler.
        /// </summary>
        private bool OnFinishClicking(Form parentForm, Form detailForm, XmlNode configNode)
        {
            XmlNodeList nodeC = configNode.OwnerDocument.GetElementsByTagName("EventHandler");
            foreach (XmlNode node in nodeC)
            {
                if ((node.Attributes["eventName"] != null) && (node.Attributes["eventName"].Value == "FinishClicking"))
                {
                    try
                    {
                        string assemblyName = node.Attributes["assemblyName"].Value;
                        string typeName = node.Attributes["typeName"].Value;
                        string methodName = node.Attributes["methodName"].Value;

                        Assembly assembly = Assembly.Load(assemblyName);
                        Type managerType = assembly.GetType(typeName);
                        MethodInfo method = managerType.GetMethod(methodName);
                        object manager = Activator.CreateInstance(managerType);

                        DetailEventArgs detailEventArgs = new DetailEventArgs();
                        detailEventArgs.ParentForm = parentForm;
                        detailEventArgs.DetailForm = detailForm;
                        detailEventArgs.ConfigNode = configNode;
                        detailEventArgs.HandleEvent = this;

                        object Result;
                        Result = method.Invoke(manager, new object[] { this, detailEventArgs });
                        // Convert.ToBoolean(null) is false, so a handler returning void (Invoke
                        // yields null) blocks the finish.
                        return Convert.ToBoolean(Result);

                    }
                    catch (Exception)
                    {
                        // Any failure, such as a missing attribute, assembly, type or method, or
                        // an exception thrown by the handler, turns into false.
                        return false;
                    }

                }
            }
            // Without a configured FinishClicking handler the finish is allowed.
            return true;
        }

        /// <summary>
        /// Returns -1 when no grid is found, the same value the grid uses for no current row.
        /// </summary>
        private int GetDataGridCurrentRowIndex()
        {
            ExUltraGrid dataGrid = GetDataGrid();
            if (dataGrid == null)
                return -1;
            return dataGrid.CurrentRowIndex;
        }



        public void FinishClick(XmlElement el, Control src)
        {
            string FreeItemXMLControl = el.GetAttribute("FreeItemXMLControl");
            string FreeItemXMLType = el.GetAttribute("FreeItemXMLType");
            string outXML = "";
            string MainPrimaryKey = el.GetAttribute("MainPrimaryKey");
            string DetailPrimaryKey = el.GetAttribute("DetailPrimaryKey");
            // Count, Gene1, Object and Gene2 are used only in matrix mode. When Count is "1", each
            // written row's Object column receives the product of its Gene1 and Gene2 columns.
            string Count = el.GetAttribute("Count"); //合并数量
            string Gene1 = el.GetAttribute("Gene1");
            string Object = el.GetAttribute("Object");
            string Gene2 = el.GetAttribute("Gene2");
            string tmpValue = "";
            string setRowResult = "";
            // Holds the grid's current position captured after the save and before the grid is
            // refreshed, and is used later to restore the selection.
            int curGridRowIndex = 0;
            int i_thisRow = 0;
            string dispObj = "";
            string errDesc = "";
            string saveOutXML = "";
            // Comma-terminated list of physical row positions queued for deletion, for example
            // "3,7,".
            string emptyIndexs = "";

            ExUltraGrid dataGrid = null;
            DataRow objCurRow = null;
            DataRow objNewRow = null;
            XmlDocument xmlDocInfo = null;
            XmlNodeList itemNodeList = null;
            // Taken from each Item's Index attribute. A value below -1 means the Item has no
            // physical row, -1 means a new row, and 0 or more is the position of an existing row
            // in the table.
            int rowIndex = -1;

            Control freeItemXMLCtrl;

            // In matrix mode the free-item control's values arrive as XML whose Root/Item nodes
            // each describe one detail row.
            if(el.GetAttribute("保存方式")=="矩阵式录入")
            {
                freeItemXMLCtrl = null;

                //通过前台传过来的控件名取到控件
                freeItemXMLCtrl = FindControl(FreeItemXMLControl, srcForm);

                // An empty result leaves itemNodeList null. The matrix block later is then
                // skipped, and the code falls back to the single edit or insert path.
                outXML = HandleEventHelper.GetControlValues(freeItemXMLCtrl, FreeItemXMLType);
                if (outXML != "")
                {
                    xmlDocInfo = new XmlDocument();
                    xmlDocInfo.LoadXml(outXML);
                    itemNodeList = xmlDocInfo.SelectNodes("Root/Item");
                }
            }

            System.Type formType = InitFormClass.MainForm.GetType();
            string formName = formType.Name;
            dataGrid = GetDataGrid();//当前的DGrid（列表窗口为列表中的表格）

            //从Init类中取出DataGrid  
            DataSet tmpDS = (DataSet)dataGrid.DataSource;

            // This is the live table behind the grid. Rows added or changed here appear in the
            // grid, whereas dTable below is a detached copy.
            DataTable detailTable1 = tmpDS.Tables[ApplicationConstraints.DetailTableName];
            //序列号
            DataTable snDataTable = null;

            // SequeData other than "<Root />" carries serial-number data. The serial table is
            // created and added to the dataset on first use, so the matrix loop can add rows to
            // it.
            if ((src as CommandButton).SequeData != "<Root />")
            {
                if (!tmpDS.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                {
                    snDataTable = HandleEventHelper.CreateSerialNoTable();

                    tmpDS.Tables.Add(snDataTable);
                }
                else
                {
                    snDataTable = tmpDS.Tables[ApplicationConstraints.SerialNoTableName];
                }

            }

            XmlDocument tmpDoc = null;

            // These flags are read by reflection, so srcForm must expose HasChanged, HasMoved and
            // IsEdit as readable bool properties. Otherwise InvokeMember or the cast throws.
            bool bHasChange = (bool)srcForm.GetType().InvokeMember("HasChanged", BindingFlags.GetProperty, null, srcForm, null);
            bool bHasMove = (bool)srcForm.GetType().InvokeMember("HasMoved", BindingFlags.GetProperty, null, srcForm, null);
            bool bIsEdit = (bool)srcForm.GetType().InvokeMember("IsEdit", BindingFlags.GetProperty, null, srcForm, null);
            // Copying and then clearing gives an empty table with the detail schema. objNewRow is
            // never added to it and serves only as a scratch row holding the merged values.
            DataTable dTable = detailTable1.Copy();
            dTable.TableName = "Main";
            dTable.Rows.Clear();
            objNewRow = dTable.NewRow();

            // When editing or after moving through the grid, the grid's current row is the base
            // for the new values.
            if (bHasMove || bIsEdit)
            {
                if (dataGrid.CurrentRowIndex != -1)
                {
                    objCurRow = GetCurrentRow(dataGrid.CurrentRowIndex, detailTable1);

                    // With the grid's Tag set to "ItemChanged", the current row's values are not
                    // copied, so the scratch row starts blank and only the control values fill it.
                    if (dataGrid.Tag == null || dataGrid.Tag.ToString() != "ItemChanged")
                    {
                        objNewRow.ItemArray = objCurRow.ItemArray;
                    }

                    setRowResult = SetRowValue(objNewRow, dataGrid.DisplayLayout.Bands[0].Columns);
                    if (setRowResult == "-1")
                    {
                        // SetRowValue returning "-1" abandons the whole finish at this point.
                        return;
                    }

                }
                else
                {
                    // With no current row, an empty row is appended to the live table and used as
                    // the base.
                    objCurRow = detailTable1.NewRow();
                    detailTable1.Rows.Add(objCurRow);
                    objNewRow.ItemArray = objCurRow.ItemArray;
                    
                    setRowResult = SetRowValue(objNewRow, dataGrid.DisplayLayout.Bands[0].Columns);
                    if (setRowResult == "-1")
                    {
                        return;
                    }
                }
            }
            else
            {
                // When adding, the base is taken from the end of the table.
                bool flag = false;
                if (formName == "frmList")
                {
                    // An empty list has no last row: the entered values start from a blank row.
                    objCurRow = GetRowCount(detailTable1) > 0 ? detailTable1.Rows[GetRowCount(detailTable1) - 1] : detailTable1.NewRow();
                }
                else
                {
                    // On a non-list form, the row chosen by GetRowCount is the starting point. If
                    // the row that is finally picked holds any non-null value, the table's
                    // physical last row is used instead.
                    objCurRow = detailTable1.Rows[GetRowCount(detailTable1) - 1];
                    if (objCurRow.RowState == DataRowState.Deleted)
                    {
                        objCurRow = detailTable1.Rows[GetRowCount(detailTable1)];
                        if (objCurRow.RowState == DataRowState.Deleted)
                        {
                            objCurRow = detailTable1.Rows[detailTable1.Rows.Count - 1];
                        }
                    }
                    for (int j = 0; j < detailTable1.Columns.Count; j++)
                    {
                        if (!objCurRow.IsNull(j))
                        {
                            flag = true;
                            break;
                        }
                    }
                    if (flag==true)
                    {
                        objCurRow = detailTable1.Rows[detailTable1.Rows.Count-1];
                    }
                }

                // The base row's values are copied into the scratch row, then SetRowValue overlays
                // the control values on top.
                objNewRow.ItemArray = objCurRow.ItemArray;
                setRowResult = SetRowValue(objNewRow, dataGrid.DisplayLayout.Bands[0].Columns);

                if (setRowResult == "-1")
                {
                    return;
                }
            }

            // Every attribute of el is examined by value, not by name. Any attribute whose value
            // is 直接保存, 修改保存 or 保存到树 triggers a save, and several such attributes run in attribute
            // order.
            foreach (XmlAttribute xmlAttr in el.Attributes)
            {
                switch (xmlAttr.Value)
                {
                    case "直接保存":
                    case "修改保存":
                        if (xmlAttr.Value == "直接保存")
                        {
                            dispObj = "add";
                            // dispObj records "add" or "mod" here, and "save" for the tree case.
                            // The list-form reselection code further down reads it.
                            SaveToDatabase(el, detailTable1, objNewRow, ref saveOutXML, ref errDesc);
                        }
                        else
                        {
                            dispObj = "mod";
                            ModiToDatabase(el, detailTable1, objNewRow, ref saveOutXML, ref errDesc);
                        }
                        if (errDesc != "") //如果错误信息不为空，则返回和显示，允许用户继续编辑
                        {
                            RetailMessageBox.ShowWarning(errDesc + UFIDA_Retail_Components.RES_STR_INFO_0051);
                            return;
                        }

                        // The save's output XML has one child element per column, with the value
                        // in its Value attribute. Copying these into objNewRow makes the values
                        // returned by the save reach the row that is written back into the grid.
                        tmpDoc = new XmlDocument();
                        try
                        {
                            tmpDoc.LoadXml(saveOutXML.ToString());

                            foreach (XmlNode node in tmpDoc.DocumentElement.ChildNodes)
                            {
                                string xmlColumnName = node.Name;

                                // A child without a Value attribute, or a name that is not a
                                // column, throws and lands in the catch below.
                                string xmlColumnValue = node.Attributes["Value"].Value;

                                objNewRow[xmlColumnName] = xmlColumnValue;
                            }

                            tmpDoc = null;
                        }
                        catch (Exception)
                        {
                            // RejectChanges rolls back every uncommitted change in the whole
                            // detail table, not just this row, including a row appended earlier in
                            // this call.
                            detailTable1.RejectChanges();
                            RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0052);
                            return;
                        }

                        // After the success message, the button's AfterFinishClick receives the
                        // saved scratch row.
                        RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0053);
                        (src as CommandButton).AfterFinishClick(objNewRow);
                        break;

                    case "保存到树":
                        dispObj = "save";
                        string keyValue = "";
                        string textValue = "";
                        string outControl = "";
                        TreeNode parentNode = null;

                        // The tree variant always uses SaveToDatabase. On error it rolls back the
                        // table silently, without a message.
                        SaveToDatabase(el, detailTable1, objNewRow, ref saveOutXML, ref errDesc);
                        if (errDesc != "")
                        {
                            detailTable1.RejectChanges();
                            return;
                        }

                        try
                        {
                            tmpDoc = new XmlDocument();

                            keyValue = "";
                            textValue = "";
                            outControl = "";
                            tmpDoc.LoadXml(saveOutXML.ToString());

                            // The element carrying an IsPrimaryKey attribute supplies the key and,
                            // through its Control attribute, the column name. Every other element
                            // overwrites textValue, so the last one wins.
                            foreach (XmlNode node in tmpDoc.DocumentElement.ChildNodes)
                            {
                                XmlElement xmlElem = (XmlElement)node;

                                if (xmlElem.HasAttribute("IsPrimaryKey"))
                                {
                                    keyValue = xmlElem.GetAttribute("Value");
                                    outControl = node.Attributes["Control"].Value;
                                }
                                else
                                {
                                    textValue = xmlElem.GetAttribute("Value");
                                }
                            }

                            // The key goes into the base row objCurRow, not the scratch row. If no
                            // IsPrimaryKey element was present, outControl stays "" and the
                            // indexer throws into the catch below.
                            objCurRow[outControl] = keyValue;

                            // New nodes go under the selected tree node, or under the first root
                            // node when nothing is selected.
                            parentNode = InitFormClass.ExTree.SelectedNode;
                            if (parentNode == null)
                            {
                                parentNode = InitFormClass.ExTree.Nodes[0];
                            }
                            int found = 0;
                            // Only direct children are searched. A child whose Tag string equals
                            // the key is renamed; otherwise a new child tagged with the key is
                            // appended and the parent is expanded.
                            foreach (TreeNode treeNode in parentNode.Nodes)
                            {
                                if (treeNode.Tag.ToString() == keyValue)
                                {
                                    treeNode.Text = textValue;
                                    found = 1;
                                    break;
                                }
                            }
                            if (found == 0)
                            {
                                TreeNode newTreeNode = new TreeNode(textValue);
                                newTreeNode.Tag = keyValue;
                                newTreeNode.SelectedImageIndex = parentNode.SelectedImageIndex;
                                parentNode.Nodes.Add(newTreeNode);
                                parentNode.Expand();
                            }

                            tmpDoc = null;
                        }
                        catch (Exception ex)
                        {
                            detailTable1.RejectChanges();
                            RetailMessageBox.ShowError(ex.Message);
                            return;
                        }

                        RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0054);
                        break;
                }
            }

            // AcceptChanges on the copy drops rows in the Deleted state, so
            // oldDataTable.Rows.Count equals the number of rows the grid shows.
            DataTable oldDataTable = detailTable1.Copy();

            oldDataTable.AcceptChanges();
            //获取保存数据行在重置前的行数
            curGridRowIndex = GetDataGridCurrentRowIndex();

            // The matrix branch runs only in matrix mode and only when the control supplied Item
            // XML.
            if (el.GetAttribute("保存方式") == "矩阵式录入" && itemNodeList != null)
            {
                #region 矩阵式录入

                #region 矩阵式录入新增商品
                if (itemNodeList.Count > 0)
                {
                    for (int i = 0; i < itemNodeList.Count; i++)
                    {
                        XmlNode objNode = itemNodeList[i];

                        rowIndex = Tools.GetIntAttribute((XmlElement)objNode, "Index");

                        // Items not tied to a physical row queue their RowNumber for deletion. For
                        // example, Index -2 with RowNumber 5 appends "5,".
                        if (rowIndex < -1)
                        {
                            i_thisRow = Tools.GetIntAttribute((XmlElement)objNode, "RowNumber");
                            emptyIndexs = string.Format("{0}{1},", emptyIndexs, i_thisRow.ToString());//获取不对应物理行的行号
                        }
                        #region 矩阵式录入新增行数据操作
                        else
                        {
                            // Index -1 creates a new row that starts from the scratch values.
                            if (rowIndex < 0)
                            {
                                objCurRow = detailTable1.NewRow(); //添加新行
                                objCurRow.ItemArray = objNewRow.ItemArray;

                                //判断是否启用序列号管理
                                string detailPrimaryKeyProperty = string.Empty;
                                // Serial handling needs a non-empty DetailPrimaryKey property on
                                // the main form and an fchrSN value in SequeData. One new GUID
                                // becomes both the row's detail key and the serial row's detail
                                // id, which links the two rows. The serial row gets its own GUID
                                // as id and a null receipt id.
                                if (this.InitFormClass.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
                                    detailPrimaryKeyProperty = (string)InitFormClass.MainForm.GetType().InvokeMember("DetailPrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null);
                                if (!string.IsNullOrEmpty(detailPrimaryKeyProperty) && (src as CommandButton).SequeData != "<Root />")
                                {
                                    XmlDocument sqDoc = new XmlDocument();
                                    sqDoc.LoadXml((src as CommandButton).SequeData);
                                    if (sqDoc.SelectSingleNode("Root/fchrSN") != null)
                                    {
                                        Guid newDetailGuid = Guid.NewGuid();                                          
                                        string guid = newDetailGuid.ToString("D");
                                        DataRow snRow = snDataTable.NewRow();
                                        snRow[ApplicationConstraints.SNIDNAME] = Guid.NewGuid().ToString("D");
                                        snRow[ApplicationConstraints.SNRECEIPTIDNAME] = DBNull.Value;
                                        snRow[ApplicationConstraints.SNRECEIPTDETAILIDNAME] = guid;
                                        snRow[ApplicationConstraints.SETIALNONAME] = sqDoc.SelectSingleNode("Root/fchrSN").InnerText;
                                        objCurRow[detailPrimaryKeyProperty] = guid;
                                        snDataTable.Rows.Add(snRow);
                                        // The detail-key control, when found, is updated to show
                                        // the new GUID.
                                        IValueControl dPrimaryKey = FindControl(detailPrimaryKeyProperty) as IValueControl;
                                        if (dPrimaryKey != null)
                                        {
                                            dPrimaryKey.ControlValue = guid;
                                        }
                                    }
                                }

                                // The row is added only after its key is set, so the table sees a
                                // complete row.
                                detailTable1.Rows.Add(objCurRow);
                            }
                            else
                            {
                                // An existing row is addressed by physical position. If that row
                                // is deleted, DetailRowsindex is tried, then ListRows when that
                                // returns null.
                                objCurRow = detailTable1.Rows[rowIndex];
                                if (objCurRow.RowState == DataRowState.Deleted)
                                {
                                    objCurRow = DetailRowsindex(detailTable1, rowIndex);
                                }

                                if (objCurRow == null)
                                {
                                    objCurRow = ListRows(detailTable1);

                                }

                                // The detail key is saved before the whole-row overwrite on the
                                // next lines and restored afterwards. Otherwise the row would take
                                // the scratch row's key.
                                if (DetailPrimaryKey != "")
                                {
                                    tmpValue = Tools.GetStringColumnValue(objCurRow[DetailPrimaryKey]);//保存明细行主键
                                }

                                objCurRow.ItemArray = objNewRow.ItemArray;//重置数据行
                                if (tmpValue != "")
                                {
                                    objCurRow[DetailPrimaryKey] = tmpValue;
                                }
                            }

                            double iTempQty;
                            // Every other Item attribute is written into the column of the same
                            // name. Index is skipped because it is not a column.
                            foreach (XmlAttribute xmlAttr in objNode.Attributes)
                            {
                                if (xmlAttr.Name == "Index")
                                {
                                    continue;
                                }
                                
                                string newVal = xmlAttr.Value;
                                // Quantities are normalised through double, so "1.0000" becomes
                                // "1". A value of zero or less queues rowIndex for deletion; for a
                                // new row that is -1, which the sort below discards.
                                if (xmlAttr.Name == "flotQuantity" && Tools.IsNumeric(newVal))
                                {
                                    //如果数量是 "1.0000"之类的实数 , 则强制变换成跟界面列格式一致的格式
                                    iTempQty = double.Parse(newVal);
                                    newVal = iTempQty.ToString();//.0000 小数点后过多的零去掉
                                    if (Tools.GetDblColumnValue(newVal) <= 0)
                                    {
                                        emptyIndexs = string.Format("{0}{1},", emptyIndexs, rowIndex.ToString());
                                    }
                                }

                                objCurRow[xmlAttr.Name] = newVal;

                                // The product is recomputed after each attribute, so the final
                                // value uses the last Gene1 and Gene2 values written. For example,
                                // 3 times 2.5 stores "7.5".
                                if (Count == "1")
                                {
                                    iTempQty = Tools.GetDblColumnValue(objCurRow[Gene1]) * Tools.GetDblColumnValue(objCurRow[Gene2]);
                                    newVal = iTempQty.ToString();

                                    objCurRow[Object] = newVal;
                                }
                            }

                            // The grid is told about the change: a row insert for new rows, a
                            // modification for existing ones, located through the row's list
                            // index.
                            if (rowIndex < 0)
                            {
                                dataGrid.OnDataGridAfterRowInsert(dataGrid, new RowEventArgs(dataGrid.Rows.GetRowWithListIndex(detailTable1.Rows.IndexOf(objCurRow))));
                            }
                            else
                            {
                                dataGrid.OnDataGridModified(dataGrid, new RowEventArgs(dataGrid.Rows.GetRowWithListIndex(detailTable1.Rows.IndexOf(objCurRow))));
                            }
                        }
                        #endregion
                    }
                }
                #endregion

                #region 矩阵式录入删除数量为0的行操作
                //筛掉多余的行
                string strNew = "";
                int Index = 0;
                if (emptyIndexs != "")
                {
                    // The queue is sorted by repeated selection of the largest remaining value,
                    // giving descending order. For example, "2,7,-1," becomes "7,2,". Values below
                    // 0 and blanks never beat the starting "-1", so they are dropped.
                    string[] strArr = emptyIndexs.Split(',');
                    emptyIndexs = "";

                    //按行号从大到小排序
                    for (int i = 0; i < strArr.Length; i++)
                    {
                        Index = 0;
                        strNew = "-1";
                        for (int j = 0; j < strArr.Length; j++)
                        {
                            if (strArr[j] != "" && Tools.GetIntColumnValue(strArr[j]) > Tools.GetIntColumnValue(strNew))
                            {
                                strNew = strArr[j];
                                Index = j;
                            }
                        }
                        // A pass that finds no remaining value of 0 or more appends nothing.
                        if (Tools.GetIntColumnValue(strNew) >= 0)
                        {
                            emptyIndexs = string.Format("{0}{1},", emptyIndexs, strNew);
                            if (Index >= 0) strArr[Index] = "";
                            strNew = "";
                            Index = -1;
                        }
                    }

                    string[] strArray = emptyIndexs.Split(',');
                    foreach (string str in strArray)
                    {
                        // Rows are deleted from the highest position down, so an Added row that
                        // Delete removes outright cannot shift the positions still waiting to be
                        // deleted.
                        if (str != "" && Tools.GetIntColumnValue(str) >= 0)
                        {
                            objCurRow = detailTable1.Rows[Tools.GetIntColumnValue(str)];
                            if (objCurRow.RowState == DataRowState.Deleted)
                            {
                                objCurRow = DetailRowsindex(detailTable1, Tools.GetIntColumnValue(str));
                            }
                            if (objCurRow == null)
                            {
                                objCurRow = ListRows(detailTable1);
                            }
                            objCurRow.Delete();
                        }
                    }
                }
                #endregion

                #endregion
            }
            else if (bIsEdit)
            {
                // Outside matrix mode, an edit overwrites the row at the index captured after the
                // save with all the scratch values.
                objCurRow = DetailRowsindex(detailTable1, curGridRowIndex);
                objCurRow.ItemArray = objNewRow.ItemArray;
                dataGrid.OnDataGridModified(dataGrid, new RowEventArgs(dataGrid.Rows.GetRowWithListIndex(detailTable1.Rows.IndexOf(objCurRow))));


            }
            else
            {
                // Outside matrix mode, an add appends a new row carrying the scratch values.
                objCurRow = detailTable1.NewRow();
                objCurRow.ItemArray = objNewRow.ItemArray;
                detailTable1.Rows.Add(objCurRow);
                dataGrid.OnDataGridAfterRowInsert(dataGrid, new RowEventArgs(dataGrid.Rows.GetRowWithListIndex(detailTable1.Rows.IndexOf(objCurRow))));

            }

            // After the controls are cleared, the entry form is marked unchanged, not moved and
            // saved, while the main form is marked as having changes.
            ClearControlValue();

            srcForm.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, srcForm, new object[] { false });

            srcForm.GetType().InvokeMember("HasMoved", BindingFlags.SetProperty, null, srcForm, new object[] { false });

            srcForm.GetType().InvokeMember("HasSaved", BindingFlags.SetProperty, null, srcForm, new object[] { true });

            InitFormClass.MainForm.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, InitFormClass.MainForm, new object[] { true });

            //删除空行
            if (bIsEdit)
            {
                // DeleteEmptyRows receives false when editing and true when adding.
                DeleteEmptyRows(dataGrid, false);
            }
            else
            {
                DeleteEmptyRows(dataGrid, true);
            }

            //重新设置当前行
            if (formName == "frmList")
            {
                //重新通过Query取值
                frmList frmlist = this.InitFormClass.MainForm as frmList;
                // On a list form the query is rerun, and the grid is then taken from the list
                // grid's DBGrid. Its dataset falls back to InitFormClass.DGrid when that grid has
                // none.
                frmlist.ExecuteQuery();
                dataGrid = ((ExPageGrid)this.InitFormClass.ListGrid).DBGrid;


                //重新给DataGrid赋值
                tmpDS = (DataSet)dataGrid.DataSource;
                //如果从界面类取不到dataSource，则从Init类中取出DataGrid
                if (tmpDS == null)
                {
                    tmpDS = (DataSet)InitFormClass.DGrid.DataSource;
                }

                dTable = tmpDS.Tables[ApplicationConstraints.DetailTableName];
                // The snapshot is rebuilt from the refreshed table, so its row count matches the
                // refreshed grid.
                oldDataTable = dTable.Copy();
                oldDataTable.AcceptChanges();

                // With no captured row, the index defaults to the last row.
                if (curGridRowIndex < 0)
                {
                    curGridRowIndex = oldDataTable.Rows.Count - 1;//add new data then scroll to the lastrow
                }

                // An add selects the last row. A modification restores the captured index only
                // when it is above 0, so index 0 leaves the grid's current row as it is.
                if (dispObj == "add")
                {
                    dataGrid.UnSelect(dataGrid.CurrentRowIndex);
                    dataGrid.CurrentRowIndex = oldDataTable.Rows.Count - 1;
                    dataGrid.Select(dataGrid.CurrentRowIndex);
                }

                if (dispObj == "mod" && curGridRowIndex>0)
                {
                    dataGrid.CurrentRowIndex = curGridRowIndex;
                }

            }
            else
            {
                //重新给DataGrid赋值
                tmpDS = (DataSet)dataGrid.DataSource;
                //如果从界面类取不到dataSource，则从Init类中取出DataGrid
                if (tmpDS == null)
                {
                    tmpDS = (DataSet)InitFormClass.DGrid.DataSource;
                }

                dTable = tmpDS.Tables[ApplicationConstraints.DetailTableName];
                oldDataTable = dTable.Copy();
                oldDataTable.AcceptChanges();

                if (curGridRowIndex < 0)
                {
                    curGridRowIndex = oldDataTable.Rows.Count - 1;//add new data then scroll to the lastrow on userControl
                }

                // On other forms the selection is cleared first. An add then moves to the last row
                // when there are more than one, and an edit moves to the second-to-last row when
                // there are at least two.
                UnSelectGrid(dataGrid);

                if (bIsEdit == false)
                {
                    if (oldDataTable.Rows.Count > 1)
                    {
                        dataGrid.CurrentRowIndex = oldDataTable.Rows.Count - 1;
                    }
                }
                else
                {
                    if (oldDataTable.Rows.Count >= 2)
                    {
                        dataGrid.CurrentRowIndex = oldDataTable.Rows.Count - 2;
                    }
                }

                dataGrid.Select(dataGrid.CurrentRowIndex);

            }


            if (bIsEdit)
            {
                //防止找不到行, 到数据集底部
                if (oldDataTable.Rows.Count <= curGridRowIndex)
                {
                    // The index is clamped to the last row. For example, 5 rows and index 7 give
                    // 4.
                    curGridRowIndex = oldDataTable.Rows.Count - 1;
                }
                // Only when the grid has a current row is the selection moved and the detail
                // controls refilled from the snapshot row.
                if (dataGrid.CurrentRowIndex >= 0)
                {
                    dataGrid.UnSelect(dataGrid.CurrentRowIndex);
                    dataGrid.CurrentRowIndex = curGridRowIndex;
                    dataGrid.Select(dataGrid.CurrentRowIndex);
                    FillDetailControl(oldDataTable, dataGrid.DisplayLayout.Bands[0].Columns, curGridRowIndex);
                }
            }
            else
            {
                // After an add, the last row is selected only when the current index is above 0.
                if (dataGrid.CurrentRowIndex > 0)
                {
                    dataGrid.UnSelect(dataGrid.CurrentRowIndex);
                    dataGrid.CurrentRowIndex = oldDataTable.Rows.Count - 1;
                    dataGrid.Select(dataGrid.CurrentRowIndex);
                }
            }

        }

        private void UnSelectGrid(ExUltraGrid dataGrid)
        {
            dataGrid.UnSelectAll();
        }

        //由UI界面模式为list 时来调用、修改保存
        private void ModiToDatabase(XmlElement srcElement, DataTable dt, DataRow dr, ref string OutXML, ref string ErrDesc)
        {

            // Builds a one-row dataset whose table is named Main and whose TemplateID property
            // comes from DataSourceLink, then hands it to Data.Save. The output XML and the error
            // text come back through the ref parameters.
            string strTemplateID = Tools.GetStringAttribute(srcElement, "DataSourceLink");
            DataSet singleTableDs = new DataSet();
            singleTableDs.ExtendedProperties.Add("TemplateID", strTemplateID);

            DataTable singleTable = dt.Copy();
            singleTable.TableName = "Main";


            //如果首列为空，则从表中取出它，重新赋值
            if (dr.ItemArray[0].ToString() == "")
            {
                // When the row's first column is empty, it is filled from the first table row
                // whose second column matches. dr is the caller's scratch row, so the caller keeps
                // this value. The lookup must run before the rows are cleared.
                for (int i = 0; i < singleTable.Rows.Count; i++)
                {
                    if (singleTable.Rows[i].ItemArray[1].ToString() == dr.ItemArray[1].ToString())
                    {
                        dr[0] = singleTable.Rows[i].ItemArray[0].ToString();
                        break;
                    }
                }
            }


            singleTable.Rows.Clear();//清空当前列表

            DataRow newSingleRow = singleTable.NewRow();
            // Only the single row dr is sent, in a copy that keeps the table's schema.
            newSingleRow.ItemArray = dr.ItemArray;
            singleTable.Rows.Add(newSingleRow);

            singleTableDs.Tables.Add(singleTable);

            Data objData = new Data();
            objData.Save("<Data/>", singleTableDs, ref OutXML, ref ErrDesc);
            //clear
            singleTableDs = null; singleTable = null;
            objData = null;

        }

        //由UI界面模式为modulName 时来调用、直接保存
        private void SaveToDatabase(XmlElement srcElement, DataTable dt, DataRow dr, ref string OutXML, ref string ErrDesc)
        {

            // Same one-row save as ModiToDatabase, but without filling in the first column.
            string strTemplateID = Tools.GetStringAttribute(srcElement, "DataSourceLink");

            DataSet singleTableDs = new DataSet();
            singleTableDs.ExtendedProperties.Add("TemplateID", strTemplateID);

            // Copy keeps the schema. Clearing the rows afterwards leaves dr as the only row passed
            // to Data.Save.
            DataTable singleTable = dt.Copy();
            singleTable.TableName = "Main";

            singleTable.Rows.Clear();//清空当前列表

            DataRow singleRow = singleTable.NewRow();
            singleRow.ItemArray = dr.ItemArray;
            singleTable.Rows.Add(singleRow);

            singleTableDs.Tables.Add(singleTable);

            Data objData = new Data();
            objData.Save("<Data/>", singleTableDs, ref OutXML, ref ErrDesc);
            //clear
            singleTableDs = null; singleTable = null;
            objData = null;

        }

        #endregion
    }
}

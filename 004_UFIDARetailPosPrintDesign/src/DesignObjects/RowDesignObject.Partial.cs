/*
 * Provides a row control for a print-template designer that hosts child design objects (text,
 * line, image, barcode, QR code) in a flow panel, sizes itself to its tallest child and paints a
 * border with its 1-based position in the parent. Edits go to the backing RowLayoutElement first.
 * That element's ChildInserted event drives DataBind, which rebuilds the child controls, and its
 * Removed event detaches this row from its section. Drag-and-drop either copies a new element in,
 * where text may pass through a column-picker dialog, or moves an existing child or row, with
 * isDraggingRow showing a drop line during a row drag. Selection state in isSelected is set on
 * panel Enter, cleared on Leave and read by the border painter.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using UFIDA.Retail.PosPrint.Design.Components;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    partial class RowDesignObject
    {
        public event EventHandler PostionChanged;
        public event EventHandler Selected;
        private IDesignObject selectedObject = null;
        public IDesignObject SelectedObject
        {
            get { return selectedObject; }
            set { selectedObject = value; }
        }

        /// <summary>
        /// True only while DataBind rebuilds the child controls, so that each child's Resize during
        /// rebuilding does not run SetHeight; DataBind runs SetHeight once after clearing it.
        /// </summary>
        private bool isDataBinding = false;
        /// <summary>
        /// Set by DragOver when a row element is dragged over this row and cleared on drop or drag
        /// leave; OnPaint draws a line along the top edge while it is set.
        /// </summary>
        private bool isDraggingRow = false;
        /// <summary>
        /// Backing model for this row, assigned through the LayoutElement setter; painting,
        /// AddChild and both drag handlers dereference it, so it must be set before the control is
        /// shown or receives drops.
        /// </summary>
        internal RowLayoutElement rowLayoutElement;

        /// <summary>
        /// Setting focus to the panel raises panelContent_Enter, which runs FireSelected and raises
        /// the Selected event.
        /// </summary>
        public void Select()
        {
            this.IsSelected = true;
            this.panelContent.Select();
        }

        private void panelContent_Paint(object sender, PaintEventArgs e)
        {
            Pen pen;
            if (IsSelected)
            {
                pen = new Pen(new SolidBrush(ApplicationConstants.SelectedRowBorderColor), 2);
            }
            else
            {
                pen = new Pen(new SolidBrush(ApplicationConstants.RowBorderColor), 2);
            }

            // The polygon cuts the top-left corner diagonally: with the designer's left padding of
            // 30, 30/4 is 7 in integer division, so the outline starts at (0,7) and ends at (7,0).
            e.Graphics.DrawPolygon(pen, new Point[] { 
                    new Point(0, panelContent.Padding.Left/4),
                    new Point(0, panelContent.Height),
                    new Point(panelContent.Width,panelContent.Height),
                    new Point(panelContent.Width,0),
                    new Point(panelContent.Padding.Left/4,0),
                }
            );

            // The row number is this element's 0-based index among its parent's children plus one,
            // so the third row shows 3; the element must already have a parent.
            int num = this.rowLayoutElement.Parent.Children.IndexOf(this.rowLayoutElement) + 1;
            float width = e.Graphics.MeasureString(num.ToString(), this.Font).Width;
            float height = e.Graphics.MeasureString(num.ToString(), this.Font).Height;
            // The number is centred in the left padding gutter and vertically in the panel: a
            // string 8 pixels wide in a 30-pixel gutter is drawn at x = (30 - 8) / 2 = 11.
            e.Graphics.DrawString(num.ToString(), this.Font, new SolidBrush(this.ForeColor), (panelContent.Padding.Left - width) / 2, (panelContent.Height - height) / 2);
        }

        /// <summary>
        /// Hooked to each child control's Resize by DataBind; it is skipped while rebinding so the
        /// height is computed once at the end.
        /// </summary>
        private void designObject_Resize(object sender, EventArgs e)
        {
            if (!isDataBinding)
            {
                SetHeight();
            }

        }

        /// <summary>
        /// Row height is the tallest child (never below MinRowLayoutElementHeight) plus the panel's
        /// and this control's vertical padding; with the designer paddings of 3 on each side, a
        /// tallest child of 20 gives 20 + 3 + 3 + 3 + 3 = 32.
        /// </summary>
        private void SetHeight()
        {
            int controlHeight = ApplicationConstants.MinRowLayoutElementHeight;
            // Every child of panelContent must be a UserControl, because the foreach casts each
            // control to that type.
            foreach (UserControl item in this.panelContent.Controls)
            {
                controlHeight = Math.Max(controlHeight, item.Height);

            }
            this.Height = controlHeight + panelContent.Padding.Top + panelContent.Padding.Bottom + this.Padding.Top + this.Padding.Bottom;

            this.Refresh();
        }

        private void panelContent_SizeChanged(object sender, EventArgs e)
        {
            this.Height = panelContent.Height + this.Padding.Top + this.Padding.Bottom;
        }

        /// <summary>
        /// The delete and move menu handlers pass this row to DesignObjectHelper, which performs
        /// the removal or reordering.
        /// </summary>
        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.Remove(this);
        }

        private void moveTopToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveFirst(this);
        }

        private void moveUpToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MovePrevious(this);
        }

        private void moveDownToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveNext(this);
        }

        private void moveBottomToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveLast(this);
        }

        public ILayoutElement LayoutElement
        {
            get
            {
                return rowLayoutElement;
            }
            set
            {
                // A value that is not a RowLayoutElement becomes null here, and the next line then
                // throws NullReferenceException.
                this.rowLayoutElement = value as RowLayoutElement;
                // Unsubscribing before subscribing keeps one handler per event even when the same
                // element is assigned twice.
                this.rowLayoutElement.Removed -= new EventHandler(rowLayoutElement_Removed);
                this.rowLayoutElement.Removed += new EventHandler(rowLayoutElement_Removed);

                this.rowLayoutElement.ChildInserted -= new ChildInsertedEventHandler(rowLayoutElement_ChildInserted);
                this.rowLayoutElement.ChildInserted += new ChildInsertedEventHandler(rowLayoutElement_ChildInserted);

            }
        }


        /// <summary>
        /// A new child in the model is shown by rebuilding all child controls, and then the control
        /// bound to the inserted element is focused.
        /// </summary>
        void rowLayoutElement_ChildInserted(object sender, ChildInsertedEventArgs e)
        {
            this.DataBind();
            this.Select(e.Child);
        }
        void rowLayoutElement_Removed(object sender, EventArgs e)
        {
            (ParentObject as SectionDesignObject).Remove(this);


        }

        /// <summary>
        /// SuspendLayout and ResumeLayout wrap the rebuild so the flow panel lays out once instead
        /// of after every added control.
        /// </summary>
        public void DataBind()
        {
            SuspendLayout();

            isDataBinding = true;

            DesignObjectHelper.DataBind(this.panelContent, this, false);

            foreach (Control item in this.panelContent.Controls)
            {
                // Removing the handler before adding it means a control that survives the rebind
                // is hooked only once, so one resize does not run SetHeight twice.
                item.Resize -= new EventHandler(designObject_Resize);
                item.Resize += new EventHandler(designObject_Resize);
            }
            // The flag is cleared before SetHeight so the final height is computed here and later
            // child resizes are handled again.
            isDataBinding = false;

            SetHeight();
            this.Refresh();
            ResumeLayout();
        }

        public void FirePostionChanged()
        {
            if (PostionChanged != null)
            {
                PostionChanged(this, new EventArgs());
            }
        }

        private IDesignObject parentObject;
        public IDesignObject ParentObject
        {
            get
            {
                return parentObject;
            }
            set
            {
                parentObject = value;
            }
        }

        private bool isSelected;

        /// <summary>
        /// Sets the field directly, raises Selected and repaints so the border switches to the
        /// selected color.
        /// </summary>
        private void FireSelected()
        {
            isSelected = true;
            if (Selected != null)
            {
                Selected(this, new EventArgs());
            }

            Refresh();

        }

        private void addLineToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddLine();
        }

        private void addTextToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddText();
        }

        private void addImageToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddImage();
        }

        private void addBarCodeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddBarCode();
        }

        private void addQRCodeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            AddQRCode();
        }

        /// <summary>
        /// Each Add method creates an empty element of one kind and hands it to
        /// DesignObjectHelper.AddLayoutElement with false; AddTextCondition calls the same helper
        /// with true for text bound to a column.
        /// </summary>
        private void AddText()
        {
            TextLayoutElement textElement = new TextLayoutElement();
            DesignObjectHelper.AddLayoutElement(textElement, this, false);
        }

        private void AddLine()
        {
            LineLayoutElement lineElement = new LineLayoutElement();
            DesignObjectHelper.AddLayoutElement(lineElement, this, false);
        }

        private void AddImage()
        {
            ImageLayoutElement imageElement = new ImageLayoutElement();
            DesignObjectHelper.AddLayoutElement(imageElement, this, false);
        }

        private void AddBarCode()
        {
            BarCodeLayoutElement barCodeElement = new BarCodeLayoutElement();
            DesignObjectHelper.AddLayoutElement(barCodeElement, this, false);
        }

        private void AddQRCode()
        {
            QRCodeLayoutElement qrCodeElement = new QRCodeLayoutElement();
            DesignObjectHelper.AddLayoutElement(qrCodeElement, this, false);
        }

        /// <summary>
        /// Line, image, barcode and QR code elements always go straight into the model; only other
        /// types with isConfigDataSource true go through AddTextCondition. The exact type
        /// comparison means a subclass of those four types is not forced to false.
        /// </summary>
        public void AddChild(ILayoutElement newLayoutElement, bool isConfigDataSource)
        {
            if (newLayoutElement.GetType() == typeof(LineLayoutElement))
            {
                isConfigDataSource = false;
            }

            if (newLayoutElement.GetType() == typeof(ImageLayoutElement))
            {
                isConfigDataSource = false;
            }
            if (newLayoutElement.GetType() == typeof(BarCodeLayoutElement))
            {
                isConfigDataSource = false;
            }
            if (newLayoutElement.GetType() == typeof(QRCodeLayoutElement))
            {
                isConfigDataSource = false;
            }

            if (isConfigDataSource)
            {
                AddTextCondition(newLayoutElement);
            }
            else
            {
                // Adding to the model raises ChildInserted, whose handler rebinds the controls and
                // selects the new child.
                this.rowLayoutElement.AddChild(newLayoutElement);
            }
        }

        private void Select(ILayoutElement newLayoutElement)
        {

            // Every child control must implement IChildDesignObject, since the as-cast result is
            // dereferenced; the loop stops at the first control bound to the given element.
            foreach (UserControl control in this.panelContent.Controls)
            {
                IChildDesignObject childDesignObject = control as IChildDesignObject;
                if (childDesignObject.LayoutElement.Equals(newLayoutElement))
                {
                    control.Select();
                    control.Select();
                    break;
                }
            }
        }

        private void showPropertyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject designObject = this;

            // The property form is a single shared instance; it is given this row and shown, owned
            // by this control, only when it is not already visible, so repeated clicks reuse one
            // window.
            PropertyDesingObjectForm form = PropertyDesingObjectForm.GetInstance();
            form.SetDesignObject(designObject);
            if (!form.Visible)
            {
                form.Show(this);
            }

            this.Refresh();

        }

        private void DesignObject_MouseMove(object sender, MouseEventArgs e)
        {
            DesignObjectHelper.OnMouseMove(this, e);
        }

        /// <summary>
        /// DesignObjectHelper handles the press first, and then the row takes focus and becomes
        /// selected.
        /// </summary>
        private void DesignObject_MouseDown(object sender, MouseEventArgs e)
        {
            DesignObjectHelper.OnMouseDown(this, e);

            Select();
        }

        private void DesignObject_MouseUp(object sender, MouseEventArgs e)
        {
            DesignObjectHelper.OnMouseUp();
        }

        /// <summary>
        /// Removing a child can lower the tallest child height, so the row height is recomputed.
        /// </summary>
        private void panelContent_ControlRemoved(object sender, ControlEventArgs e)
        {
            SetHeight();
        }

        /// <summary>
        /// When a drag allows both Copy and Move, the Copy branch wins. Copy adds a new element,
        /// with text taking the data-source path (true) that may open the column dialog. Move
        /// relocates an existing child element or reorders rows.
        /// </summary>
        private void designObject_DragDrop(object sender, DragEventArgs e)
        {
            if ((e.AllowedEffect & DragDropEffects.Copy) == DragDropEffects.Copy)
            {
                ILayoutElement newLayoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
                if (newLayoutElement is TextLayoutElement)
                {
                    AddChild(newLayoutElement, true);
                }
                else
                {
                    AddChild(newLayoutElement, false);
                }
                return;
            }

            if ((e.AllowedEffect & DragDropEffects.Move) == DragDropEffects.Move)
            {
                ILayoutElement layoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
                if (layoutElement is LineLayoutElement ||
                    layoutElement is ImageLayoutElement ||
                    layoutElement is TextLayoutElement ||
                    layoutElement is BarCodeLayoutElement ||
                    layoutElement is QRCodeLayoutElement)
                {
                    // The element is detached from its current parent before being added here, so
                    // it does not end up in two rows.
                    layoutElement.Remove();
                    AddChild(layoutElement, false);
                }
                else if (layoutElement is RowLayoutElement)
                {
                    // Dropping a row onto itself changes nothing.
                    if (rowLayoutElement.Equals(layoutElement))
                    {
                        return;
                    }

                    // MoveBefore moves the dragged row in the model, and ChildAdded is raised only
                    // when it reports that a move happened.
                    bool moveBefore = this.rowLayoutElement.MoveBefore(layoutElement as RowLayoutElement);
                    if (moveBefore)
                    {
                        this.FireChildAdded(layoutElement);
                    }
                }

                // The drop line is cleared after any move drop, whether or not anything moved.
                isDraggingRow = false;
                Refresh();
            }
        }

        private void FireChildAdded(ILayoutElement layoutElement)
        {
            if (ChildAdded != null)
            {
                ChildAddedEventArgs e = new ChildAddedEventArgs(layoutElement);
                ChildAdded(this, e);
            }
        }

        public event ChildAddedEventHandler ChildAdded;

        /// <summary>
        /// An effect is set only for accepted drags. Copy is accepted only for the five child
        /// element types, so a row cannot be copy-dropped. Move is accepted for any element other
        /// than this row, and row drags also turn on the drop line. Move is considered only when
        /// Copy is not allowed, matching the order in DragDrop.
        /// </summary>
        private void designObject_DragOver(object sender, DragEventArgs e)
        {
            if ((e.AllowedEffect & DragDropEffects.Copy) == DragDropEffects.Copy)
            {
                ILayoutElement newLayoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
                if (newLayoutElement is TextLayoutElement ||
                    newLayoutElement is ImageLayoutElement ||
                    newLayoutElement is LineLayoutElement ||
                    newLayoutElement is BarCodeLayoutElement ||
                    newLayoutElement is QRCodeLayoutElement)
                {

                    e.Effect = DragDropEffects.Copy;
                    return;
                }

            }
            else if ((e.AllowedEffect & DragDropEffects.Move) == DragDropEffects.Move)
            {
                ILayoutElement layoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);

                if (layoutElement == null)
                {
                    return;
                }

                if (rowLayoutElement.Equals(layoutElement))
                {
                    return;
                }

                e.Effect = DragDropEffects.Move;

                if (layoutElement is RowLayoutElement)
                {
                    isDraggingRow = true;
                    this.Refresh();
                }
            }



        }

        /// <summary>
        /// While a row is dragged over this one, a 2-pixel blue line across the top edge marks
        /// where the dragged row will be placed.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (isDraggingRow)
            {
                e.Graphics.DrawLine(new Pen(Color.Blue, 2), 0, 0, Width, 0);
            }
        }

        /// <summary>
        /// Routes a text element into the row. A template field, a row outside a section, or a
        /// section without both a data source and a table is added directly. Otherwise a dialog
        /// lists the table's columns: Cancel adds nothing, no ticked columns adds the element as it
        /// is, and each ticked column adds its own text element bound to that column.
        /// </summary>
        private void AddTextCondition(ILayoutElement newLayoutElement)
        {
            bool isReportField = CheckIsReportField(newLayoutElement);
            if (isReportField)//是模版字段
            {
                this.rowLayoutElement.AddChild(newLayoutElement);
                DataBind();
                return;
            }
            
            IDesignObject dOject = this;
            ILayoutElement currElement = dOject.LayoutElement;
            SectionLayoutElement section = currElement.Parent as SectionLayoutElement;

            if (section == null)//没有明细表
            {
                this.rowLayoutElement.AddChild(newLayoutElement);
                DataBind();
                return;
            }

            // The column dialog appears only when the section names both a data source and a
            // table.
            if (section.DataSourceName != "" && section.TableName != "")
            {
                AddDesignObjectForm form = new AddDesignObjectForm();
                AddTextObjectCondition addTextObjectCondition = new AddTextObjectCondition();
                addTextObjectCondition.SetDataSourceName(section.DataSourceName);
                addTextObjectCondition.SetDataSourceTableName(section.TableName);
                form.Size = new Size(311, 486);
                form.Text = UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0022;
                addTextObjectCondition.Dock = DockStyle.Fill;
                form.Controls.Add(addTextObjectCondition);

                addTextObjectCondition.SetCancelButton();
                // Cancelling discards the element, and the row is left unchanged.
                if (form.ShowDialog(this) == DialogResult.Cancel)
                {
                    return;
                }
                // The picker is found again through its control name; if no match is found,
                // nothing is added.
                Control conrol = form.Controls["AddTextObjectCondition"];
                if (conrol != null && conrol is AddTextObjectCondition)
                {
                    AddTextObjectCondition childForm = conrol as AddTextObjectCondition;
                    List<CheckBox> checkedCheckeBoxList = childForm.CheckedCheckeBoxList;

                    if (checkedCheckeBoxList.Count == 0)
                    {
                        this.rowLayoutElement.AddChild(newLayoutElement);
                        DataBind();
                        return;
                    }
                    else
                    {
                        IReportDataSource dataSource = childForm.DataSource;
                        IReportDataSourceTable table = childForm.Table;

                        TextLayoutElement newTextLayoutElement = newLayoutElement as TextLayoutElement;

                        if (newTextLayoutElement != null)
                        {
                            foreach (CheckBox checkBox in checkedCheckeBoxList)
                            {
                                // The value is the bracketed column path, e.g. source Sales, table
                                // Detail and column Qty give "[Sales.Detail.Qty]".
                                string colname = string.Format("[{0}.{1}.{2}]",
                                    dataSource.Name,
                                    table.Name,
                                    (checkBox.Tag as IReportDataSourceColumn).Name);

                                newTextLayoutElement.Text = colname;
                                newTextLayoutElement.Value = colname;

                                // The element gets its column text before being added. Then a
                                // fresh TextLayoutElement is created for the next ticked column,
                                // so three ticked columns give three separate text elements.
                                DesignObjectHelper.AddLayoutElement(newTextLayoutElement, this, true);
                                DataBind();

                                newLayoutElement = new TextLayoutElement();
                                newTextLayoutElement = newLayoutElement as TextLayoutElement;
                                Refresh();
                            }
                        }

                    }

                }




            }
            else
            {
                this.rowLayoutElement.AddChild(newLayoutElement);
                DataBind();
            }


        }

        /// <summary>
        /// Returns true only for a text element whose Value equals some current template field's
        /// Value after trimming and ignoring case, e.g. " total " matches "TOTAL"; non-text
        /// elements and null values never match.
        /// </summary>
        private bool CheckIsReportField(ILayoutElement newLayoutElement)
        {
            TextLayoutElement newTextLayoutElement = newLayoutElement as TextLayoutElement;
            if (newTextLayoutElement != null)
            {
                TemplateDocument document = TemplateManager.Instance.CurrentTemplateDocument;
                List<ReportField> fields = document.Fields;

                foreach (ReportField field in fields)
                {
                    if (newTextLayoutElement.Value != null && field.Value != null)
                    {
                        if (newTextLayoutElement.Value.Trim().ToUpper() == field.Value.Trim().ToUpper())
                        {
                            return true;
                        }
                    }
                }

            }
            return false;
        }

        private void panelContent_Enter(object sender, EventArgs e)
        {
            FireSelected();
        }

        private void panelContent_Leave(object sender, EventArgs e)
        {
            UnSelect();
        }

        /// <summary>
        /// Unlike FireSelected, clearing selection raises no event; it only repaints the border in
        /// the unselected color.
        /// </summary>
        public void UnSelect()
        {
            IsSelected = false;
            Refresh();
        }

        public bool IsSelected
        {
            get
            {
                return isSelected;
            }
            set
            {
                isSelected = value;
            }
        }

        internal void Remove(Control designObject)
        {
            // Removing the control raises panelContent's ControlRemoved event, which recomputes
            // the row height.
            this.panelContent.Controls.Remove(designObject);
        }
        /// <summary>
        /// 获取行控件左边可设置区域
        /// </summary>
        /// <returns></returns>
        public int GetRowDesignLeftPadding()
        {
            Padding rowMarginPadding = this.panelContent.Padding;
            // With the designer values, the panel's left padding 30 plus this control's 10 gives
            // 40.
            return rowMarginPadding.Left + this.Padding.Left;
        }
        /// <summary>
        /// 获取行控件右边可设置区域
        /// </summary>
        /// <returns></returns>
        public int GetRowDesignRightPadding()
        {
            Padding rowMarginPadding = this.panelContent.Padding;
            // With the designer values, this is 3 + 3 = 6.
            return rowMarginPadding.Right + this.Padding.Right;
        }

        /// <summary>
        /// Starts from the row's inner width and subtracts the width of every other child, e.g. an
        /// inner width of 244 with other children of 100 and 50 leaves 94; the result goes negative
        /// when the other children already exceed the row.
        /// </summary>
        public int GetMaxWidth(IDesignObject designObject)
        {
            int width = GetRowWidth();
            foreach (Control ctrl in panelContent.Controls)
            {
                if (!ctrl.Equals(designObject))
                {
                    width -= ctrl.Width;
                }
            }
            return width;
        }

        public int GetRowWidth()
        {
            // At the designer size this is 277 - 30 - 3 = 244.
            return this.panelContent.Width - this.panelContent.Padding.Left - this.panelContent.Padding.Right;
        }

        public int GetRowChildControlsWidth()
        {
            int width = 0;
            // rowPanel refers to the same panel as panelContent, so this sums each child's width
            // plus its own left and right padding.
            foreach (Control ctrl in this.rowPanel.Controls)
            {
                width += ctrl.Width + ctrl.Padding.Left + ctrl.Padding.Right;
            }

            return width;
        }

        private void designObject_DragLeave(object sender, EventArgs e)
        {
            isDraggingRow = false;
            Refresh();
        }

        /// <summary>
        /// When the control loads, each text child's Name and Value pair is registered with the
        /// shared ForumaParserTextHelper instance.
        /// </summary>
        private void RowDesignObject_Load(object sender, EventArgs e)
        {
            SetTextDesignObjectForumaValue();
        }

        private void SetTextDesignObjectForumaValue()
        {
            foreach (Control c in panelContent.Controls)
            {
                if (c is TextDesignObject)
                {
                    TextDesignObject tdo = c as TextDesignObject;
                    IDesignObject idesgin = tdo;
                    TextLayoutElement tle = idesgin.LayoutElement as TextLayoutElement;
                    ForumaParserTextHelper.GetInstance().SetNameValue(tle.Name, tle.Value);
                }
            }
        }
        /// <summary>
        /// Replaces the designer's menu captions with resource strings; it must run after
        /// InitializeComponent, which creates these items.
        /// </summary>
        private void ApplyUIText()
        {
            addToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_addToolStripMenuItem_Text;
            addTextToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_addTextToolStripMenuItem_Text;
            addImageToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_addImageToolStripMenuItem_Text;
            addLineToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_addLineToolStripMenuItem_Text;
            addBarCodeToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_addBarCodeToolStripMenuItem_Text;
            moveTopToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_moveTopToolStripMenuItem_Text;
            moveUpToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_moveUpToolStripMenuItem_Text;
            moveDownToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_moveDownToolStripMenuItem_Text;
            moveBottomToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_moveBottomToolStripMenuItem_Text;
            deleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_deleteToolStripMenuItem_Text;
            showPropertyToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_RowDesignObject_showPropertyToolStripMenuItem_Text;
        }
    }
}

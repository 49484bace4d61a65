/*
 * A WinForms control on the print template design surface that shows one text layout element and
 * lets the user edit it. The element comes in through FromLayoutElement or the LayoutElement
 * setter. DataBind then sizes the control to the element's rendered image and copies its font and
 * colour, and OnPaint draws that image with a selection border on each repaint. Inline editing,
 * font, alignment, formula and format commands write back into the same element object. Ordering,
 * deletion, dragging and mouse handling are passed to DesignObjectHelper, and focus Enter/Leave
 * drives the selection state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Common.ValueParse;

namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    //这里注销掉对ISizableDesignObject的继承是为了不启动Resize,
    //如果用户要是Resize，可以先分离，再重新组合
    public partial class TextDesignObject : UserControl, IChildDesignObject
    {
        /// <summary>
        /// While this is true, SetToolTip shows nothing, so no tooltip appears during a resize.
        /// </summary>
        public bool IsResizingControl { get; set; }

        //template Text
        TextLayoutElement textLayoutElement;

        /// <summary>
        /// Holds the image fetched by the last DrawContent call; it is fetched again on every
        /// paint.
        /// </summary>
        Image contentImage;

        /// <summary>
        /// Stops BeginEdit from opening a second editor while an edit is in progress; EndEdit
        /// clears it.
        /// </summary>
        bool isEditing;

        /// <summary>
        /// The inline editor built by BeginEdit and docked over the whole control; EndEdit hides it
        /// rather than removing it.
        /// </summary>
        TextBox editTextBox;

        public bool IsMovingControl { get; set; }

        #region ISizableDesignObject 成员
        /// <summary>
        /// Raised only through FirePostionChanged.
        /// </summary>
        public event EventHandler PostionChanged;
        #endregion

        #region IDesignObject 成员

        IDesignObject selectedObject;
        public IDesignObject SelectedObject
        {
            get { return selectedObject; }
            set { selectedObject = value; }
        }

        bool isSelected;
        public bool IsSelected
        {
            get { return isSelected; }
            set { isSelected = value; }
        }

        /// <summary>
        /// Raised by FireSelected when the control gains focus.
        /// </summary>
        public event EventHandler Selected;

        /// <summary>
        /// Passed to DrawBorder so the border can show that something is being dragged over this
        /// control.
        /// </summary>
        bool isDraggingOver;

        public bool IsDraggingOver
        {
            get { return isDraggingOver; }
            set { isDraggingOver = value; }
        }

        #endregion

        /// <summary>
        /// Localized captions replace the designer's captions, and the font menu item stays visible
        /// only when PrintMode is SplitPrint.
        /// </summary>
        public TextDesignObject()
        {
            InitializeComponent();

            ApplyUIText();

            if (PosPrintConfig.Instance.PrintMode != PrintMode.SplitPrint)
            {
                fontToolStripMenuItem.Visible = false;
            }
        }

        /// <summary>
        /// Must run after InitializeComponent, because the menu items it relabels are created
        /// there.
        /// </summary>
        private void ApplyUIText()
        {
            moveFirstToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_moveFirstToolStripMenuItem_Text;
            movePreviousToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_movePreviousToolStripMenuItem_Text;
            moveNextToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_moveNextToolStripMenuItem_Text;
            moveLastToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_moveLastToolStripMenuItem_Text;
            deleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_deleteToolStripMenuItem_Text;
            fontToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_fontToolStripMenuItem_Text;
            对齐方式ToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_对齐方式ToolStripMenuItem_Text;
            PositionLeftToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_PositionLeftToolStripMenuItem_Text;
            PositionMiddleToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_PositionMiddleToolStripMenuItem_Text;
            PositionRightToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_PositionRightToolStripMenuItem_Text;
            DefineForumaToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_DefineForumaToolStripMenuItem_Text;
            SetFormatToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_SetFormatToolStripMenuItem_Text;
            showPropertyToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_TextDesignObject_showPropertyToolStripMenuItem_Text;
        }

        #region IDesignObject 成员

        /// <summary>
        /// Expects a TextLayoutElement, since the cast gives null for any other type. Unlike the
        /// LayoutElement setter, it does not attach a Removed handler.
        /// </summary>
        public void FromLayoutElement(ILayoutElement layoutElement)
        {
            textLayoutElement = layoutElement as TextLayoutElement;

            DataBind();
        }

        /// <summary>
        /// The control takes the exact size of the rendered element, so an image of 120 by 20
        /// pixels gives a control of 120 by 20. Refresh repaints at once instead of waiting for the
        /// message queue.
        /// </summary>
        public void DataBind()
        {
            Image image = textLayoutElement.GetImage();
            Width = image.Width;
            Height = image.Height;

            ForeColor = textLayoutElement.ForeColor;
            Font = textLayoutElement.Font;

            Refresh();
        }
       
        /// <summary>
        /// The content is drawn first, so the border is painted on top of it.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            DrawContent(e.Graphics);
            DesignObjectHelper.DrawBorder(e.Graphics, this, IsSelected, IsDraggingOver);
        }

        /// <summary>
        /// The image is fetched from the element on each paint, so changes to the element appear
        /// without rebinding. The whole source image is scaled into DisplayRectangle, so it
        /// stretches if the control size differs from the image size.
        /// </summary>
        private void DrawContent(System.Drawing.Graphics graphics)
        {
            contentImage = textLayoutElement.GetImage();
            graphics.DrawImage(contentImage, DisplayRectangle, 0,0,contentImage.Width,contentImage.Height, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// Returns the same element instance that the control edits, so changes made here are
        /// already in the template.
        /// </summary>
        public ILayoutElement ToLayoutElement()
        {
            return textLayoutElement;
        }

        #endregion

        /// <summary>
        /// Font and colour are applied only when the dialog closes with OK. The Apply button is
        /// handled separately in fontDialog_Apply.
        /// </summary>
        private void fontToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (DialogResult.OK == fontDialog.ShowDialog())
            {
                ApplyFontAndColor();
            }
        }
        /// <summary>
        /// 在字体设置后设置Element的字体和颜色。
        /// </summary>
        private void ApplyFontAndColor()
        {
            // DataBind is needed afterwards because a new font can change the image size, and
            // therefore the control size.
            textLayoutElement.Font = fontDialog.Font;
            textLayoutElement.ForeColor = fontDialog.Color;

            DataBind();
        }

        /// <summary>
        /// The designer sets ShowApply, so Apply commits the current choice while the dialog stays
        /// open.
        /// </summary>
        private void fontDialog_Apply(object sender, EventArgs e)
        {
            ApplyFontAndColor();
        }

        /// <summary>
        /// The four ordering commands and delete each pass this control to DesignObjectHelper,
        /// which does the reordering or removal.
        /// </summary>
        private void moveFirstToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveFirst(this);
        }

        private void movePreviousToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MovePrevious(this);
        }

        private void moveNextToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveNext(this);
        }

        private void moveLastToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveLast(this);
        }

        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.Remove(this);
        }

        #region IChildDesignObject 成员

        /// <summary>
        /// Implemented explicitly so that callers going through the interface get Control.Select.
        /// Taking focus raises Enter, which in turn calls FireSelected.
        /// </summary>
        void IChildDesignObject.Select()
        {
            base.Select();
        }

        public ILayoutElement LayoutElement
        {
            get
            {
                return textLayoutElement;
            }
            set
            {
                textLayoutElement = value as TextLayoutElement;
                // The old handler is removed before the new one is added, so assigning the same
                // element twice leaves one handler and not two.
                textLayoutElement.Removed -= new EventHandler(textLayoutElement_Removed);
                textLayoutElement.Removed += new EventHandler(textLayoutElement_Removed);
            }
        }

        /// <summary>
        /// Takes the parent to be a RowDesignObject and asks it to remove this control when the
        /// element reports its removal.
        /// </summary>
        void textLayoutElement_Removed(object sender, EventArgs e)
        {
            (ParentObject as RowDesignObject).Remove(this);
          
            
            
        }

        /// <summary>
        /// Adds a second Removed handler alongside the one attached by the setter. Each call adds
        /// another subscription, so each call should be matched by UnregisterEvents.
        /// </summary>
        public void RegisterEvents()
        {
            LayoutElement.Removed += new EventHandler(LayoutElement_Removed);
        }

        public void UnregisterEvents()
        {
            LayoutElement.Removed -= new EventHandler(LayoutElement_Removed);
        }

        public void LayoutElement_Removed(object sender, EventArgs e)
        {
            // Parent is null when the control is not yet placed, or has already been taken out of
            // its container.
            if (Parent != null)
                Parent.Controls.Remove(this);
        }
        public void FirePostionChanged()
        {
            if (PostionChanged != null)
                PostionChanged(this, new EventArgs());
        }
        #endregion

        #region IChildDesignObject 成员


        IDesignObject parentObject;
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

        #endregion

        private void TextDesignObject_Click(object sender, EventArgs e)
        {
        }
        private void FireSelected()
        {
            // The flag is set before the event is raised, so handlers already see IsSelected as
            // true; Invalidate then redraws the border.
            IsSelected = true;

            if (Selected != null)
            {
                Selected(this, new EventArgs());
            }

            Invalidate();
        }
        private void showPropertyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject childDesignObject = this;
            DesignObjectHelper.ShowProperty(childDesignObject);
            
            // Refresh redraws the content from the element, so edits made in the property view
            // show at once.
            Refresh();
        }
        #region 编辑文本
        private void TextDesignObject_DoubleClick(object sender, EventArgs e)
        {
            BeginEdit();
        }

        private void editTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            //如果在单行状态下输入回车则退出编辑模式。
            TextBox tb = sender as TextBox;

            // Shift+Enter is let through as a newline in the multiline box. Enter alone or F2
            // commits, and Handled keeps that Enter from being inserted as text.
            if ((e.KeyCode == Keys.Return && !e.Shift)
                || e.KeyCode == Keys.F2)
            {
                e.Handled = true;
                EndEdit(tb);
            }
        }

        private void BeginEdit()
        {
            if (isEditing)
                return;//如果已经处理编辑状态则不重复编辑。

            #region 避免当前界面上还有编辑文本框时重复创建多次
            //避免当前界面上还有编辑文本框时重复创建多次
            if (editTextBox != null)
                editTextBox = null;
            #endregion

            // The editor is docked Fill inside this control, so it covers the rendered text while
            // editing.
            editTextBox = new TextBox();

            editTextBox.Text = textLayoutElement.Text;

            //多行状态
            editTextBox.Multiline = true;

            editTextBox.Dock = DockStyle.Fill;
            editTextBox.KeyDown += new KeyEventHandler(editTextBox_KeyDown);
            editTextBox.KeyPress += new KeyPressEventHandler(editTextBox_KeyPress);
            editTextBox.KeyUp += new KeyEventHandler(editTextBox_KeyUp);
            editTextBox.Leave += new EventHandler(editTextBox_Leave);

            Controls.Add(editTextBox);
            // Selecting all the text before focusing means typing replaces the old text.
            editTextBox.SelectAll();
            editTextBox.Focus();

            isEditing = true;
        }

        /// <summary>
        /// Swallows keystrokes that arrive after EndEdit has hidden the box, such as the KeyPress
        /// of the Enter that ended the edit.
        /// </summary>
        void editTextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (editTextBox.Visible==false)
            { 
                e.Handled = true; 
            }
        }

        void editTextBox_KeyUp(object sender, KeyEventArgs e)
        {
             if (editTextBox.Visible==false)
            { 
                e.Handled = true; 
            }
        }

        /// <summary>
        /// Focus moving elsewhere also commits, so clicking away keeps the typed text.
        /// </summary>
        void editTextBox_Leave(object sender, EventArgs e)
        {
            EndEdit(sender as TextBox);
        }

        private void EndEdit(TextBox editTextBox)
        {
            // When Value equals Text, the element holds literal text and both are updated. For
            // example, with Value "abc" and Text "abc", typing "xyz" sets both to "xyz". When
            // Value differs, for example Value "abc" and Text "def", only Text changes and Value
            // is kept.
            if (textLayoutElement.Value == textLayoutElement.Text)
            {
                //  判断是否为模板定义的直接赋值 例：Value = "这是一段文本"
                //  若是则修改文本 Text 和 Value属性 Value是数据绑定时赋值的字段（数据绑定跳过）
                textLayoutElement.Text = editTextBox.Text;
                textLayoutElement.Value = editTextBox.Text;
            }
            else
            {
                textLayoutElement.Text = editTextBox.Text;
            }

            isEditing = false;
            editTextBox.Visible = false;

            Invalidate();
        }

        private void TextDesignObject_KeyDown(object sender, KeyEventArgs e)
        {
            // The two checks are independent: Enter or F2 starts an edit, and Delete removes the
            // control.
            if (e.KeyCode == Keys.Return || e.KeyCode == Keys.F2)
            {
                BeginEdit();
            }
            if (e.KeyCode == Keys.Delete)
            {
                DesignObjectHelper.Remove(this);//删除文本型控件
            }
        }

        /// <summary>
        /// Focus is the selection signal: gaining it selects this control and losing it unselects
        /// it.
        /// </summary>
        private void TextDesignObject_Enter(object sender, EventArgs e)
        {
            FireSelected();
        }

        private void TextDesignObject_Leave(object sender, EventArgs e)
        {
            UnSelected();
        }

        private void UnSelected()
        {
            IsSelected = false;
            // Refresh is used rather than Invalidate so the border disappears at once.
            Refresh();
        }

        private void TextDesignObject_MouseHover(object sender, EventArgs e)
        {
            SetToolTip();
        }



        /// <summary>
        /// All drag and mouse handling is passed to DesignObjectHelper with this control or the
        /// sender.
        /// </summary>
        private void DesignObject_DragDrop(object sender, DragEventArgs e)
        {
            DesignObjectHelper.OnDragDrop(e, this);
        }

        private void DesignObject_DragOver(object sender, DragEventArgs e)
        {
            DesignObjectHelper.OnDragOver(e, this);
        }

        private void DesignObject_MouseMove(object sender, MouseEventArgs e)
        {
            DesignObjectHelper.OnMouseMove(sender, e);
        }

        private void DesignObject_MouseDown(object sender, MouseEventArgs e)
        {
            DesignObjectHelper.OnMouseDown(sender, e);
        }

        private void DesignObject_MouseUp(object sender, MouseEventArgs e)
        {
            DesignObjectHelper.OnMouseUp();
        }

        private void DesignObject_DragLeave(object sender, EventArgs e)
        {
            DesignObjectHelper.OnDragLeave(this, e);
        }
        #endregion

        #region 定义公式
        private void DefineForumaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // The template document is read from the AppDomain data slot "TemplateDocument", and
            // the form opens on the element's current Value.
            TemplateDocument td = AppDomain.CurrentDomain.GetData("TemplateDocument") as TemplateDocument;
            EditForumaForm form = new EditForumaForm();
            form.TemplateDocument = td;
            IDesignObject childDesign = this;
            TextLayoutElement tle = childDesign.LayoutElement as TextLayoutElement;
            //非修改公式
            form.TextBoxText = tle.Value;
            form.isShowDefineForuma = false;
            form.TextLayoutName = tle.Name;
            form.IsEditFromText = true;
            // The element's name is registered with its current Value only when no entry exists
            // yet, so a value already stored there is not overwritten.
            if (ForumaParserTextHelper.GetInstance().GetValue(tle.Name) == null)
            {
                ForumaParserTextHelper.GetInstance().SetNameValue(tle.Name, tle.Value);
            }
            
            form.ShowDialog(this);
            // On OK, both Value and Text take the form's text. When a field was chosen, the
            // name-to-value entry is updated to that text as well.
            if (form.DialogResult == DialogResult.OK)
            {
                ReportField rf = form.Field;
                tle.Value = form.TextBoxText;
                tle.Text = form.TextBoxText;
                if (rf != null)
                {
                    tle.Value = form.TextBoxText;
                    ForumaParserTextHelper.GetInstance().SetNameValue(tle.Name, form.TextBoxText); 
                }
                Invalidate();
            }
        }
        #endregion

        #region 文本靠左或靠右
        /// <summary>
        /// Each alignment command sets Align and then calls DataBind, because the rendered image
        /// and the control size depend on the alignment.
        /// </summary>
        private void PositionLeftToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject childDesign = this;
            TextLayoutElement tle = childDesign.LayoutElement as TextLayoutElement;
            tle.Align = UFIDA.Retail.PosPrint.Common.TextAlign.Left;
            childDesign.DataBind();
        }

        private void PositionMiddleToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject childDesign = this;
            TextLayoutElement tle = childDesign.LayoutElement as TextLayoutElement;
            tle.Align = UFIDA.Retail.PosPrint.Common.TextAlign.Center;
            childDesign.DataBind();
        }

        private void PositionRightToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject childDesign = this;
            TextLayoutElement tle = childDesign.LayoutElement as TextLayoutElement;
            tle.Align = UFIDA.Retail.PosPrint.Common.TextAlign.Right;
            childDesign.DataBind();
        }
        #endregion

        #region 文本格式化
        private void SetFormatToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // The form receives the element itself, so any format it sets lands directly on the
            // template element.
            SetFormatStringForm setFormatForm = new SetFormatStringForm();
            setFormatForm.TextLayoutElement = this.textLayoutElement;
            setFormatForm.ShowDialog(this);
        }
        #endregion

        private void TextDesignObject_MouseLeave(object sender, EventArgs e)
        {
            // Hides the tooltip shown by SetToolTip when the pointer leaves the control.
            toolTip.Hide(this);
        }

        private void SetToolTip()
        {
            if (IsResizingControl) return; //阻止resize的时候显示

            // Shows the element's Value rather than its Text, just below the control at y =
            // Height, for 1000 milliseconds.
            toolTip.Show(textLayoutElement.Value, this, 0, Height, 1000);
        }
    }
}

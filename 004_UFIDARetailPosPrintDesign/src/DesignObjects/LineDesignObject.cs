/*
 * Shows one line layout element as a WinForms control on the print-design surface. It paints the
 * element's image, draws a border that reflects selection and drag-over state, and tracks
 * selection through focus Enter and Leave. Context-menu commands, the Delete key, and mouse and
 * drag events are all passed to DesignObjectHelper. LayoutElement must be assigned before
 * painting, DataBind or RegisterEvents, because those read the element directly. When the element
 * raises Removed, the control leaves its parent's Controls and its RowDesignObject parent.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common.Layout;
using System.Drawing;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common;


namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    public partial class LineDesignObject : UserControl, IChildDesignObject
    {
        #region Events

        public event EventHandler PostionChanged;
        public event EventHandler Selected;

        #endregion

        #region Properties

        private IDesignObject selectedObject;
        public IDesignObject SelectedObject
        {
            get { return this.selectedObject; }
            set { this.selectedObject = value; }
        }

        /// <summary>
        /// Set by FireSelected and cleared by UnSelected; OnPaint reads it for the border.
        /// </summary>
        private bool isSelected;
        public bool IsSelected
        {
            get { return this.isSelected; }
            set { this.isSelected = value; }
        }

        private bool isDraggingOver;
        public bool IsDraggingOver
        {
            get { return this.isDraggingOver; }
            set { this.isDraggingOver = value; }
        }

        #endregion

        #region Constructor

        /// <summary>
        /// ApplyUIText runs after InitializeComponent so the resource strings overwrite the menu
        /// texts set by the designer code.
        /// </summary>
        public LineDesignObject()
        {
            InitializeComponent();
            ApplyUIText();
        }

        #endregion

        #region Register events

        /// <summary>
        /// This subscription is separate from the one the LayoutElement setter adds. Once both are
        /// registered, a single Removed event runs both handlers.
        /// </summary>
        public void RegisterEvents()
        {
            this.LayoutElement.Removed += new EventHandler(LayoutElement_Removed);
        }

        public void UnregisterEvents()
        {
            this.LayoutElement.Removed -= new EventHandler(LayoutElement_Removed);
        }

        /// <summary>
        /// The null check covers a control that was never added to a parent or has already been
        /// removed.
        /// </summary>
        public void LayoutElement_Removed(object sender, EventArgs e)
        {
            if (this.Parent != null)
            {
                this.Parent.Controls.Remove(this);
            }
        }

        #endregion

        #region Render

        /// <summary>
        /// The content is drawn before the border, so the border always appears on top of the
        /// image.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            DrawContent(e.Graphics);
            DesignObjectHelper.DrawBorder(e.Graphics, this, IsSelected, IsDraggingOver);
        }

        private void DrawContent(Graphics graphics)
        {
            // The image is drawn at the top-left padding offset. With Padding.Left = 2 and
            // Padding.Top = 3, its corner lands at (2, 3).
            Image image = this.lineLayoutElement.GetImage();
            graphics.DrawImage(image, this.Padding.Left, this.Padding.Top);
        }

        #endregion

        #region Context menu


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

        private void moveLastLToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.MoveLast(this);
        }

        private void deleteToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.Remove(this);
        }

        #endregion

        #region IDesignObject Members

        public ILayoutElement LayoutElement
        {
            get
            {
                return lineLayoutElement;
            }
            set
            {
                // The value must be a LineLayoutElement. Any other type yields null here, and the
                // next line then throws.
                this.lineLayoutElement = value as LineLayoutElement;
                // Removing the handler before adding it keeps at most one subscription, even if
                // the setter runs twice with the same element. Delegates compare equal by target
                // and method.
                this.lineLayoutElement.Removed -= new EventHandler(lineLayoutElement_Removed);
                this.lineLayoutElement.Removed += new EventHandler(lineLayoutElement_Removed);
            }
        }

        private void lineLayoutElement_Removed(object sender, EventArgs e)
        {
            this.Remove();
        }

        /// <summary>
        /// The parent must be a RowDesignObject. Any other parent makes the cast yield null.
        /// </summary>
        private void Remove()
        {
            (this.ParentObject as RowDesignObject).Remove(this);
        }

        /// <summary>
        /// Sizes the control to the element's width and height, then repaints it immediately rather
        /// than waiting for an invalidate.
        /// </summary>
        public void DataBind()
        {
            this.Width = this.lineLayoutElement.Width;
            this.Height = this.lineLayoutElement.Height;
            this.Refresh();
        }

        /// <summary>
        /// The handler is checked for null because raising an event with no subscribers would
        /// throw.
        /// </summary>
        public void FirePostionChanged()
        {
            if (PostionChanged != null)
            {
                PostionChanged(this, new EventArgs());
            }
        }


        private LineLayoutElement lineLayoutElement;

        #endregion


       

        #region IChildDesignObject Members

        private IDesignObject parentObject;
        public IDesignObject ParentObject
        {
            get { return this.parentObject; }
            set { this.parentObject = value; }
        }

        #endregion

        #region Click event

        /// <summary>
        /// Select gives the control focus, which raises Enter and therefore FireSelected. A click
        /// on a control that already has focus does not raise Enter again.
        /// </summary>
        private void LineDesignObject_Click(object sender, EventArgs e)
        {
            this.Select();
        }

        #endregion

        #region Selection event

        /// <summary>
        /// IsSelected is set before Selected is raised, so handlers already see the new state.
        /// Invalidate then redraws the border.
        /// </summary>
        private void FireSelected()
        {
            this.IsSelected = true;
            if (Selected != null)
            {
                Selected(this, new EventArgs());
            }
            this.Invalidate();
        }

        #endregion

        #region Show property

        private void showPropertyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // The local variable passes the control as IDesignObject to ShowProperty. After that
            // call returns, Refresh repaints the control so it shows the element's current state.
            IDesignObject designObject = this;
            DesignObjectHelper.ShowProperty(designObject);
            this.Refresh();
        }

        #endregion

        #region Form event

        /// <summary>
        /// The Delete key does the same thing as the context menu's delete item.
        /// </summary>
        private void LineDesignObject_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {
                DesignObjectHelper.Remove(this);
            }
        }

        private void DesignObject_DragDrop(object sender, DragEventArgs e)
        {
            DesignObjectHelper.OnDragDrop(e, this);
        }

        private void DesignObject_DragOver(object sender, DragEventArgs e)
        {
            DesignObjectHelper.OnDragOver(e, this);
        }

        /// <summary>
        /// The sender is passed on, not this, so the helper acts on whichever control raised the
        /// event.
        /// </summary>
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

        #region Results language conversion

        /// <summary>
        /// Replaces the literal menu texts from the designer code with resource strings, so the
        /// menu follows the resource language.
        /// </summary>
        private void ApplyUIText()
        {
            this.moveFirstToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_LineDesignObject_moveFirstToolStripMenuItem_Text;
            this.movePreviousToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_LineDesignObject_movePreviousToolStripMenuItem_Text;
            this.moveNextToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_LineDesignObject_moveNextToolStripMenuItem_Text;
            this.moveLastLToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_LineDesignObject_moveLastLToolStripMenuItem_Text;
            this.deleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_LineDesignObject_deleteToolStripMenuItem_Text;
            this.showPropertyToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_LineDesignObject_showPropertyToolStripMenuItem_Text;
        }

        #endregion


        private void LineDesignObject_Enter(object sender, EventArgs e)
        {
            FireSelected();
        }

        private void LineDesignObject_Leave(object sender, EventArgs e)
        {
            UnSelected();
        }

        /// <summary>
        /// Mirrors FireSelected, but no event is raised when the control loses selection.
        /// </summary>
        private void UnSelected()
        {
            this.IsSelected = false;
            this.Invalidate();
        }

        #region IChildDesignObject Members


        /// <summary>
        /// The explicit interface implementation forwards to Control.Select. This moves focus,
        /// which triggers the same Enter path as a click.
        /// </summary>
        void IChildDesignObject.Select()
        {
            this.Select();
        }

        #endregion
    }
}

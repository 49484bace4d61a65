/*
 * Design-surface control that shows one barcode layout element as an image and lets the user
 * select, reorder, delete, drag and edit it. The element is attached through LayoutElement, whose
 * setter subscribes to its Removed event; DataBind pulls the rendered image and resizes the
 * control to it, and OnPaint redraws it with a selection border. Selection follows focus: Click
 * and IChildDesignObject.Select give focus, Enter raises Selected and Leave clears it. Reordering,
 * deletion, dragging and the property dialog go through DesignObjectHelper, and the formula menu
 * edits the element's Value through EditForumaForm.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    public partial class BarCodeDesignObject : UserControl, IChildDesignObject
    {
        private ControlEdges resizingFixedEdges;
        private bool isResizingControl;
        private bool isMoveControl;

        /// <summary>
        /// Raised by FirePostionChanged; the factory's handler rebinds the parent object.
        /// </summary>
        public event EventHandler PostionChanged;
        /// <summary>
        /// Raised by FireSelected; the factory's handler records this object as SelectedObject on
        /// every ancestor.
        /// </summary>
        public event EventHandler Selected;
        private IDesignObject selectedObject;
        public IDesignObject SelectedObject
        {
            get { return selectedObject; }
            set
            {
                selectedObject = value;
            }
        }
        /// <summary>
        /// Passed to DesignObjectHelper.DrawBorder in OnPaint to choose how the border is drawn.
        /// </summary>
        private bool isDraggingOver;
        public bool IsDraggingOver
        {
            get
            {
                return isDraggingOver;
            }
            set
            {
                isDraggingOver = value;
            }
        }
        /// <summary>
        /// Set by FireSelected and cleared by UnSelected; both invalidate so the border follows the
        /// flag.
        /// </summary>
        private bool isSelected;
        public bool IsSelected
        {
            get { return isSelected; }
            set { isSelected = value; }
        }

        public BarCodeDesignObject()
        {
            InitializeComponent();
            ApplyUIText();
        }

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

        /// <summary>
        /// RegisterEvents and UnregisterEvents should be paired against the same LayoutElement,
        /// since the handler is removed from whichever element is current at that time.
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
        /// Detaches this control from whatever container control holds it, separately from the
        /// parent design object.
        /// </summary>
        public void LayoutElement_Removed(object sender, EventArgs e)
        {
            if (this.Parent != null)
            {
                this.Parent.Controls.Remove(this);
            }
        }

        private BarCodeLayoutElement barcodeLayoutElement;
        public ILayoutElement LayoutElement
        {
            get
            {
                return barcodeLayoutElement;
            }
            // The value is cast with as, so the subscription below needs a BarCodeLayoutElement.
            // Removing the handler before adding it keeps a single subscription when the same
            // element is assigned more than once.
            set
            {
                barcodeLayoutElement = value as BarCodeLayoutElement;
                barcodeLayoutElement.Removed -= new EventHandler(BarCodeLayoutElement_Removed);
                barcodeLayoutElement.Removed += new EventHandler(BarCodeLayoutElement_Removed);
            }
        }

        private void BarCodeLayoutElement_Removed(object sender, EventArgs e)
        {
            Remove();
        }

        /// <summary>
        /// Expects ParentObject to be a RowDesignObject and lets that row drop this child.
        /// </summary>
        private void Remove()
        {
            (ParentObject as RowDesignObject).Remove(this);
        }

        /// <summary>
        /// Uses the element's rendered image as the background and sizes the control to match, e.g.
        /// a 200×60 image gives a 200×60 control; Refresh repaints at once.
        /// </summary>
        public void DataBind()
        {
            Image image = barcodeLayoutElement.GetImage();
            this.BackgroundImage = image;
            this.Width = image.Width;
            this.Height = image.Height;
            this.Refresh();
        }

        /// <summary>
        /// Order matters: the base call paints the background, then the image is drawn, then the
        /// border last so it sits over the image.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            DrawContent(e.Graphics);
            DesignObjectHelper.DrawBorder(e.Graphics, this, IsSelected, IsDraggingOver);
        }

        private void DrawContent(Graphics graphics)
        {
            // Fetches the image again on every paint and places it at the control's padding
            // offset.
            Image image = barcodeLayoutElement.GetImage();
            graphics.DrawImage(image, this.Padding.Left, this.Padding.Top);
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

        private void pictureBoxImage_Click(object sender, EventArgs e)
        {
            FireSelected();
        }

        /// <summary>
        /// The flag is set before raising Selected so handlers see the object already selected;
        /// Invalidate then queues the border repaint.
        /// </summary>
        private void FireSelected()
        {
            IsSelected = true;
            if (Selected != null)
            {
                Selected(this, new EventArgs());
            }
            this.Invalidate();
        }

        /// <summary>
        /// Refresh repaints immediately so changes made in the property dialog show once it closes.
        /// </summary>
        private void showPropertyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DesignObjectHelper.ShowProperty(this);
            this.Refresh();
        }

        /// <summary>
        /// Reads the current template from the AppDomain data slot named TemplateDocument, opens
        /// the formula editor on the barcode's Value and name, and writes the edited text back only
        /// when the dialog returns OK.
        /// </summary>
        private void DefineForumaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var document = AppDomain.CurrentDomain.GetData("TemplateDocument") as TemplateDocument;
            EditForumaForm editForumaForm = new EditForumaForm();
            editForumaForm.TemplateDocument = document;
            IDesignObject designObject = this;
            BarCodeLayoutElement barCodeLayoutElement = designObject.LayoutElement as BarCodeLayoutElement;
            editForumaForm.TextBoxText = barCodeLayoutElement.Value;
            editForumaForm.isShowDefineForuma = false;
            editForumaForm.TextLayoutName = barCodeLayoutElement.Name;
            editForumaForm.IsEditFromText = true;
            // Seeds the shared parser helper with the current value under the element name the
            // first time; an existing entry is left as is.
            if (ForumaParserTextHelper.GetInstance().GetValue(barCodeLayoutElement.Name) == null)
            {
                ForumaParserTextHelper.GetInstance().SetNameValue(barCodeLayoutElement.Name, barCodeLayoutElement.Value);
            }
            editForumaForm.ShowDialog(this);
            if (editForumaForm.DialogResult == DialogResult.OK)
            {
                ReportField field = editForumaForm.Field;
                // Value and Text both take the edited text; the helper entry is updated only when
                // the dialog also returned a field.
                barCodeLayoutElement.Value = editForumaForm.TextBoxText;
                barCodeLayoutElement.Text = editForumaForm.TextBoxText;
                if (field != null)
                {
                    barCodeLayoutElement.Value = editForumaForm.TextBoxText;
                    ForumaParserTextHelper.GetInstance().SetNameValue(barCodeLayoutElement.Name, editForumaForm.TextBoxText);
                }
                this.Invalidate();
            }
        }

        /// <summary>
        /// The Delete key removes the control the same way the Delete menu item does.
        /// </summary>
        private void BarCodeDesignObject_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {
                DesignObjectHelper.Remove(this);
            }
        }

        /// <summary>
        /// The drag and mouse handlers below pass events straight to DesignObjectHelper, which
        /// holds the move and drop logic.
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

        /// <summary>
        /// Clicking gives focus, which raises Enter and thus FireSelected; selection is not set
        /// directly here.
        /// </summary>
        private void BarCodeDesignObject_Click(object sender, EventArgs e)
        {
            this.Select();
        }

        private void BarCodeDesignObject_Enter(object sender, EventArgs e)
        {
            this.FireSelected();
        }

        /// <summary>
        /// Losing focus clears selection, so the selected look follows the focused object.
        /// </summary>
        private void BarCodeDesignObject_Leave(object sender, EventArgs e)
        {
            this.UnSelected();
        }

        private void UnSelected()
        {
            IsSelected = false;
            this.Invalidate();
        }

        /// <summary>
        /// Explicit interface member that forwards to Control.Select, so selecting through the
        /// interface also takes the focus path through Enter.
        /// </summary>
        void IChildDesignObject.Select()
        {
            this.Select();
        }

        #region Multilanguage
        /// <summary>
        /// Replaces the designer's menu texts with resource strings; the items exist only after
        /// InitializeComponent.
        /// </summary>
        private void ApplyUIText()
        {
            moveFirstToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_moveFirstToolStripMenuItem_Text;
            movePreviousToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_movePreviousToolStripMenuItem_Text;
            moveNextToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_moveNextToolStripMenuItem_Text;
            moveLastLToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_moveLastLToolStripMenuItem_Text;
            deleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_deleteToolStripMenuItem_Text;
            DefineForumaToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_DefineForumaToolStripMenuItem_Text;
            showPropertyToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_BarCodeDesignObject_showPropertyToolStripMenuItem_Text;
        }
        #endregion
    }
}

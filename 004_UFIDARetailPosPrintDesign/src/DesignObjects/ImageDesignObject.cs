/*
 * Shows one image layout element as a selectable, draggable box on the print design surface. The
 * control sizes itself to the element's image and paints that image with a selection border.
 * Context-menu items, the Delete key, drag and mouse events all go to DesignObjectHelper with this
 * control as the target. Selection follows keyboard focus: a click focuses the control, Enter
 * marks it selected and Leave clears the mark. When the element raises Removed, the control takes
 * itself off its row or parent.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    public partial class ImageDesignObject : UserControl, IChildDesignObject
    {
        #region 事件

        public event EventHandler PostionChanged;
        public event EventHandler Selected;

        #endregion

        #region 公共属性

        public IDesignObject SelectedObject { get; set; }

        public bool IsDraggingOver { get; set; }

        public bool IsSelected { get; set; }

        #endregion

        #region 构造方法

        public ImageDesignObject()
        {
            InitializeComponent();
            ApplyUIText();
        }

        #endregion

        #region 初始化

        /// <summary>
        /// Runs after InitializeComponent, since the menu items exist only from then on; it
        /// overwrites the texts the designer set with resource strings.
        /// </summary>
        private void ApplyUIText()
        {
            this.moveFirstToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_ImageDesignObject_moveFirstToolStripMenuItem_Text;
            this.movePreviousToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_ImageDesignObject_movePreviousToolStripMenuItem_Text;
            this.moveNextToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_ImageDesignObject_moveNextToolStripMenuItem_Text;
            this.moveLastLToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_ImageDesignObject_moveLastLToolStripMenuItem_Text;
            this.deleteToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_ImageDesignObject_deleteToolStripMenuItem_Text;
            this.showPropertyToolStripMenuItem.Text = UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_ImageDesignObject_showPropertyToolStripMenuItem_Text;
        }

        #endregion

        #region 菜单事件处理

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

        #region 接口IDesignObject实现

        /// <summary>
        /// LayoutElement must be set first, because this subscribes on it and a null element would
        /// throw here.
        /// </summary>
        public void RegisterEvents()
        {
            LayoutElement.Removed += LayoutElement_Removed;
        }

        public void UnregisterEvents()
        {
            LayoutElement.Removed -= LayoutElement_Removed;
        }

        /// <summary>
        /// This handler and imageLayoutElement_Removed can both run for one removal, one detaching
        /// from Parent.Controls and one through the parent row.
        /// </summary>
        public void LayoutElement_Removed(object sender, EventArgs e)
        {
            if (Parent != null)
                Parent.Controls.Remove(this);
        }

        ImageLayoutElement imageLayoutElement;
        public ILayoutElement LayoutElement
        {
            get
            {
                return imageLayoutElement;
            }
            // The value must be an ImageLayoutElement; otherwise the cast yields null and the next
            // line throws. Removing the handler before adding it keeps one subscription when the
            // same element is assigned twice.
            set
            {
                imageLayoutElement = value as ImageLayoutElement;
                imageLayoutElement.Removed -= imageLayoutElement_Removed;
                imageLayoutElement.Removed += imageLayoutElement_Removed;
            }
        }

        void imageLayoutElement_Removed(object sender, EventArgs e)
        {
            Remove();
        }

        /// <summary>
        /// Precondition: ParentObject is a RowDesignObject, or the cast gives null and the call
        /// throws.
        /// </summary>
        private void Remove()
        {
            (ParentObject as RowDesignObject).Remove(this);
        }

        /// <summary>
        /// Sizes the control to the image, so a 200×80 image makes a 200×80 control, and Refresh
        /// repaints at once rather than waiting for the next paint cycle.
        /// </summary>
        public void DataBind()
        {
            System.Drawing.Image image = imageLayoutElement.GetImage();

            BackgroundImage = image;
            this.Width = image.Width;
            this.Height = image.Height;

            Refresh();
        }

        #endregion

        #region 控件覆写

        /// <summary>
        /// The base call paints the background image, then DrawContent draws the image at the
        /// padding offset, and the border goes last so it sits on top.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            DrawContent(e.Graphics);
            DesignObjectHelper.DrawBorder(e.Graphics, this, IsSelected, IsDraggingOver);
        }

        #endregion

        #region 内部方法

        /// <summary>
        /// Asks the element for its image on every paint, so the latest image is drawn even without
        /// a fresh DataBind.
        /// </summary>
        private void DrawContent(Graphics graphics)
        {
            System.Drawing.Image image = imageLayoutElement.GetImage();
            graphics.DrawImage(image, Padding.Left, Padding.Top);
        }

        #endregion

        #region IDesignObject接口

        public void FirePostionChanged()
        {

            if (PostionChanged != null)
                PostionChanged(this, new EventArgs());
        }


        public IDesignObject ParentObject { get; set; }

        private void pictureBoxImage_Click(object sender, EventArgs e)
        {
            FireSelected();
        }

        /// <summary>
        /// Invalidate makes OnPaint run again so DrawBorder shows the selected state.
        /// </summary>
        private void FireSelected()
        {
            IsSelected = true;
            if (Selected != null)
                Selected(this, new EventArgs());

            Invalidate();
        }

        #endregion

        /// <summary>
        /// Refresh afterwards so edits made in the property view show at once.
        /// </summary>
        private void showPropertyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IDesignObject designObject = this;
            DesignObjectHelper.ShowProperty(designObject);
            Refresh();
        }

        /// <summary>
        /// Delete does the same as the context-menu delete item.
        /// </summary>
        private void ImageDesignObject_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {
                DesignObjectHelper.Remove(this);
            }
        }

        #region 拖拽及选中处理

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
        /// Select gives the control focus, which raises Enter and so FireSelected; a click does not
        /// set the selection state directly.
        /// </summary>
        private void ImageDesignObject_Click(object sender, EventArgs e)
        {
            base.Select();
        }

        #endregion
        #region IChildDesignObject Members

        /// <summary>
        /// Calls the base Control.Select to give this control focus, which in turn raises Enter.
        /// </summary>
        void IChildDesignObject.Select()
        {
            base.Select();
        }

        #endregion

        private void ImageDesignObject_Enter(object sender, EventArgs e)
        {
            FireSelected();
        }

        private void ImageDesignObject_Leave(object sender, EventArgs e)
        {
            UnSelected();
        }

        /// <summary>
        /// Clears only the flag and redraws, so the border loses its selected look; no event is
        /// raised.
        /// </summary>
        private void UnSelected()
        {
            IsSelected = false;
            Invalidate();
        }
    }
}

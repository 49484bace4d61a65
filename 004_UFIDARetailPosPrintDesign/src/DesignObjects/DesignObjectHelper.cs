/*
 * Static helper shared by the designer's controls: it turns WinForms mouse and drag-and-drop
 * events into operations on the layout elements behind each design object, and keeps child
 * controls in step with the layout tree. Mouse handling is a small state machine kept in static
 * fields. OnMouseDown picks resize or move mode, OnMouseMove then either resizes or starts a
 * DoDragDrop once the pointer passes a threshold, and OnMouseUp resets both. Drag hover and drop
 * are routed by the allowed effect to an insert (copy) or a reorder (move) of layout elements.
 * DataBind first reconciles container controls with the layout children and then fixes their
 * z-order; other helpers add sections or elements and measure panel widths. Because the gesture
 * state is static, only one press-drag-release sequence is tracked at a time across every control.
 */
using System;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Design.Components;


namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    public class DesignObjectHelper
    {
        /// <summary>
        /// Edges that stay fixed during the current resize. Captured once in OnMouseDown from where
        /// the press landed, then read by ResizeControl on every mouse move.
        /// </summary>
        private static ControlEdges ResizingFixedEdges;
        /// <summary>
        /// Set in OnMouseDown when the press lands in the border band, and cleared only by
        /// OnMouseUp.
        /// </summary>
        private static bool IsResizingControl;
        /// <summary>
        /// Set in OnMouseDown for presses inside the border band. Cleared by OnMouseUp, or by
        /// MoveControl as soon as a drag starts.
        /// </summary>
        private static bool IsMovingControl;
        /// <summary>
        /// Assigned when move mode begins.
        /// </summary>
        private static Control CurrentMovingControl;
        /// <summary>
        /// Thickness in pixels of the resize band inside each control's border. It also sets the
        /// minimum control size through MinControlWidth and MinControlHeight.
        /// </summary>
        private static int EdgeWidth = 2;

        #region  move,remove,insert
        /// <summary>
        /// MovePrevious, MoveNext, MoveFirst and MoveLast all shift the element among its siblings.
        /// They raise FirePostionChanged only when the layout reports that something moved, so a
        /// call on an element already at the limit fires nothing.
        /// </summary>
        public static void MovePrevious(IDesignObject designObject)
        {
            bool flag = designObject.LayoutElement.MovePrevious();
            if (flag)
            {
                designObject.FirePostionChanged();
            }
        }
        public static void MoveNext(IDesignObject designObject)
        {
            bool flag = designObject.LayoutElement.MoveNext();
            if (flag)
            {
                designObject.FirePostionChanged();
            }
        }
        public static void MoveFirst(IDesignObject designObject)
        {
            bool flag = designObject.LayoutElement.MoveFirst();
            if (flag)
            {
                designObject.FirePostionChanged();
            }


        }
        public static void MoveLast(IDesignObject designObject)
        {
            bool flag = designObject.LayoutElement.MoveLast();
            if (flag)
            {
                designObject.FirePostionChanged();
            }
        }

        /// <summary>
        /// Picks the localized type name shown in the confirmation prompt from the concrete design
        /// object type, testing in this order. An object of none of these seven types is not
        /// removed and yields false.
        /// </summary>
        public static bool Remove(IDesignObject designObject)
        {
            if (designObject is SectionDesignObject)
            {
                return Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0029);
            }
            if (designObject is RowDesignObject)
            {
                return Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0030);
            }
            if (designObject is TextDesignObject)
            {
                return Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_PreViewPrintImageForm_radPrintMode2_Text);
            }
            if (designObject is LineDesignObject)
            {
                return Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0031);
            }
            if (designObject is ImageDesignObject)
            {
                return Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_PreViewPrintImageForm_radPrintMode1_Text);
            }
            if (designObject is BarCodeDesignObject)
            {
                return Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0053);
            }
            return designObject is QRCodeDesignObject && Remove(designObject, UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0055);
        }

        /// <summary>
        /// typeName is inserted into a format resource to build the prompt. Any answer but OK
        /// returns false without touching the layout. Otherwise the result is whatever
        /// LayoutElement.Remove reports; the control itself is dropped by SynchronizeDesignObjects
        /// the next time its container is bound.
        /// </summary>
        public static bool Remove(IDesignObject designObject, string typeName)
        {
            string name = string.Format(UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0032, typeName);
            if (DialogResult.OK != MessageBox.Show(name, UFIDA_Retail_PosPrint_Design.RES_STR_CONTROL_DataSourcePanel_DeleteToolStripMenuItem_Text, MessageBoxButtons.OKCancel,
                                                   MessageBoxIcon.Question))
            {
                return false;
            }
            return designObject.LayoutElement.Remove();
        }




        /// <summary>
        /// Resolves the layout element carried by a drag. A design object in the payload wins and
        /// yields its element via an as-cast to LayoutElement, so an element of another
        /// ILayoutElement type comes back null. Otherwise the data is probed for raw layout element
        /// types in the fixed order below, and null is returned when none is present.
        /// </summary>
        public static ILayoutElement GetLayoutElementFromDragData( IDataObject dragData)
        {
            IDesignObject designObject = DesignObjectHelper.GetDesignObjectFromDragData(dragData);
            if (designObject != null)
            {
                return designObject.LayoutElement as LayoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.TextLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.TextLayoutElement)) as TextLayoutElement;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.BarCodeLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.BarCodeLayoutElement)) as BarCodeLayoutElement;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.QRCodeLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.QRCodeLayoutElement)) as QRCodeLayoutElement;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.ImageLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.ImageLayoutElement)) as ImageLayoutElement;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.LineLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.LineLayoutElement)) as LineLayoutElement;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.SectionLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.SectionLayoutElement)) as SectionLayoutElement;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(UFIDA.Retail.PosPrint.Common.Layout.RowLayoutElement)))
            {
                LayoutElement layoutElement = dragData.GetData(typeof(UFIDA.Retail.PosPrint.Common.Layout.RowLayoutElement)) as RowLayoutElement;
                return layoutElement;
            }
            return null;
        }



        /// <summary>
        /// Probes only these six design object types, in this order. MoveControl puts the dragged
        /// control itself into the payload, so drags that start inside the designer are found here.
        /// </summary>
        public static IDesignObject GetDesignObjectFromDragData( IDataObject dragData)
        {
            if (dragData.GetDataPresent(typeof(TextDesignObject)))
            {
                TextDesignObject layoutElement = dragData.GetData(typeof(TextDesignObject)) as TextDesignObject;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(ImageDesignObject)))
            {
                ImageDesignObject layoutElement = dragData.GetData(typeof(ImageDesignObject)) as ImageDesignObject;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(BarCodeDesignObject)))
            {
                BarCodeDesignObject layoutElement = dragData.GetData(typeof(BarCodeDesignObject)) as BarCodeDesignObject;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(LineDesignObject)))
            {
                LineDesignObject layoutElement = dragData.GetData(typeof(LineDesignObject)) as LineDesignObject;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(RowDesignObject)))
            {
                RowDesignObject layoutElement = dragData.GetData(typeof(RowDesignObject)) as RowDesignObject;
                return layoutElement;
            }
            else if (dragData.GetDataPresent(typeof(SectionDesignObject)))
            {
                SectionDesignObject layoutElement = dragData.GetData(typeof(SectionDesignObject)) as SectionDesignObject;
                return layoutElement;
            }
            return null;
        }

        /// <summary>
        /// Reorder on drop: the dragged element is passed to MoveBefore on the target's element.
        /// The highlight set during DragEnter or DragOver is then cleared; the cast to UserControl
        /// assumes every IChildDesignObject is a UserControl.
        /// </summary>
        public static void Move(IDataObject dataObject, IDesignObject targetDesignObject)
        {
            ILayoutElement targetLayoutElement = DesignObjectHelper.GetLayoutElementFromDragData(dataObject);
            targetDesignObject.LayoutElement.MoveBefore(targetLayoutElement);
            if (targetDesignObject is IChildDesignObject)
            {
                (targetDesignObject as IChildDesignObject).IsDraggingOver = false;
                (targetDesignObject as UserControl).Refresh();
            }
        }



        /// <summary>
        /// Copy drop: the dragged element is handed to InsertBefore on the element of the control
        /// under the pointer.
        /// </summary>
        public static void Insert(IDataObject dataObject, IDesignObject designObject)
        {
            ILayoutElement targetLayoutElement = DesignObjectHelper.GetLayoutElementFromDragData(dataObject);
            designObject.LayoutElement.InsertBefore(targetLayoutElement);
        }


        /// <summary>
        /// Accepts a move only for leaf elements: text, image, line, bar code and QR code. For a
        /// row or section, an unrecognized payload, or a control dragged onto itself, Effect is
        /// left unchanged and no highlight is drawn. When a move is accepted, designObject must be
        /// an IChildDesignObject UserControl.
        /// </summary>
        public static void OnMoving(DragEventArgs e, IDesignObject designObject)
        {
            ILayoutElement targetLayoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
            if (targetLayoutElement == null)
            {
                return;
            }
            // Equals guard keeps an element from being moved relative to itself.
            if (targetLayoutElement.Equals(designObject.LayoutElement))
            {
                return;
            }

            if (targetLayoutElement is TextLayoutElement || targetLayoutElement is ImageLayoutElement || targetLayoutElement is LineLayoutElement
                || targetLayoutElement is BarCodeLayoutElement || targetLayoutElement is QRCodeLayoutElement)
            {
                e.Effect = DragDropEffects.Move;
                (designObject as IChildDesignObject).IsDraggingOver = true;
                (designObject as UserControl).Refresh();
            }
        }
        /// <summary>
        /// Sets Copy for text, image, line and bar code elements; for anything else, including a
        /// null result, Effect stays as it was.
        /// </summary>
        public static void OnInserting(DragEventArgs e)
        {
            ILayoutElement targetLayoutElement = DesignObjectHelper.GetLayoutElementFromDragData(e.Data);
            if (targetLayoutElement is TextLayoutElement || targetLayoutElement is ImageLayoutElement || targetLayoutElement is LineLayoutElement
                          || targetLayoutElement is BarCodeLayoutElement)
            {
                e.Effect = DragDropEffects.Copy;
            }
        }
        /// <summary>
        /// Copy takes priority, so a source that allows both effects is treated as an insert. Drags
        /// started by MoveControl allow only Move, so they reach OnMoving.
        /// </summary>
        public static void OnDragOver(DragEventArgs e, IDesignObject designObject)
        {
            if ((e.AllowedEffect & DragDropEffects.Copy) == DragDropEffects.Copy)
            {
                OnInserting(e);
            }
            else if ((e.AllowedEffect & DragDropEffects.Move) == DragDropEffects.Move)
            {
                OnMoving(e, designObject);
            }
        }
        /// <summary>
        /// With DragStartDistance 2, a press at (10,10) and the pointer at (13,10) gives |dx| = 3
        /// &gt; 2, so the result is true; the pointer at (12,11) gives false. A negative X or Y is
        /// the "no press recorded" sentinel and always gives false.
        /// </summary>
        public static bool IsDragging(Point mouseDownLocation, Point currentLocation)
        {
            if (mouseDownLocation.X < 0 || mouseDownLocation.Y < 0)
            {
                return false;
            }
            if (Math.Abs(mouseDownLocation.X - currentLocation.X) > DragStartDistance || Math.Abs(mouseDownLocation.Y - currentLocation.Y) > DragStartDistance)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Ends whichever gesture is active. The (-1,-1) sentinel keeps IsDragging false until the
        /// next move-mode press records a location.
        /// </summary>
        public static void OnMouseUp()
        {
            IsResizingControl = false;
            IsMovingControl = false;
            mouseDownLocation = new Point(-1, -1);
        }
        /// <summary>
        /// Uses the same AllowedEffect routing as OnDragOver, so the drop performs the operation
        /// the hover accepted.
        /// </summary>
        public static void OnDragDrop(DragEventArgs e, IDesignObject designObject)
        {
            if ((e.AllowedEffect & DragDropEffects.Copy) == DragDropEffects.Copy)
            {
                Insert(e.Data, designObject);
            }
            else if ((e.AllowedEffect & DragDropEffects.Move) == DragDropEffects.Move)
            {
                Move(e.Data, designObject);
            }
        }
        /// <summary>
        /// Draws a 2-pixel border over DisplayRectangle: silver normally, black when the control is
        /// selected.
        /// </summary>
        public static void DrawBorder(Graphics graphics, UserControl designObject, bool isSelected)
        {
            Color color = Color.Silver;
            if (isSelected)
            {
                color = Color.Black;
            }
            Pen pen = new Pen(color, 2);
            graphics.DrawRectangle(pen, designObject.DisplayRectangle);
        }
        #endregion

        #region Size
        /// <summary>
        /// True within EdgeWidth pixels of any side, inclusive. For a 100x40 control that means X
        /// &lt;= 2, Y &lt;= 2, X &gt;= 98 or Y &gt;= 38.
        /// </summary>
        public static bool IsPointInResizeArea(Control control, Point point)
        {
            if (point.X <= EdgeWidth || point.Y <= EdgeWidth || point.X >= control.Width - EdgeWidth || point.Y >= control.Height - EdgeWidth)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sets a flag for each edge the pointer is not on; those edges stay fixed. For a 100x40
        /// control and point (99,20) the result is Left|Top|Bottom, leaving only Right free, so
        /// ResizeControl changes only the width.
        /// </summary>
        public static ControlEdges GetResizingFiexedEdges(Control control, Point point)
        {
            ControlEdges controlEdges = ControlEdges.None;
            if (point.X > EdgeWidth)
            {
                controlEdges |= ControlEdges.Left;
            }
            if (point.Y > EdgeWidth)
            {
                controlEdges |= ControlEdges.Top;
            }
            if (point.X < control.Width - EdgeWidth)
            {
                controlEdges |= ControlEdges.Right;
            }
            if (point.Y < control.Height - EdgeWidth)
            {
                controlEdges |= ControlEdges.Bottom;
            }
            return controlEdges;
        }




        /// <summary>
        /// Only child design objects get resize cursors. The top-left and bottom-right corners show
        /// a diagonal cursor, the right edge a horizontal one, and the bottom edge a vertical one.
        /// Left and top edges away from a corner, and the interior, leave the cursor unchanged.
        /// </summary>
        public static void SetCursor(Control control, Point point)
        {
            if (!(control is IChildDesignObject))
            {
                return;
            }
            if ((point.X <= EdgeWidth && point.Y <= EdgeWidth) ||
                (point.X >= control.Width - EdgeWidth && point.Y >= control.Height - EdgeWidth))
            {
                Cursor.Current = Cursors.SizeNWSE;
                return;
            }
            else if (point.X >= control.Width - EdgeWidth)
            {
                Cursor.Current = Cursors.SizeWE;
                return;
            }
            else if (point.Y >= control.Height - EdgeWidth)
            {
                Cursor.Current = Cursors.SizeNS;
            }
        }
        #endregion

        #region Size&Move



        /// <summary>
        /// Reacts to the left button only. A press in the border band enters resize mode and
        /// captures the fixed edges now; a press elsewhere enters move mode and records the point
        /// for the drag threshold. The control takes focus in both cases. sender must be a Control.
        /// </summary>
        public static void OnMouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                Control control = sender as Control;
                if (IsPointInResizeArea(sender as Control, e.Location))
                {
                    IsResizingControl = true;
                    ResizingFixedEdges = GetResizingFiexedEdges(sender as Control, e.Location);
                    SetCursor(sender as Control, e.Location);
                }
                else
                {
                    IsMovingControl = true;
                    mouseDownLocation = e.Location;
                    CurrentMovingControl = sender as Control;
                }
                control.Focus();
            }

        }
        /// <summary>
        /// Dispatches on the mode chosen in OnMouseDown. With no gesture active, only the cursor
        /// follows the pointer.
        /// </summary>
        public static void OnMouseMove(object sender, MouseEventArgs e)
        {
            if (IsResizingControl)
            {
                ResizeControl(sender as Control, e.Location);
            }
            else if (IsMovingControl)
            {
                MoveControl(e.Location, sender as IDesignObject);

            }
            else
            {
                SetCursor(sender as Control, e.Location);
            }

        }
        /// <summary>
        /// Pixels the pointer must exceed on either axis before a press in move mode turns into a
        /// drag.
        /// </summary>
        static int DragStartDistance = 2;
        /// <summary>
        /// (-1,-1) means no press has been recorded since the last OnMouseUp.
        /// </summary>
        static Point mouseDownLocation = new Point(-1, -1);


        /// <summary>
        /// Once the threshold is passed, starts a WinForms drag with the control itself as payload
        /// and only Move allowed. DoDragDrop returns after the drop or cancel; clearing
        /// IsMovingControl afterwards keeps further mouse moves from starting a second drag.
        /// </summary>
        static void MoveControl(Point currentLocation, IDesignObject designObject)
        {
            bool isDragging = IsDragging(mouseDownLocation, currentLocation);
            if (IsMovingControl)
            {
                if (isDragging)
                {
                    (designObject as UserControl).DoDragDrop(designObject, DragDropEffects.Move);
                    IsMovingControl = false;
                }
            }
        }
        #endregion

        #region ResizeContronl

        /// <summary>
        /// Only the bottom and right edges move. Height changes only when Top is fixed and Bottom
        /// is free, width only when Left is fixed and Right is free, so presses in the top or left
        /// band change nothing. Example: Left = 10 and the pointer at parent X = 150 give 140,
        /// which is raised to at least MinControlWidth and cut to the row's maximum, say 120.
        /// Elements that are not IChildLayoutElement are never resized.
        /// </summary>
        public static void ResizeControl(Control control, Point point)
        {
            IDesignObject designObject = control as IDesignObject;
            IChildLayoutElement childLayoutElement = designObject.LayoutElement as IChildLayoutElement;
            if (childLayoutElement == null)
            {
                return;
            }
            // Converts the pointer into parent coordinates so the new size is measured from the
            // control's Top and Left, which are parent-relative.
            Point parentPoint = control.Parent.PointToClient(control.PointToScreen(point));

            if ((ResizingFixedEdges & ControlEdges.Top) == ControlEdges.Top && (ResizingFixedEdges & ControlEdges.Bottom) != ControlEdges.Bottom)
            {
                int newHeight = Math.Max(parentPoint.Y - control.Top, MinControlHeight);
                childLayoutElement.Height = newHeight;
                control.Height = newHeight;
            }

            if ((ResizingFixedEdges & ControlEdges.Left) == ControlEdges.Left && (ResizingFixedEdges & ControlEdges.Right) != ControlEdges.Right)
            {
                int newWidth = Math.Max(parentPoint.X - control.Left, MinControlWidth);
                int maxWidth = GetMaxWidth(designObject);
                childLayoutElement.Width = Math.Min(newWidth, maxWidth);
                // The control width is read back from the element, so the control and its element
                // end up equal.
                control.Width = childLayoutElement.Width;

            }
            // The parent is repainted as well, because the child's size changed inside it.
            control.Refresh();
            control.Parent.Refresh();
        }

        /// <summary>
        /// Precondition: the parent object must be a RowDesignObject; the row decides how wide this
        /// child may grow.
        /// </summary>
        private static int GetMaxWidth(IDesignObject designObject)
        {
            RowDesignObject row = designObject.ParentObject as RowDesignObject;
            int width = row.GetMaxWidth(designObject);
            return width;
        }
        /// <summary>
        /// 2*2+1 = 5 pixels keeps the control wider than its two resize bands, so an interior point
        /// always exists for move-mode presses.
        /// </summary>
        static int MinControlWidth
        {
            get
            {
                return 2 * EdgeWidth + 1;
            }
        }
        static int MinControlHeight
        {
            get
            {
                return 2 * EdgeWidth + 1;
            }
        }
        #endregion





        /// <summary>
        /// Uses one shared property form instance. It is retargeted at this object and shown only
        /// if hidden, so repeated calls reuse the open window.
        /// </summary>
        public static void ShowProperty(IDesignObject idesignObject)
        {
            var designObjectProperty = PropertyDesingObjectForm.GetInstance();
            designObjectProperty.SetDesignObject(idesignObject);

            if (!designObjectProperty.Visible)
            {
                designObjectProperty.Show();
            }
        }


        /// <summary>
        /// 同步设计对象的层次顺序与布局元素中子元素的顺序一致
        /// </summary>
        public static void SetDesignObjectsPostion(ILayoutElement parentLayoutElement, Control containerControl)
        {
            SetDesignObjectsPostion(parentLayoutElement, containerControl, true);
        }
        /// <summary>
        /// 同步设计对象的层次顺序与布局元素中子元素的顺序一致
        /// </summary>
        public static void SetDesignObjectsPostion(ILayoutElement parentLayoutElement, Control containerControl, bool desc)
        {
            // Sets each matched control's index in Controls to its child's position, reversed when
            // desc is true. With 3 children and desc, child 0 goes to index 2 and child 2 to index
            // 0. WinForms docks in reverse z-order, so with Dock Top the highest index sits
            // topmost and child 0 appears first. Every control in the container must implement
            // IDesignObject, because the foreach casts each one.
            for (int i = 0; i < parentLayoutElement.Children.Count; i++)
            {
                ILayoutElement childLayoutElement = parentLayoutElement.Children[i];
                foreach (IDesignObject childDesignObject in containerControl.Controls)
                {
                    if (childDesignObject.LayoutElement.Equals(childLayoutElement))
                    {
                        int postion = i;
                        if (desc)
                        {
                            postion = parentLayoutElement.Children.Count - i - 1;
                        }
                        containerControl.Controls.SetChildIndex(childDesignObject as UserControl, postion);
                        break;
                    }
                }
            }
            containerControl.Refresh();
        }
        /// <summary>
        ///  绑定子元素数据对象
        /// </summary>
        public static void SynchronizeDesignObjects(ILayoutElement parentLayoutElement, Control containerControl, IDesignObject parentDesignObject)
        {
            #region 移除已经不存在的元素

            // Rebinds the controls whose element is still among the children and removes those
            // whose element is gone.
            foreach (IDesignObject item in containerControl.Controls)
            {
                if (parentLayoutElement.Children.Contains(item.LayoutElement))
                {
                    item.DataBind();
                }
                else
                {
                    containerControl.Controls.Remove(item as UserControl);
                }
            }
            #endregion

            #region  添加新元素

            // Creates a control through DesignObjectFactory for each child that has none yet,
            // docked to the top. New controls are appended to Controls, so their order is only
            // fixed by a following SetDesignObjectsPostion, as DataBind does.
            foreach (ILayoutElement item in parentLayoutElement.Children)
            {
                bool isExist = false;
                foreach (IDesignObject childDesignObject in containerControl.Controls)
                {
                    if (childDesignObject.LayoutElement.Equals(item))
                    {
                        isExist = true;
                        break;
                    }
                }
                if (!isExist)
                {
                    UserControl control = DesignObjectFactory.GetDesignObject(item, parentDesignObject);
                    control.Parent = parentDesignObject as Control;
                    control.Dock = DockStyle.Top;
                    containerControl.Controls.Add(control);
                    (control as IDesignObject).DataBind();
                    (control as IDesignObject).DataBind();
                }

            }

            #endregion
        }

        /// <summary>
        /// Reconciliation must run first so every child has a control before ordering. desc
        /// defaults to true in the overload below, matching the Dock Top used for new controls.
        /// </summary>
        public static void DataBind(Control containerControl, IDesignObject parentDesignObject, bool desc)
        {
            SynchronizeDesignObjects(parentDesignObject.LayoutElement, containerControl, parentDesignObject);

            SetDesignObjectsPostion(parentDesignObject.LayoutElement, containerControl, desc);
        }
        public static void DataBind(Control containerControl, IDesignObject parentDesignObject)
        {
            DataBind(containerControl, parentDesignObject, true);
        }
        /// <summary>
        /// When isDraggingOver is true, also draws a 1-pixel blue line down the left edge to mark
        /// the control as the current drop target.
        /// </summary>
        public static void DrawBorder(Graphics graphics, UserControl designObject, bool isSelected, bool isDraggingOver)
        {
            Color color = Color.Silver;
            if (isSelected)
            {
                color = Color.Black;
            }
            Pen pen = new Pen(color, 2);
            graphics.DrawRectangle(pen, designObject.DisplayRectangle);
            if (isDraggingOver)
            {
                graphics.DrawLine(new Pen(Color.Blue), 0, 0, 0, designObject.Height);
            }
        }
        /// <summary>
        /// Highlights only for payloads that are design objects, meaning drags started inside the
        /// designer, and never when the control is dragged over itself.
        /// </summary>
        public static void OnDragEnter(UserControl sender, DragEventArgs e)
        {
            if (sender is IChildDesignObject)
            {
                IDesignObject designObject = DesignObjectHelper.GetDesignObjectFromDragData(e.Data);
                if (designObject == null)
                {
                    return;
                }
                if (designObject.Equals(sender))
                {
                    return;
                }
                IChildDesignObject designChildObject = (sender as IChildDesignObject);
                designChildObject.IsDraggingOver = true;
                sender.Refresh();
            }

        }
        /// <summary>
        /// Clears the hover highlight when the drag leaves; a completed drop clears it in Move.
        /// </summary>
        public static void OnDragLeave(UserControl sender, EventArgs e)
        {
            if (sender is IChildDesignObject)
            {
                IChildDesignObject designChildObject = (sender as IChildDesignObject);
                designChildObject.IsDraggingOver = false;
                sender.Refresh();
            }
        }

        #region 设计器中添加元素

        /// <summary>
        /// Shows a modal dialog that collects the title, row count and data table for a new
        /// section. Returns null on cancel or when the condition control is not found. The returned
        /// element has no parent yet, so the caller must attach it. designObject must be a
        /// DesignPanel, which supplies the TemplateDocument and owns the dialog.
        /// </summary>
        public static SectionLayoutElement AddSection(IDesignObject designObject)
        {
            var designPanel = designObject as DesignPanel;
            AddDesignObjectForm addSectionForm = new AddDesignObjectForm();
            addSectionForm.Text = UFIDA_Retail_PosPrint_Design.RES_STR_INFO_0017;
            AddSectionCondition addSectionCondition = new AddSectionCondition();
            addSectionCondition.TemplateDocument = designPanel.TemplateDocument;
            addSectionForm.Size = new System.Drawing.Size(311, 520);
            addSectionCondition.Dock = DockStyle.Fill;
            addSectionCondition.BindDataSource();
            addSectionForm.Controls.Add(addSectionCondition);
            addSectionCondition.SetCaneclButton();
         
            if (DialogResult.OK != addSectionForm.ShowDialog(designPanel))
            {
                return null;
            }
            // Controls[string] matches by control Name, so this lookup relies on the condition
            // control being named "AddSectionCondition".
            AddSectionCondition addSectionCtrl = addSectionForm.Controls["AddSectionCondition"] as AddSectionCondition;
            if (addSectionCtrl == null)
            {
                return null;
            }
            int rowCount = addSectionCtrl.RowCount;
            string title = addSectionCtrl.Title;
            string dataSourceName = addSectionCtrl.DataSourceName;
            RadioButton radKey = addSectionCtrl.CheckedRadioButton;
            string dataName = string.Empty;
            // The table name comes from the Tag of the checked radio button. Without a table name
            // the data source name is cleared too, so the section never gets a source without a
            // table.
            if (radKey.Checked)
            {
                IReportDataSourceTable o = radKey.Tag as IReportDataSourceTable;
                dataName = o.Name;
            }
            if (dataName == string.Empty)
            {
                dataSourceName = string.Empty;
            }
            SectionLayoutElement sectionLayoutElement = new SectionLayoutElement();
            sectionLayoutElement.Title = title;
            sectionLayoutElement.DataSourceName = dataSourceName;
            sectionLayoutElement.TableName = dataName;
            // Each new section and row gets a fresh GUID as its name.
            sectionLayoutElement.Name = Guid.NewGuid().ToString();
            // Adds rowCount empty rows, each pointing back to the section; a count of 0 gives a
            // section with no rows.
            for (int i = 0; i < rowCount; i++)
            {
                RowLayoutElement rowLayoutElement = new RowLayoutElement();
                rowLayoutElement.Name = Guid.NewGuid().ToString();
                rowLayoutElement.Parent = sectionLayoutElement;
                sectionLayoutElement.Children.Add(rowLayoutElement);
            }
            return sectionLayoutElement;
        }


        /// <summary>
        /// Adds the element to the row, widening the row, its section and the panel first when free
        /// space is short. isAddTextByDataSource chooses between adding directly to the row's
        /// layout element and going through the row design object's AddChild.
        /// </summary>
        public static void AddLayoutElement(LayoutElement element, RowDesignObject row, bool isAddTextByDataSource)
        {
            int childControlsWidth = row.GetRowChildControlsWidth();
            int rowWidgth = row.GetRowWidth();
            // Free space is the row width minus the width its children already use.
            int diffWidth = rowWidgth - childControlsWidth;
            if (diffWidth >= element.Width)
            {
                element.Name = Guid.NewGuid().ToString();
                if (isAddTextByDataSource)
                {
                    row.rowLayoutElement.AddChild(element);
                }
                else
                {
                    row.AddChild(element, true);
                }
            }
            else
            {
                // Example: row 300, children 250, element 80 give diff 50 and delta 80 - 50 + 15 =
                // 45. The row, the section and the panel content each grow by 45, leaving 15
                // pixels to spare after the element.
                int deltaWidth = element.Width - diffWidth + 15;
                row.Width = deltaWidth + row.Width;

                SectionDesignObject section = row.ParentObject as SectionDesignObject;
                // If the row has no section or the section has no panel, the method returns after
                // widening only what it reached, and the element is not added.
                if (section == null)
                {
                    return;
                }
                section.Width = section.Width + deltaWidth;
                DesignPanel panel = section.ParentObject as DesignPanel;
                if (panel == null)
                {
                    return;
                }
                // Both values are set before panelContent.Width changes, so they are already in
                // place when that resize happens.
                panel.isChangeWidthFromChild = true;
                Components.Settings.IncreaseWidth = deltaWidth;
                panel.panelContent.Width = panel.panelContent.Width + deltaWidth;
                element.Name = Guid.NewGuid().ToString();
                if (isAddTextByDataSource)
                {
                    row.rowLayoutElement.AddChild(element);
                }
                else
                {
                    row.AddChild(element, true);
                }
                panel.Refresh();
            }
        }
        #endregion

        #region 获取报表设计面板的信息

        /// <summary>
        /// Returns the widest occupied row width across all sections, or 0 when there are no rows.
        /// Every control in panelContent must be a SectionDesignObject and every section child a
        /// RowDesignObject.
        /// </summary>
        public static int GetMaxRowControlWidthFormDesignPanel(DesignPanel dp)
        {
            int maxwidth = 0;
            foreach (Control control in dp.panelContent.Controls)
            {

                SectionDesignObject section = control as SectionDesignObject;
                foreach (Control SubControl in section.panelContent.Controls)
                {
                    RowDesignObject rowSectionObject = SubControl as RowDesignObject;
                    int rowChildControlWidth = rowSectionObject.GetRowChildControlsWidth();
                    if (maxwidth < rowChildControlWidth)
                    {
                        maxwidth = rowChildControlWidth;
                    }
                }
            }
            return maxwidth;
        }


        /// <summary>
        /// Sums the panel's own left padding, each section's left padding and the left padding of
        /// only the first row of each section. A section without rows adds just its own padding.
        /// </summary>
        public static int GetDesignPanelLeftPadding(DesignPanel dp)
        {
            int LeftPadding = 0;
            LeftPadding = LeftPadding + dp.GetDesignPanelLeftPadding();

            foreach (Control control in dp.panelContent.Controls)
            {
                SectionDesignObject section = control as SectionDesignObject;
                LeftPadding = LeftPadding + section.GetSectionDesignLeftPadding();
                foreach (Control SubControl in section.panelContent.Controls)
                {
                    RowDesignObject rowSectionObject = SubControl as RowDesignObject;
                    LeftPadding = LeftPadding + rowSectionObject.GetRowDesignLeftPadding();
                    break;
                }

            }
            return LeftPadding;
        }
        /// <summary>
        /// Mirrors the left-padding sum for the right side, with the same first-row rule.
        /// </summary>
        public static int GetDesignPanelRightPadding(DesignPanel dp)
        {
            int RightPadding = 0;
            RightPadding = RightPadding + dp.GetDesignPanelRightPadding();

            foreach (Control control in dp.panelContent.Controls)
            {
                SectionDesignObject section = control as SectionDesignObject;
                RightPadding = RightPadding + section.GetSectionDesignRightPadding();
                foreach (Control SubControl in section.panelContent.Controls)
                {
                    RowDesignObject rowSectionObject = SubControl as RowDesignObject;
                    RightPadding = RightPadding + rowSectionObject.GetRowDesignRightPadding();
                    break;
                }

            }
            return RightPadding;
        }
        #endregion

    }
}

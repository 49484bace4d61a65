/*
 * Builds the design-surface control for a layout element and wires it into the design tree. The
 * element's runtime class name picks the control type; the new object gets the element, its parent
 * and two shared static handlers: one pushes a selection up to every ancestor, the other rebinds
 * the direct parent when a position changes.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    public class DesignObjectFactory
    {
        public static UserControl GetDesignObject(ILayoutElement layoutElement, IDesignObject parentDesignObject)
        {
            IDesignObject designObject = null;

            // Matching uses the simple type name without namespace, so a subclass with another
            // name falls to the default case.
            switch (layoutElement.GetType().Name)
            {
                case "SectionLayoutElement":
                    designObject = new SectionDesignObject();
                    break;
                case "RowLayoutElement":
                    designObject = new RowDesignObject();
                    break;
                case "LineLayoutElement":
                    designObject = new LineDesignObject();
                    break;
                case "TextLayoutElement":
                    designObject = new TextDesignObject();
                    break;
                case "ImageLayoutElement":
                    designObject = new ImageDesignObject();
                    break;
                case "BarCodeLayoutElement":
                    designObject = new BarCodeDesignObject();
                    break;
                case "QRCodeLayoutElement":
                    designObject = new QRCodeDesignObject();
                    break;

                // Unknown element types return null before any property is set or event wired.
                default:
                    return null;
            }
            // LayoutElement is set before ParentObject; for a barcode this is where the Removed
            // subscription is made.
            designObject.LayoutElement = layoutElement;
            designObject.ParentObject = parentDesignObject;

            designObject.PostionChanged += new EventHandler(designObject_PostionChanged);
            designObject.Selected += new EventHandler(designObject_Selected);
            return designObject as UserControl;
        }

        /// <summary>
        /// Walks the ParentObject chain to the root, setting SelectedObject on each ancestor; e.g.
        /// a barcode in a row in a section leaves both the row and the section pointing at the
        /// barcode.
        /// </summary>
        static void designObject_Selected(object sender, EventArgs e)
        {
            IDesignObject designObject = sender as IDesignObject;
            IDesignObject parentObject = designObject.ParentObject;
            while (parentObject != null)
            {
                parentObject.SelectedObject = designObject;
                parentObject = parentObject.ParentObject;
            }

        }

        /// <summary>
        /// Only the direct parent is rebound; an object with no parent is ignored.
        /// </summary>
        static void designObject_PostionChanged(object sender, EventArgs e)
        {
            IDesignObject designObject = sender as IDesignObject;
            IDesignObject parentObject = designObject.ParentObject;
            if (parentObject == null)
            {
                return;
            }
            parentObject.DataBind();
        }
    }
}

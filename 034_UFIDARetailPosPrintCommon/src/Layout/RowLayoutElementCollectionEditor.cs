/*
 * Design-time collection editor for a row's children: its add list offers text, line, image, bar
 * code and QR code elements, but not sections or rows, and only one new item can be picked at a
 * time.
 */
using System;
using System.ComponentModel.Design;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class RowLayoutElementCollectionEditor : CollectionEditor
    {
        protected override Type[] CreateNewItemTypes()
        {
            return new Type[] { typeof(TextLayoutElement), typeof(LineLayoutElement), typeof(ImageLayoutElement), typeof(BarCodeLayoutElement), typeof(QRCodeLayoutElement) };
        }

        public RowLayoutElementCollectionEditor(Type t)
            : base(t)
        {
        }

        protected override bool CanSelectMultipleInstances()
        {
            return false;
        }
    }
}

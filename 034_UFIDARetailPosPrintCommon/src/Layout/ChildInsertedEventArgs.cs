/*
 * Event data for a child insertion, carrying the inserted layout element and the index it went in
 * at; the constructor sets both, and both stay writable afterwards.
 */
using System;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ChildInsertedEventArgs : EventArgs
    {
        private int index;
        private ILayoutElement child;

        public int Index
        {
            get { return index; }
            set { index = value; }
        }

        public ILayoutElement Child
        {
            get { return child; }
            set { child = value; }
        }

        public ChildInsertedEventArgs(ILayoutElement child, int index)
        {
            this.child = child;
            this.index = index;
        }
    }
}

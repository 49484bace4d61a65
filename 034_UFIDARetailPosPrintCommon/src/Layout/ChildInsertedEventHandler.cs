/*
 * Declares the callback signature for child-inserted notifications with their event arguments.
 */
using System;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public delegate void ChildInsertedEventHandler(Object sender, ChildInsertedEventArgs e);
}

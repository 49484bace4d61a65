/*
 * Maps a row's place in an ordered list of row states to top, bottom or middle docking.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.ControlPanel
{
    public static class RowTypeStateExtendStaticSupport
    {
        public static RowDockStopStyle GetDockStopStyleByLoginFormState(RowTypeState state, List<RowTypeState> list)
        {
            // Index stops at the first match; an absent state leaves it at list.Count and gets
            // Middle, while an empty or one-item list gives Top.
            int index = 0;

            foreach (RowTypeState rowTypeState in list)
            {
                if (rowTypeState == state)
                {
                    break;
                }

                index++;

            }

            if (index.Equals(0))
            {
                return RowDockStopStyle.Top;
            }
            else if (index.Equals(list.Count - 1))
            {
                return RowDockStopStyle.Bottom;
            }

            return RowDockStopStyle.Middle;
        }
    }
}

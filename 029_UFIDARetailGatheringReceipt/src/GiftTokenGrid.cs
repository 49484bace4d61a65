/*
 * Filters and reroutes keystrokes in a data grid where quantities and money amounts are typed.
 * ProcessCmdKey does all the work. With no current cell it defers to the base grid, and with a
 * missing or empty DataTable source it consumes keys. Navigation keys on an empty flotMoney cell
 * first type a zero, and Enter becomes synthetic key presses that move the cursor across columns
 * and rows. Outside flotMoney, only digits, one decimal point, minus keys, function keys and IME
 * input reach the grid.
 */
using System;
using System.Data;
using System.Windows.Forms;
namespace UFIDA.Retail.GatheringReceipt
{
    public class GiftTokenGrid : DataGridView
    {
        // Methods
        protected override bool ProcessCmdKey(ref System.Windows.Forms.Message msg, System.Windows.Forms.Keys keyData)
        {
            if (CurrentCell == null)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            // Escape closes the owning form, but processing still continues through the checks
            // below.
            if (((object)keyData).ToString().Equals("Escape"))
            {
                FindForm().Close();
            }
            // Returning true marks the key as handled, so a grid without a DataTable holding rows
            // ignores it.
            System.Data.DataTable tbl = DataSource as System.Data.DataTable;
            if (tbl == null)
            {
                return true;
            }
            if (tbl.Rows.Count == 0)
            {
                return true;
            }
            System.Windows.Forms.Keys num = keyData;
            // Keypad plus, or Shift with the main plus key, in flotMoney commits and reopens the
            // edit twice and is consumed, so no plus sign is typed.
            if (((num == System.Windows.Forms.Keys.Add) || (num == (System.Windows.Forms.Keys.Oemplus | System.Windows.Forms.Keys.Shift))) && (Columns[CurrentCell.ColumnIndex].Name == "flotMoney"))
            {
                EndEdit();
                BeginEdit(true);
                EndEdit();
                BeginEdit(true);
                return true;
            }
            switch (num)
            {
                case System.Windows.Forms.Keys.Up:
                case System.Windows.Forms.Keys.Down:
                case System.Windows.Forms.Keys.Left:
                case System.Windows.Forms.Keys.Right:
                case System.Windows.Forms.Keys.Home:
                case System.Windows.Forms.Keys.End:
                case System.Windows.Forms.Keys.Back:
                case System.Windows.Forms.Keys.Delete:
                case System.Windows.Forms.Keys.Escape:
                    // An empty money cell is not left blank: SendKeys types 0, then moves Left or
                    // Up, and every other listed key moves Down. For example, Delete on an empty
                    // cell gives 0 and goes to the next row.
                    if ((Columns[CurrentCell.ColumnIndex].Name == "flotMoney") && (CurrentCell.EditedFormattedValue.ToString().Trim().Length == 0))
                    {
                        switch (keyData)
                        {
                            case System.Windows.Forms.Keys.Left:
                                SendKeys.Send("{0}{LEFT}");
                                return true;

                            case System.Windows.Forms.Keys.Up:
                                SendKeys.Send("{0}{UP}");
                                return true;
                        }
                        SendKeys.Send("{0}{DOWN}");
                        return true;
                    }
                    return base.ProcessCmdKey(ref msg, keyData);
            }
            if (keyData == System.Windows.Forms.Keys.Tab)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            if (keyData == System.Windows.Forms.Keys.Return)
            {
                // Enter on the last row's money cell sends Tab, which comes back through this
                // method and reaches the Tab branch above.
                if (CurrentCell == this["flotMoney", base.RowCount - 1])
                {
                    SendKeys.Send("{TAB}");
                    return true;
                }
                if (Columns[CurrentCell.ColumnIndex].Name == "flotMoney")
                {
                    // On other rows, money-cell Enter queues Down, Left, Home, Left, and each
                    // queued key is handled again by this method.
                    SendKeys.Send("{DOWN}");
                    SendKeys.Send("{LEFT}");
                    SendKeys.Send("{HOME}");
                    SendKeys.Send("{LEFT}");
                    return true;
                }
                if (Columns[CurrentCell.ColumnIndex].Name == "flotQuantity")
                {
                    SendKeys.Send("{END}");
                    SendKeys.Send("{RIGHT}");
                    return true;
                }
                if (Columns[CurrentCell.ColumnIndex].Name != "flotMoney")
                {
                    SendKeys.Send("{RIGHT}");
                    return true;
                }
                return base.ProcessCmdKey(ref msg, keyData);
            }
            if (Columns[CurrentCell.ColumnIndex].Name == "flotMoney")
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            System.Windows.Forms.KeyEventArgs e = new System.Windows.Forms.KeyEventArgs(keyData);
            // KeyValue strips modifier bits, so these tests see the bare key: F1 to F12 and the
            // IME process key pass through.
            if ((e.KeyValue >= 0x70) && (e.KeyValue <= 0x7b))
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            if (e.KeyValue == 0xe5)
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            // Main-row and keypad digits pass even with Shift held, because modifiers are
            // stripped.
            if (((e.KeyValue >= 0x30) && (e.KeyValue <= 0x39)) || ((e.KeyValue >= 0x60) && (e.KeyValue <= 0x69)))
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            // A period or keypad decimal passes only while the edited text has none, so 1.5 takes
            // no second point.
            if (CurrentCell.EditedFormattedValue.ToString().IndexOf('.') < 0)
            {
                if ((e.KeyValue == 190) || (e.KeyValue == 110))
                {
                    return base.ProcessCmdKey(ref msg, keyData);
                }
            }
            if ((e.KeyValue == 0x6d) || (e.KeyValue == 0xbd))
            {
                return base.ProcessCmdKey(ref msg, keyData);
            }
            // Any other key, such as a letter, is consumed, which keeps non-money cells to numeric
            // input.
            return true;
        }
    }

 

}

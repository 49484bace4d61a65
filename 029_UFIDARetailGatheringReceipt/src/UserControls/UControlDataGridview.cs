/*
 * Extends DataGridView into a grid for entering payment amounts, where the column named
 * "flaotMoney" holds one amount per row. When a cell editor opens, an open IME is switched to
 * half-width alphanumeric input. ProcessCmdKey filters every command key: only digits, one decimal
 * point and F1–F12 reach a cell, a plus key fills the current amount with what is still owed, and
 * moving off a blank amount first types 0. OweMoney, set by the caller, is the target the plus key
 * fills toward, using GetLeftSumMoney and ClearAllMoney.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace UFIDA.Retail.GatheringReceipt.UserControls
{
    /// <summary>
    /// 基于DataGridView控件，输入收款金额控件
    /// </summary>
    public class UControlDataGridview:DataGridView
    {
        #region 系统状态常量
        /// <summary>
        /// Bit in the IME conversion mode that marks full-width (full-shape) input; tested in
        /// OnEditingControlShowing.
        /// </summary>
        private const int IME_CMODE_FULLSHARP = 0x8;
        /// <summary>
        /// Hot-key id passed to ImmSimulateHotKey to toggle between full and half shape.
        /// </summary>
        private  const int IME_CHOTKEY_SHAPE_TOGGLE = 0x0011;
        #endregion IME_CMODE_FULLSHARP

        #region 组件设计器生成的代码
        /// <summary>
        /// 设计器需要的变量
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        
        /// <summary>
        /// 清理正在使用的资源。
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent()
        {
        }

        #region 调用外部非托管代码
        /// <summary>
        /// Win32 IMM functions used by OnEditingControlShowing to read and change the input method
        /// state of this grid's window.
        /// </summary>
        [DllImport("imm32.dll")]
        static extern IntPtr ImmGetContext(IntPtr hwnd);
        [DllImport("imm32.dll")]
        static extern bool ImmGetOpenStatus(IntPtr himc);
        [DllImport("imm32.dll")]
        static extern bool ImmSetOpenStatus(IntPtr himc, bool b);
        [DllImport("imm32.dll")]
        static extern bool ImmGetConversionStatus(IntPtr himc, ref int lpdw, ref int lpdw2);
        [DllImport("imm32.dll")]
        public static extern int ImmSetConversionStatus(IntPtr himc, int dw1, int dw2);
        [DllImport("imm32.dll")]
        static extern int ImmSimulateHotKey(IntPtr himc, int lngHotKey);
        #endregion
        #endregion 组件设计器生成的代码
       
        //是否允许Tab键
        private bool mAllowTab = true;
        //是否允许增加汇款方式,如果不允许，仅仅当前那一列允许
        private bool mAllowPlus = true;
        //应收金额
        private double mOweMoney;

        //构造函数
        public UControlDataGridview()
        {
            InitializeComponent();
        }
        /// <summary>
        /// 显示文本
        /// </summary>
        /// <param name="e"></param>
        protected override void OnEditingControlShowing(DataGridViewEditingControlShowingEventArgs e)
        {
            base.OnEditingControlShowing(e);
            //操作导致IMM重新启动的代码
            IntPtr himc = UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview.ImmGetContext(Handle);
            if (UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview.ImmGetOpenStatus(himc))
            {
                int dw1 = 0, dw2 = 0;
                bool bln = UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview.ImmGetConversionStatus(himc, ref dw1, ref dw2);
                if (bln)
                {
                    //判断是否全角
                    if ((dw1 & IME_CMODE_FULLSHARP) > 0)
                    {
                        UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview.ImmSimulateHotKey(this.Handle, IME_CHOTKEY_SHAPE_TOGGLE);
                    }
                    // Writing 0 as the conversion mode clears the native and full-width bits; the
                    // sentence mode dw2 is written back unchanged.
                    UFIDA.Retail.GatheringReceipt.UserControls.UControlDataGridview.ImmSetConversionStatus(himc, 0, dw2);
                }
            }
        }

        //输入框键盘事件
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            #region 当前单元格为空时不处理
            
            try
            {
                // With no current cell every command key is consumed and nothing else runs; the
                // empty catch lets processing go on if reading CurrentCell throws.
                if (CurrentCell == null) return true;
            }
            catch
            {
            }
            #endregion

            //自动添加
            if (keyData == Keys.Add || keyData == (Keys.Oemplus | Keys.Shift))
            {
                // Sum of the amounts in all rows except the current one; needs a current cell.
                double msum = GetLeftSumMoney();
                FindForm();
                //现金
                if (this.Columns[this.CurrentCell.ColumnIndex].Name == "flaotMoney")
                {
                    this.EndEdit();

                    // Example with OweMoney 100: other rows totalling 30 put 70 here; other rows
                    // totalling 120 already cover the debt, so every row is reset to 0 and this
                    // cell gets the full 100.
                    if (Math.Abs(msum) >= Math.Abs(OweMoney))
                    {
                        ClearAllMoney();
                        CurrentCell.Value = OweMoney;
                    }
                    else
                    {
                        CurrentCell.Value = OweMoney - msum;
                    }
                    // Commits the new value, then reopens the editor with its text selected, so
                    // the cell shows the filled amount and further typing replaces it.
                    BeginEdit(true);
                    EndEdit();
                    BeginEdit(true);
                    return true;
                }                
            }         
            // Reached for every key except a plus on an amount column; a plus on any other column
            // ends up consumed by the default branch.
            switch (keyData)
            {
                case Keys.Left :
                case Keys.Down :
                case Keys.Right :
                case Keys.Up :
                case Keys.Home :
                case Keys.End :
                case Keys.Back :
                case Keys.Delete : 
                case Keys.Escape :
                {
                    try
                    {
                        // A blank amount cell is given 0 before the cursor moves, by sending the
                        // digit and a navigation key as keystrokes; the original key is consumed.
                        if (CurrentCell != null && this.Columns[this.CurrentCell.ColumnIndex].Name == "flaotMoney" && CurrentCell.EditedFormattedValue.ToString().Trim().Length == 0)
                        {
                            switch (keyData)
                            {
                                case Keys.Up:
                                {
                                    SendKeys.Send("0{UP}");
                                    break;
                                }
                                case Keys.Left :
                                {
                                    SendKeys.Send("0{LEFT}");
                                    break;
                                }
                                // Down, Right, Home, End, Back, Delete and Escape on a blank
                                // amount all become a move down; only Up and Left keep their
                                // direction.
                                default :
                                {
                                    SendKeys.Send("0{DOWN}");
                                    break;
                                }
                            }
                            return true;
                        }
                        else
                        {
                            return base.ProcessCmdKey(ref msg, keyData);
                        }
                    }
                    catch
                    {
                        // Any exception while checking the cell falls back to default handling.
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                }
                default :
                {
                    // The next Tab is let through once and then disarmed. Later Tabs fall to the
                    // filters below and are consumed until Enter on the last amount re-arms it.
                    if (AllowTab && keyData == Keys.Tab)
                    {
                        AllowTab = false;
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                    // On Enter, a blank amount becomes 0 and moves down, the last row's amount
                    // sends Tab to leave the grid, and another column moves right. Otherwise
                    // DataGridView's own Enter handling applies.
                    if (keyData == Keys.Return )
                    {
                        //如果是回车，且是最后一行，则当作光标离开处理
                        if (this.Columns[this.CurrentCell.ColumnIndex].Name == "flaotMoney" && CurrentCell.EditedFormattedValue.ToString().Trim().Length == 0)
                        {
                            SendKeys.Send("0{DOWN}");
                            return true;
                        }
                        // Compares cell references, so this matches only the amount cell of the
                        // final row.
                        if(this.CurrentCell == this["flaotMoney",RowCount-1])
                        {
                            AllowTab = true;
                            SendKeys.Send("{TAB}");
                            return true;
                        }
                        if (this.Columns[this.CurrentCell.ColumnIndex].Name != "flaotMoney")
                        {
                            SendKeys.Send("{RIGHT}");
                            return true ;
                        }
                        else
                        {
                            return base.ProcessCmdKey(ref msg, keyData);
                        }
                    }
                    // KeyValue drops modifier bits, so the range checks below also pass, for
                    // example, Shift with a digit.
                    KeyEventArgs mArgs = new KeyEventArgs(keyData);
                    // 112–123 are F1–F12 and go to default handling.
                    if (mArgs.KeyValue >= 112 && mArgs.KeyValue <= 123)
                    {
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                    if (mArgs.KeyValue == 229) //UI增加的229输入
                    {
                        return base.ProcessCmdKey(ref msg,keyData);
                    }
                    // 48–57 are the top-row digits and 96–105 the numpad digits.
                    if ((mArgs.KeyValue >= 48 && mArgs.KeyValue <= 57) || (mArgs.KeyValue >= 96 && mArgs.KeyValue <= 105))
                    {
                        return base.ProcessCmdKey(ref msg,keyData);
                    }
                    //只允许一个小数点
                    if (CurrentCell.EditedFormattedValue.ToString().IndexOf(".")<0)
                    {
                        if (mArgs.KeyValue == 190 || mArgs.KeyValue == 110)
                        {
                            return base.ProcessCmdKey(ref msg, keyData);
                        }
                    }
                    // Every other key, such as letters or minus, is consumed and never reaches the
                    // cell.
                    return true;
                }
            }         
        }

      

        /// <summary>
        /// 自动触发数据错误引发的异常
        /// </summary>
        protected override void OnDataError(bool displayErrorDialogIfNoHandler, DataGridViewDataErrorEventArgs e)
        {
            // Bad input for a cell reverts it to its previous value; base handling is skipped, so
            // neither the DataError event nor its default error dialog occurs.
            this.CancelEdit();
        }

        /// <summary>
        /// Total of the amount column over all rows. Null or empty cells count as 0, and
        /// double.Parse throws on any other non-numeric text, parsed with the current culture.
        /// </summary>
        public double GetSumMoney()
        {
            double msum = 0;
            object dt = this.DataSource;
            for (int n = 0; n < RowCount; n++)
            {
                if (Rows[n].Cells["flaotMoney"].Value != null)
                {
                    string mstr = Rows[n].Cells["flaotMoney"].Value.ToString();
                    if (mstr != string.Empty)
                    {
                        msum = msum + double.Parse(mstr);
                    }
                }
            }
            return msum;
        }

        /// <summary>
        /// Same total as GetSumMoney but skipping the current row, giving what the other payment
        /// lines already cover; throws if there is no current cell.
        /// </summary>
        public double GetLeftSumMoney()
        {
            double msum = 0;
            object dt = this.DataSource;
            for (int n = 0; n < RowCount; n++)
            {
                if (n != this.CurrentCell.RowIndex)
                {
                    if (Rows[n].Cells["flaotMoney"].Value != null)
                    {
                        string mstr = Rows[n].Cells["flaotMoney"].Value.ToString();
                        if (mstr != string.Empty)
                        {
                            msum = msum + double.Parse(mstr);
                        }
                    }
                }
            }
            return msum;
        }

        #region 属性、方法定义
        
        //是否允许tab，以实现直接回车跳过Tab键失效功能
        public bool AllowTab
        {
            get { return mAllowTab; }
            set { mAllowTab = value; }
        }

        //是否允许增加汇款方式
        public bool AllowPlus
        {
            get { return mAllowPlus; }
            set { mAllowPlus = value; }
        }

        //应收金额
        public double OweMoney
        {
            get { return mOweMoney; }
            set { mOweMoney = value; }
        }

        //清除所有的金额信息
        public void ClearAllMoney()
        {
            // Sets every amount to integer 0, the current row's included.
            for (int n = 0; n < RowCount; n++)
            {
                this.Rows[n].Cells["flaotMoney"].Value = 0;
            }
        }

        //清除所有的数据信息
        public void ClearAll()
        {
            // Blanks the last two columns of each row by position, whatever their names.
            for (int n = 0; n < RowCount; n++)
            {
                this[ColumnCount - 2, n].Value = string.Empty;
                this[ColumnCount - 1, n].Value = string.Empty;
            }
        }

        #endregion 属性、方法定义
    }
}

/*
 * Drop-up list panel base class that holds the shared selection state and layout constants, and
 * defines empty hooks for derived list types to override. A derived class fills its rows in
 * LoadComboBoxRows and keeps the current row number in CurrentIdentification. It stores the chosen
 * value in ItemTagSelected and calls DropUp_MouseClick to report that value to
 * OnComboBoxRowsMouseClick subscribers. IsFromProcessCmdKey lets derived classes tell
 * keyboard-driven changes apart from mouse-driven ones.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Threading;
    using System.Windows.Forms;

    public class BaseComboBoxRows : UserControl
    {
        private IContainer components;
        /// <summary>
        /// Backing delegate for OnComboBoxRowsMouseClick, invoked only from DropUp_MouseClick.
        /// </summary>
        private ComboBoxRowsMouseClick comboBoxRowsMouseClick;
        private string itemTextSelected;
        private object itemTagSelected;
        private int currentIdentification;
        private LanguageType language;
        private bool isFromProcessCmdKey;

        public event ComboBoxRowsMouseClick OnComboBoxRowsMouseClick
        {
            add
            {
                // Lock-free subscribe: read the current delegate, build the combined one, and swap
                // it in only if the field still holds what was read; if another thread changed it
                // in between, CompareExchange returns the newer value and the loop retries with
                // it.
                ComboBoxRowsMouseClick click = this.comboBoxRowsMouseClick;
                ComboBoxRowsMouseClick click2 = null;
                do
                {
                    click2 = click;
                    ComboBoxRowsMouseClick click3 = (ComboBoxRowsMouseClick) Delegate.Combine(click2, value);
                    click = Interlocked.CompareExchange<ComboBoxRowsMouseClick>(ref this.comboBoxRowsMouseClick, click3, click2);
                }
                while (click != click2);
            }
            remove
            {
                // Same compare-and-swap retry loop as add, using Delegate.Remove to drop the
                // handler.
                ComboBoxRowsMouseClick click = this.comboBoxRowsMouseClick;
                ComboBoxRowsMouseClick click2 = null;
                do
                {
                    click2 = click;
                    ComboBoxRowsMouseClick click3 = (ComboBoxRowsMouseClick) Delegate.Remove(click2, value);
                    click = Interlocked.CompareExchange<ComboBoxRowsMouseClick>(ref this.comboBoxRowsMouseClick, click3, click2);
                }
                while (click != click2);
            }
        }

        public BaseComboBoxRows()
        {
            this.InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Hook for committing the current row, for example when Enter is pressed; the base does
        /// nothing.
        /// </summary>
        public virtual void CurrentItemEnter()
        {
        }

        /// <summary>
        /// Hook for moving the current row by one; isUp true means toward row 1.
        /// </summary>
        public virtual void CurrentItemUpOrDown(bool isUp)
        {
        }

        /// <summary>
        /// Reports the selection by passing this control and the current ItemTagSelected to
        /// subscribers; sender and e are not read, so derived classes call it with null arguments.
        /// </summary>
        protected void DropUp_MouseClick(object sender, MouseEventArgs e)
        {
            this.comboBoxRowsMouseClick(this, this.ItemTagSelected);
        }

        private void InitializeComponent()
        {
            base.SuspendLayout();
            base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            base.Name = "BaseComboBoxRows";
            base.Size = new System.Drawing.Size(0x160, 0x9e);
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Hook that builds one row per list entry; the base ignores all three arguments.
        /// </summary>
        public virtual void LoadComboBoxRows(RowTypeState typeState, List<object> list, LanguageType language)
        {
        }

        protected virtual void AddRowItem(object message, int identification)
        {
        }

        public virtual void MouseMouseWheel(MouseEventArgs e)
        {
        }

        public virtual void RowItemSelected_TextChanged(string text)
        {
        }

        protected virtual void SetCurrentIdentification(string currentControlName)
        {
        }

        protected virtual void SetRowItemStyle(string currentControlName)
        {
        }

        /// <summary>
        /// One-based number of the current row, matching the numeric suffix of that row's control
        /// name.
        /// </summary>
        protected int CurrentIdentification
        {
            get
            {
                return this.currentIdentification;
            }
            set
            {
                this.currentIdentification = value;
            }
        }

        /// <summary>
        /// Flag that derived classes set while a command key is processed and clear on mouse
        /// movement.
        /// </summary>
        public bool IsFromProcessCmdKey
        {
            get
            {
                return this.isFromProcessCmdKey;
            }
            set
            {
                this.isFromProcessCmdKey = value;
            }
        }

        public LanguageType Language
        {
            get
            {
                return this.language;
            }
            set
            {
                this.language = value;
            }
        }

        /// <summary>
        /// Fixed runs of spaces for padding text; ArialSpaces is longer than SongSpaces.
        /// </summary>
        protected string ArialSpaces
        {
            get
            {
                return "           ";
            }
        }

        protected object ItemTagSelected
        {
            get
            {
                return this.itemTagSelected;
            }
            set
            {
                this.itemTagSelected = value;
            }
        }

        protected string ItemTextSelected
        {
            get
            {
                return this.itemTextSelected;
            }
            set
            {
                this.itemTextSelected = value;
            }
        }

        /// <summary>
        /// Border width in pixels; derived rows are inset by this amount on each side.
        /// </summary>
        protected int RimThickness
        {
            get
            {
                return 1;
            }
        }

        /// <summary>
        /// Fixed at 6; not read anywhere in this class.
        /// </summary>
        protected int RowCountPerPage
        {
            get
            {
                return 6;
            }
        }

        /// <summary>
        /// Prefix for row control names. A row is named prefix + number, for example
        /// "ItemIdentification2", and derived classes parse that number back out of the name.
        /// </summary>
        protected string RowItemName
        {
            get
            {
                return "ItemIdentification";
            }
        }

        protected string SongSpaces
        {
            get
            {
                return "      ";
            }
        }
    }
}

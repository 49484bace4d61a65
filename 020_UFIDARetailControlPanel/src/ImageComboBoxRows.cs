/*
 * Drop-up list that shows one image row per language value and tracks which row is current.
 * LoadComboBoxRows sizes the panel, adds a PictureBox for each language through AddRowItem, and
 * highlights row 1. Mouse hover and Up/Down navigation both move the highlight through
 * SetCurrentIdentification and SetRowItemStyle, and they update SelectItemValue. A click or
 * CurrentItemEnter then raises the base click event with that value. ProcessCmdKey and MouseMove
 * toggle IsFromProcessCmdKey so that hover handling does not override a highlight chosen with the
 * keyboard.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;

    public class ImageComboBoxRows : BaseComboBoxRows
    {
        private IContainer components;
        /// <summary>
        /// Number of rows loaded; CurrentItemUpOrDown uses it as the upper bound for navigation.
        /// </summary>
        private int languageCount;

        public ImageComboBoxRows()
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
        /// Builds row number identification (starting at 1) as a PictureBox. Its width is the
        /// standard row width minus both borders, and its top is the border plus one row height per
        /// preceding row. Row 1 sits at y = 1, and row 3 sits at y = 1 + 2 × RowLabelHeight.
        /// </summary>
        protected override void AddRowItem(object message, int identification)
        {
            LanguageType tag = (LanguageType) message;
            PictureBox control = new PictureBox();
            control.BackColor = Color.White;
            control.Size = new Size(EveryRowData.StandardRowSize.Width - (2 * this.RimThickness), ComboBoxItemData.RowLabelHeight);
            control.Location = new Point(this.RimThickness, this.RimThickness + (ComboBoxItemData.RowLabelHeight * (identification - 1)));
            // The name must follow prefix + number, because Controls.Find and
            // SetCurrentIdentification locate rows by it.
            control.Name = this.RowItemName + identification.ToString();
            control.Image = LanguageTypeExtend.GetLanguageImage_Item(tag);
            // The language value travels in Tag, and the click and selection handlers read it back
            // by casting.
            control.Tag = tag;
            control.MouseClick += new MouseEventHandler(this.control_MouseClick);
            control.MouseMove += new MouseEventHandler(this.control_MouseMove);
            control.MouseEnter += new EventHandler(this.control_MouseEnter);
            base.Controls.Add(control);
        }

        private void control_MouseClick(object sender, MouseEventArgs e)
        {
            // Records the clicked language before raising the event, so subscribers receive this
            // row's value.
            this.SelectItemValue = (LanguageType) ((PictureBox) sender).Tag;
            this.DropUp_MouseClick(null, null);
        }

        private void control_MouseEnter(object sender, EventArgs e)
        {
            PictureBox control = sender as PictureBox;
            this.SetCurrentIdentification(control.Name);
            // Hover only restyles and reselects when the last input was not a command key. A
            // MouseEnter that arrives after keyboard navigation, without the pointer moving,
            // therefore leaves the keyboard highlight in place.
            if (!base.IsFromProcessCmdKey)
            {
                this.SetCurrentIdentification(control.Name);
                this.SetRowItemStyle(control.Name);
                this.SetRowSelectedContext(control);
            }
        }

        private void control_MouseMove(object sender, MouseEventArgs e)
        {
            // Any real pointer movement over a row hands control back to the mouse.
            base.IsFromProcessCmdKey = false;
        }

        /// <summary>
        /// Commits the current row: sets the selection from the row whose name ends in
        /// CurrentIdentification, then raises the click event. It requires LoadComboBoxRows to have
        /// created that row, because Find(...)[0] fails on an empty result.
        /// </summary>
        public override void CurrentItemEnter()
        {
            Control control = base.Controls.Find(this.RowItemName + base.CurrentIdentification.ToString(), false)[0];
            this.SetRowSelectedContext((PictureBox) control);
            this.DropUp_MouseClick(null, null);
        }

        public override void CurrentItemUpOrDown(bool isUp)
        {
            // Stays put at the ends: Up on row 1 and Down on row LanguageCount return without
            // change.
            if (isUp && base.CurrentIdentification.Equals(1))
            {
                return;
            }
            if (!isUp && base.CurrentIdentification.Equals(this.LanguageCount))
            {
                return;
            }
            // For example, current row 3 with isUp true gives 2, so the row named
            // "ItemIdentification2" becomes current, highlighted and selected.
            int identification = isUp ? (base.CurrentIdentification - 1) : (base.CurrentIdentification + 1);
            Control control = base.Controls.Find(this.RowItemName + identification.ToString(), false)[0];
            this.SetCurrentIdentification(control.Name);
            this.SetRowItemStyle(control.Name);
            this.SetRowSelectedContext((PictureBox) control);
        }

        private void InitializeComponent()
        {
            base.SuspendLayout();
            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.Name = "ImageComboBoxRows";
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Sizes the panel to fit every row plus the top and bottom border. With 3 languages the
        /// height is 3 × RowLabelHeight + 2 and the width is the standard row width. The border
        /// image is drawn at that size.
        /// </summary>
        public override void LoadComboBoxRows(RowTypeState typeState, List<object> list, LanguageType language)
        {
            int width = EveryRowData.StandardRowSize.Width;
            int height = (ComboBoxItemData.RowLabelHeight * list.Count) + (2 * base.RimThickness);
            base.Size = new Size(width, height);
            base.BackgroundImage = ImageCreated.CreateWithRectangleRim(base.Width, base.Height, ComboBoxRowsData.BackgroundColor, base.RimThickness, ComboBoxRowsData.RimColor);
            // The first entry is the default selection until the user hovers, navigates or clicks.
            this.SelectItemValue = (LanguageType) list[0];
            this.LanguageCount = list.Count;
            for (int i = 1; i <= list.Count; i++)
            {
                this.AddRowItem(list[i - 1], i);
            }
            // Row 1 starts as the current, highlighted row.
            if (list.Count > 0)
            {
                string currentControlName = base.RowItemName + "1";
                this.SetCurrentIdentification(currentControlName);
                this.SetRowItemStyle(currentControlName);
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Marks input as keyboard-driven before normal processing, so MouseEnter events raised
            // during it skip restyling.
            base.IsFromProcessCmdKey = true;
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Recovers the row number from a control name, for example "ItemIdentification4" gives 4.
        /// A name without a numeric suffix makes Convert.ToInt32 throw.
        /// </summary>
        protected override void SetCurrentIdentification(string currentControlName)
        {
            string str = currentControlName.Replace(base.RowItemName, string.Empty);
            base.CurrentIdentification = Convert.ToInt32(str);
        }

        protected override void SetRowItemStyle(string currentControlName)
        {
            // Clears the highlight image from the PictureBox rows, stopping at the first child
            // that is not a PictureBox.
            foreach (Control control in base.Controls)
            {
                PictureBox box = control as PictureBox;
                if (box == null)
                {
                    break;
                }
                if (box.BackgroundImage != null)
                {
                    box.BackgroundImage = null;
                }
            }
            // Highlights only the named row; an unknown name leaves every row unhighlighted.
            Control[] controlArray = base.Controls.Find(currentControlName, false);
            if (controlArray.Length != 0)
            {
                ((PictureBox) controlArray[0]).BackgroundImage = ComboBoxItemData.ComboBoxItem_Hight;
            }
        }

        private void SetRowSelectedContext(PictureBox control)
        {
            // The row's Tag holds its language, which becomes the reported selection.
            this.SelectItemValue = (LanguageType) control.Tag;
        }

        public int LanguageCount
        {
            get
            {
                return this.languageCount;
            }
            set
            {
                this.languageCount = value;
            }
        }

        /// <summary>
        /// Typed view over the base ItemTagSelected, which is the value DropUp_MouseClick reports;
        /// the getter casts, so ItemTagSelected must hold a LanguageType.
        /// </summary>
        public LanguageType SelectItemValue
        {
            get
            {
                return (LanguageType) base.ItemTagSelected;
            }
            set
            {
                base.ItemTagSelected = value;
            }
        }
    }
}

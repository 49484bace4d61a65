/*
 * Single panel row made of a logo PictureBox and a TextInputBox, whose look depends on its row
 * type and its position in a stack of rows. LoadRow is the setup entry point: it stores the type
 * and language and applies background, logo, size and rounded corners by dock position. It also
 * wires mouse and keyboard relays and switches the input between picture and text mode. Clicks
 * anywhere on the row mark it In and notify OnMouseClickInRow, and MouseClickNotMe restores the
 * Out style. Text, validation, key and wheel events from the input box are re-raised through this
 * control's own events.
 */
namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Threading;
    using System.Windows.Forms;

    public class RowBaseUserControl : UserControl
    {
        private IContainer components;
        /// <summary>
        /// Backing delegate for OnMouseClickInRow, invoked by MouseClickMe.
        /// </summary>
        private MouseClickInRow mouseClickInRow;
        private RowNameTextBoxValidating rowNameTextBoxValidating;
        private RowNameTextBoxValidated rowNameTextBoxValidated;
        private RowNameTextBoxTextChanged rowNameTextBoxTextChanged;
        private RowNameTextBoxMouseWheel rowNameTextBoxMouseWheel;
        private RowBaseNameTextBoxKeyDown rowNameTextBoxKeyDown;
        /// <summary>
        /// Child controls exposed to derived rows, which set the logo image and read or resize the
        /// input box.
        /// </summary>
        protected PictureBox RowLogo;
        protected TextInputBox RowName;
        /// <summary>
        /// Whether this row is the one last clicked; In after a click, Out after LoadRow or
        /// MouseClickNotMe.
        /// </summary>
        private RowMouseInOutState mouseInOutState;
        private RowTypeState state;
        private LanguageType language;
        private RowDockStopStyle dockStopStyle;

        public event MouseClickInRow OnMouseClickInRow
        {
            add
            {
                // Lock-free subscribe: combine with the value read, swap it in with
                // CompareExchange, and retry if another thread changed the field meanwhile. Every
                // event below uses the same pattern.
                MouseClickInRow row = this.mouseClickInRow;
                MouseClickInRow row2 = null;
                do
                {
                    row2 = row;
                    MouseClickInRow row3 = (MouseClickInRow) Delegate.Combine(row2, value);
                    row = Interlocked.CompareExchange<MouseClickInRow>(ref this.mouseClickInRow, row3, row2);
                }
                while (row != row2);
            }
            remove
            {
                MouseClickInRow row = this.mouseClickInRow;
                MouseClickInRow row2 = null;
                do
                {
                    row2 = row;
                    MouseClickInRow row3 = (MouseClickInRow) Delegate.Remove(row2, value);
                    row = Interlocked.CompareExchange<MouseClickInRow>(ref this.mouseClickInRow, row3, row2);
                }
                while (row != row2);
            }
        }

        public event RowBaseNameTextBoxKeyDown OnRowNameTextBoxKeyDown
        {
            add
            {
                RowBaseNameTextBoxKeyDown down = this.rowNameTextBoxKeyDown;
                RowBaseNameTextBoxKeyDown down2 = null;
                do
                {
                    down2 = down;
                    RowBaseNameTextBoxKeyDown down3 = (RowBaseNameTextBoxKeyDown) Delegate.Combine(down2, value);
                    down = Interlocked.CompareExchange<RowBaseNameTextBoxKeyDown>(ref this.rowNameTextBoxKeyDown, down3, down2);
                }
                while (down != down2);
            }
            remove
            {
                RowBaseNameTextBoxKeyDown down = this.rowNameTextBoxKeyDown;
                RowBaseNameTextBoxKeyDown down2 = null;
                do
                {
                    down2 = down;
                    RowBaseNameTextBoxKeyDown down3 = (RowBaseNameTextBoxKeyDown) Delegate.Remove(down2, value);
                    down = Interlocked.CompareExchange<RowBaseNameTextBoxKeyDown>(ref this.rowNameTextBoxKeyDown, down3, down2);
                }
                while (down != down2);
            }
        }

        public event RowNameTextBoxMouseWheel OnRowNameTextBoxMouseWheel
        {
            add
            {
                RowNameTextBoxMouseWheel wheel = this.rowNameTextBoxMouseWheel;
                RowNameTextBoxMouseWheel wheel2 = null;
                do
                {
                    wheel2 = wheel;
                    RowNameTextBoxMouseWheel wheel3 = (RowNameTextBoxMouseWheel) Delegate.Combine(wheel2, value);
                    wheel = Interlocked.CompareExchange<RowNameTextBoxMouseWheel>(ref this.rowNameTextBoxMouseWheel, wheel3, wheel2);
                }
                while (wheel != wheel2);
            }
            remove
            {
                RowNameTextBoxMouseWheel wheel = this.rowNameTextBoxMouseWheel;
                RowNameTextBoxMouseWheel wheel2 = null;
                do
                {
                    wheel2 = wheel;
                    RowNameTextBoxMouseWheel wheel3 = (RowNameTextBoxMouseWheel) Delegate.Remove(wheel2, value);
                    wheel = Interlocked.CompareExchange<RowNameTextBoxMouseWheel>(ref this.rowNameTextBoxMouseWheel, wheel3, wheel2);
                }
                while (wheel != wheel2);
            }
        }

        public event RowNameTextBoxTextChanged OnRowNameTextBoxTextChanged
        {
            add
            {
                RowNameTextBoxTextChanged changed = this.rowNameTextBoxTextChanged;
                RowNameTextBoxTextChanged changed2 = null;
                do
                {
                    changed2 = changed;
                    RowNameTextBoxTextChanged changed3 = (RowNameTextBoxTextChanged) Delegate.Combine(changed2, value);
                    changed = Interlocked.CompareExchange<RowNameTextBoxTextChanged>(ref this.rowNameTextBoxTextChanged, changed3, changed2);
                }
                while (changed != changed2);
            }
            remove
            {
                RowNameTextBoxTextChanged changed = this.rowNameTextBoxTextChanged;
                RowNameTextBoxTextChanged changed2 = null;
                do
                {
                    changed2 = changed;
                    RowNameTextBoxTextChanged changed3 = (RowNameTextBoxTextChanged) Delegate.Remove(changed2, value);
                    changed = Interlocked.CompareExchange<RowNameTextBoxTextChanged>(ref this.rowNameTextBoxTextChanged, changed3, changed2);
                }
                while (changed != changed2);
            }
        }

        public event RowNameTextBoxValidated OnRowNameTextBoxValidated
        {
            add
            {
                RowNameTextBoxValidated validated = this.rowNameTextBoxValidated;
                RowNameTextBoxValidated validated2 = null;
                do
                {
                    validated2 = validated;
                    RowNameTextBoxValidated validated3 = (RowNameTextBoxValidated) Delegate.Combine(validated2, value);
                    validated = Interlocked.CompareExchange<RowNameTextBoxValidated>(ref this.rowNameTextBoxValidated, validated3, validated2);
                }
                while (validated != validated2);
            }
            remove
            {
                RowNameTextBoxValidated validated = this.rowNameTextBoxValidated;
                RowNameTextBoxValidated validated2 = null;
                do
                {
                    validated2 = validated;
                    RowNameTextBoxValidated validated3 = (RowNameTextBoxValidated) Delegate.Remove(validated2, value);
                    validated = Interlocked.CompareExchange<RowNameTextBoxValidated>(ref this.rowNameTextBoxValidated, validated3, validated2);
                }
                while (validated != validated2);
            }
        }

        public event RowNameTextBoxValidating OnRowNameTextBoxValidating
        {
            add
            {
                RowNameTextBoxValidating validating = this.rowNameTextBoxValidating;
                RowNameTextBoxValidating validating2 = null;
                do
                {
                    validating2 = validating;
                    RowNameTextBoxValidating validating3 = (RowNameTextBoxValidating) Delegate.Combine(validating2, value);
                    validating = Interlocked.CompareExchange<RowNameTextBoxValidating>(ref this.rowNameTextBoxValidating, validating3, validating2);
                }
                while (validating != validating2);
            }
            remove
            {
                RowNameTextBoxValidating validating = this.rowNameTextBoxValidating;
                RowNameTextBoxValidating validating2 = null;
                do
                {
                    validating2 = validating;
                    RowNameTextBoxValidating validating3 = (RowNameTextBoxValidating) Delegate.Remove(validating2, value);
                    validating = Interlocked.CompareExchange<RowNameTextBoxValidating>(ref this.rowNameTextBoxValidating, validating3, validating2);
                }
                while (validating != validating2);
            }
        }

        public RowBaseUserControl()
        {
            this.InitializeComponent();
            this.RowLogo.BackColor = Color.FromArgb(250, 252, 254);
        }

        /// <summary>
        /// Routes clicks on the row itself, the logo, and both the label and text box inside
        /// RowName to MouseClickMe, so a click anywhere on the row counts. Derived rows override
        /// this to include their extra controls.
        /// </summary>
        protected virtual void AddMouseClickMeEvent()
        {
            base.MouseClick += new MouseEventHandler(this.MouseClickMe);
            this.AddMouseClickMeInAControlEvent(this.RowLogo);
            this.AddMouseClickMeInAControlEvent(this.RowName.RowNameLabel);
            this.AddMouseClickMeInAControlEvent(this.RowName.RowNameTextBox);
        }

        protected void AddMouseClickMeInAControlEvent(Control control)
        {
            control.MouseClick += new MouseEventHandler(this.MouseClickMe);
        }

        /// <summary>
        /// Gives the label the slice of this row's background image that lies under it, taken at
        /// its location and size, so it blends with the background. The background must already be
        /// set and the label already placed.
        /// </summary>
        protected void CutAndLoadEveryButtonBackgroundImage(Label control)
        {
            control.BackgroundImage = UserDefinedImage.Create().CutImage(base.BackgroundImage, control.Location.X, control.Location.Y, control.Width, control.Height);
        }

        protected void CutAndLoadEveryButtonBackgroundImage(PictureBox control)
        {
            control.BackgroundImage = UserDefinedImage.Create().CutImage(base.BackgroundImage, control.Location.X, control.Location.Y, control.Width, control.Height);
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
        /// Text and image are read from and written to RowName; this row keeps no copy.
        /// </summary>
        public virtual string GetText()
        {
            return this.RowName.GetText();
        }

        public Image GetImage()
        {
            return this.RowName.GetImage();
        }

        /// <summary>
        /// Call after DockStopStyle is set, because LoadRowStyle reads it. State is assigned first
        /// for the same reason, since the logo choice depends on it. Handlers are added, not
        /// replaced, on each call.
        /// </summary>
        public virtual void LoadRow(RowTypeState state, LanguageType language)
        {
            this.State = state;
            this.Language = language;
            this.MouseInOutState = RowMouseInOutState.Out;
            this.LoadRowStyle();
            this.AddMouseClickMeEvent();
            this.RowName.RowNameTextBox.MouseWheel += new MouseEventHandler(this.RowNameTextBox_MouseWheel);
            this.RowName.OnRowNameTextBoxKeyDown += new RowNameTextBoxKeyDown(this.RowName_OnRowNameTextBoxKeyDown);
            // Language rows show a picture in the input box; every other type shows a text box.
            if (this.State == RowTypeState.Language)
            {
                this.RowName.SetState(TextInputBoxState.PictureBox);
            }
            else
            {
                this.RowName.SetState(TextInputBoxState.TextBox);
            }
            // Account, Date and Language rows cannot be edited by typing.
            if (((this.State == RowTypeState.Account) || (this.State == RowTypeState.Date)) || (this.State == RowTypeState.Language))
            {
                this.RowName.ReadOnly = true;
            }
            // Passes the row type to the text box as its context.
            this.RowName.RowNameTextBox.Context = this.State;
        }

        /// <summary>
        /// Background and size come from the dock position, and the logo comes from the row type.
        /// Language rows keep whatever logo was set directly, since this method never touches it.
        /// The region is rebuilt last so it uses the new size.
        /// </summary>
        public virtual void LoadRowStyle()
        {
            base.BackgroundImage = RowBackgroundImange.GetRowBackgroundImange(this.DockStopStyle);
            if (this.State != RowTypeState.Language)
            {
                this.RowLogo.Image = RowLogoImage.GetRowLogoImage(this.State);
            }
            base.Size = RowSize.GetRowSize(this.DockStopStyle);
            this.LoadThisRowBackGroundRoundStyle();
        }

        public void LoadThisRowBackGroundRoundStyle()
        {
            // Top and Bottom round those corners, while Middle and any other value stay square.
            RoundStyle roundStyle = RoundStyle.None;
            switch (this.DockStopStyle)
            {
                case RowDockStopStyle.Middle:
                    roundStyle = RoundStyle.None;
                    break;

                case RowDockStopStyle.Top:
                    roundStyle = RoundStyle.Top;
                    break;

                case RowDockStopStyle.Bottom:
                    roundStyle = RoundStyle.Bottom;
                    break;
            }
            Rectangle rect = new Rectangle(0, 0, base.Width, base.Height);
            // Clips the control to a rectangle of its current size with corner radius 10 on the
            // chosen sides.
            RegionHelper.CreateRegion(this, rect, 10, roundStyle);
        }

        /// <summary>
        /// Called on rows that were not clicked; only a row currently In is reset, so Out rows are
        /// not redrawn needlessly.
        /// </summary>
        public virtual void MouseClickNotMe()
        {
            if (this.MouseInOutState == RowMouseInOutState.In)
            {
                this.MouseInOutState = RowMouseInOutState.Out;
                this.LoadRowStyle();
            }
        }

        /// <summary>
        /// Marks the row In and tells subscribers, passing the state name as text, for example
        /// "In".
        /// </summary>
        protected void MouseClickMe(object sender, MouseEventArgs e)
        {
            this.MouseInOutState = RowMouseInOutState.In;
            this.mouseClickInRow(this, this.MouseInOutState.ToString());
        }

        /// <summary>
        /// Lays out the logo at the left and the input box to its right. Text-changed and validated
        /// relays are wired here, while key-down and wheel relays are wired in LoadRow.
        /// </summary>
        private void InitializeComponent()
        {
            this.RowLogo = new PictureBox();
            this.RowName = new TextInputBox();
            ((ISupportInitialize) this.RowLogo).BeginInit();
            base.SuspendLayout();
            this.RowLogo.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            this.RowLogo.BackColor = Color.FromArgb(250, 252, 254);
            this.RowLogo.Location = new Point(0x10, 9);
            this.RowLogo.Name = "RowLogo";
            this.RowLogo.Size = new Size(0x10, 0x10);
            this.RowLogo.SizeMode = PictureBoxSizeMode.StretchImage;
            this.RowLogo.TabIndex = 2;
            this.RowLogo.TabStop = false;
            this.RowName.Anchor = AnchorStyles.Right | AnchorStyles.Left;
            this.RowName.BackColor = Color.FromArgb(250, 252, 254);
            this.RowName.Font = new Font("微软雅黑", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 0x86);
            this.RowName.Location = new Point(0x2b, 10);
            this.RowName.Margin = new Padding(4, 5, 4, 5);
            this.RowName.Name = "RowName";
            this.RowName.ReadOnly = false;
            this.RowName.Size = new Size(0x10a, 14);
            this.RowName.TabIndex = 1;
            this.RowName.TabStop = false;
            this.RowName.OnRowNameTextBoxTextChanged += new RowNameTextBoxTextChanged(this.RowName_OnRowNameTextBoxTextChanged);
            this.RowName.OnRowNameTextBoxValidated += new RowNameTextBoxValidated(this.RowName_OnRowNameTextBoxValidated);
            base.AutoScaleDimensions = new SizeF(6f, 12f);
            base.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.FromArgb(250, 252, 254);
            base.Controls.Add(this.RowName);
            base.Controls.Add(this.RowLogo);
            base.Name = "RowBaseUserControl";
            base.Size = new Size(0x160, 0x24);
            ((ISupportInitialize) this.RowLogo).EndInit();
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Swaps in the highlighted logo for the current type; Language rows keep their own logo.
        /// </summary>
        public void RowLogoHight()
        {
            if (this.State != RowTypeState.Language)
            {
                this.RowLogo.Image = RowLogoImage.GetRowHightLogoImage(this.State);
            }
        }

        /// <summary>
        /// Re-raises the input box's key press with this row as sender, only when someone has
        /// subscribed.
        /// </summary>
        private void RowName_OnRowNameTextBoxKeyDown(Keys keyData)
        {
            if (this.rowNameTextBoxKeyDown != null)
            {
                this.rowNameTextBoxKeyDown(this, keyData);
            }
        }

        private void RowName_OnRowNameTextBoxTextChanged(object sender, EventArgs e)
        {
            // Recolors the text before notifying subscribers, so they see the updated color.
            this.RowName_TextChanged(sender, e);
            if (this.rowNameTextBoxTextChanged != null)
            {
                // The original sender, the TextInputBox, is forwarded rather than this row.
                this.rowNameTextBoxTextChanged(sender, e);
            }
        }

        private void RowName_OnRowNameTextBoxValidated(object sender, EventArgs e)
        {
            if (this.rowNameTextBoxValidated != null)
            {
                this.rowNameTextBoxValidated(sender, e);
            }
        }

        private void RowName_OnRowNameTextBoxValidating(object sender, CancelEventArgs e)
        {
            if (this.rowNameTextBoxValidating != null)
            {
                this.rowNameTextBoxValidating(sender, e);
            }
        }

        /// <summary>
        /// Empty text is drawn in the watermark color and any other text in the normal text color;
        /// sender must be a TextInputBox.
        /// </summary>
        protected virtual void RowName_TextChanged(object sender, EventArgs e)
        {
            Color fontColor = ((TextInputBox) sender).GetText().Equals(string.Empty) ? EveryRowData.RowColor.TextWatermarkColor : EveryRowData.RowColor.TextColor;
            this.RowName.SetFontColor(fontColor);
        }

        private void RowNameTextBox_MouseWheel(object sender, MouseEventArgs e)
        {
            if (this.rowNameTextBoxMouseWheel != null)
            {
                this.rowNameTextBoxMouseWheel(sender, e);
            }
        }

        /// <summary>
        /// Changes only the width, keeping the input box's current height.
        /// </summary>
        protected void SetRowNameWidth(int width)
        {
            this.RowName.Size = new Size(width, this.RowName.Height);
        }

        public virtual void SetSelectAll()
        {
            this.RowName.SetSelectAll();
        }

        public virtual void SetFocus()
        {
            this.RowName.SetFocus();
        }

        /// <summary>
        /// Operator, Password, Account and Squad rows pass true to SetFontAndWatermark; every other
        /// type passes false.
        /// </summary>
        public virtual void SetFont(FontFamily fontFamily)
        {
            switch (this.State)
            {
                case RowTypeState.Operator:
                case RowTypeState.Password:
                case RowTypeState.Account:
                case RowTypeState.Squad:
                    this.RowName.SetFontAndWatermark(fontFamily, true);
                    break;

                default:
                    this.RowName.SetFontAndWatermark(fontFamily, false);
                    break;
            }
        }

        public virtual void SetText(string text)
        {
            this.RowName.SetText(text);
        }

        public void SetImage(Image image)
        {
            this.RowName.SetImage(image);
        }

        public void SetWatermarkContext(string text)
        {
            this.RowName.SetWatermarkText(text);
        }

        /// <summary>
        /// Returns a new list holding the logo and the input box, in that order.
        /// </summary>
        protected List<Control> GetControls()
        {
            List<Control> list = new List<Control>();
            list.Add(this.RowLogo);
            list.Add(this.RowName);
            return list;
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

        public RowDockStopStyle DockStopStyle
        {
            get
            {
                return this.dockStopStyle;
            }
            set
            {
                this.dockStopStyle = value;
            }
        }

        public RowMouseInOutState MouseInOutState
        {
            get
            {
                return this.mouseInOutState;
            }
            set
            {
                this.mouseInOutState = value;
            }
        }

        /// <summary>
        /// Passes straight through to RowName, so the row holds no separate flag.
        /// </summary>
        public bool ReadOnly
        {
            get
            {
                return this.RowName.ReadOnly;
            }
            set
            {
                this.RowName.ReadOnly = value;
            }
        }

        /// <summary>
        /// Read by LoadRow, LoadRowStyle, RowLogoHight and SetFont; changing it later has no effect
        /// until one of those runs again.
        /// </summary>
        public RowTypeState State
        {
            get
            {
                return this.state;
            }
            set
            {
                this.state = value;
            }
        }
    }
}

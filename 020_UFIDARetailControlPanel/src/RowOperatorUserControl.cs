/*
 * A login row that adds a remember-me tick box and a read-only caption to the drop-down row. The
 * tick state is kept in the picture box's Tag as boxed 0 or 1, and the shown image is swapped to
 * match. IsRememberMe, GetCheck and the click handler all read or write that Tag. The constructor,
 * LoadRow and LoadLanguage each set the name field's width so it ends 12 px left of the tick box.
 * LoadLanguage places the caption and the box from the row's current Width and Height.
 */
namespace UFIDA.Retail.ControlPanel {
  using System;
  using System.Windows.Forms;
  using System.ComponentModel;
  using System.Drawing;

  public class RowOperatorUserControl : RowDropDownUserControl {

    /// <summary>
    /// Only stored and returned through Modified; nothing in this class sets it.
    /// </summary>
    private bool modified;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.PictureBox RowCheck;
    private System.Windows.Forms.TextBox RowRememberMeTextBox;

    
    public RowOperatorUserControl() {
      this.InitializeComponent();
      RowCheck.BackColor = EveryRowData.RowColor.BackGroundColor;
      RowRememberMeTextBox.BackColor = EveryRowData.RowColor.BackGroundColor;
      SetRowNameWidth(RowCheck.Location.X - 12 - RowName.Location.X);
    }

    public void SetState(TextInputBoxState state) {
      RowName.SetState(state);
    }
    /// <summary>
    /// Trims both ends of the base text, so "  admin " gives "admin".
    /// </summary>
    public override string GetText() {
      return base.GetText().Trim();
    }

    public bool IsRememberMe {
      get {
        // The designer never sets Tag, so it starts as null; the getter seeds it to 0, which reads
        // as unticked.
        if (RowCheck.Tag == null) {
          RowCheck.Tag = 0;
        }
        return RowCheck.Tag.Equals(1);
      }
      set {
        if (RowCheck.Tag == null) {
          RowCheck.Tag = 0;
        }
        RowCheck.Tag = (value ? 1 : 0);
        RowCheck.Image = value ? CheckBoxImage.CheckBox_Hight : CheckBoxImage.CheckBox;
      }
    }

    public bool GetCheck() {
      // Convert.ToInt32 turns a null Tag into 0, so this reads as unticked without seeding Tag.
      return Convert.ToInt32(RowCheck.Tag) == 1;
    }

    public  override void LoadRow(RowTypeState state, LanguageType language) {
      base.LoadRow(state, language);
      // LoadRow gives the row its size. Where the font scales the designer layout (under Mono),
      // that size shrinks the anchored name field but not the tick box's position, so the width
      // the constructor set is set again.
      SetRowNameWidth(RowCheck.Location.X - 12 - RowName.Location.X);
      RowCheck.MouseClick += new MouseEventHandler(RowCheck_MouseClick);
      // The tick box's art is a blank placeholder of 1 pixel: its text ticks it as well.
      RowRememberMeTextBox.MouseClick += new MouseEventHandler(RowCheck_MouseClick);
    }

    /// <summary>
    /// Only a Tag of boxed int 0 counts as unticked; any other value unticks the box. The click is
    /// then passed to MouseClickMe with its original sender.
    /// </summary>
    private void RowCheck_MouseClick(object sender, MouseEventArgs e) {
      PictureBox currentRowCheck = RowCheck;
      if (currentRowCheck.Tag.Equals(0)) {
        RowCheck.Image = CheckBoxImage.CheckBox_Hight;
        //设置当前选择对象
        currentRowCheck.Tag = 1;
      }
      else {
        RowCheck.Image = CheckBoxImage.CheckBox;
        //设置当前选择对象
        currentRowCheck.Tag = 0;
      }
      MouseClickMe(sender, e);
    }

    /// <summary>
    /// Also registers the tick box with the base class's click forwarding.
    /// </summary>
    protected override void AddMouseClickMeEvent() {
      base.AddMouseClickMeEvent();
      AddMouseClickMeInAControlEvent(RowCheck);
    }

    public void LoadLanguage() {
      RowRememberMeTextBox.Text = UFIDA_Retail_ControlPanel.RES_STR_CONTROL_frmLogin_chkRememberMe_Text;
      // Where the font scales the designer layout (under Mono), the row's size set back leaves the
      // anchored text 0 px wide. The text takes its measured size and ends where the designer ends
      // it (39 px from the row's right); the tick box and the name field stand left of it.
      RowRememberMeTextBox.Size = TextRenderer.MeasureText(RowRememberMeTextBox.Text, RowRememberMeTextBox.Font);
      // Example: Width 330 and a caption measured 48 px wide give X = 330 - 39 - 48 = 243, so the
      // box lands at 243 - 24 = 219. With Height 34 and a box 16 px high, the box's Y is (34 - 16)
      // / 2 = 9.
      RowRememberMeTextBox.Location = new Point(Width - 39 - RowRememberMeTextBox.Width, (Height - RowRememberMeTextBox.Height) / 2);
      RowCheck.Location = new Point(RowRememberMeTextBox.Left - 24, (Height - RowCheck.Height) / 2);
      SetRowNameWidth(RowCheck.Location.X - 12 - RowName.Location.X);
    }

    public bool Modified {
      get { return modified; }
      set { modified = value; }
    }

    #region 组件设计器生成的代码
    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing"></param>
    protected override void Dispose(bool disposing) {
      if (disposing && components != null) {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    /// <summary>
    /// The tick box's image is read from RowPasswordUserControl's resource file, not this class's.
    /// </summary>
    private void InitializeComponent() {
      ComponentResourceManager resources = new ComponentResourceManager(typeof(RowPasswordUserControl));
      this.RowCheck = new PictureBox();
      this.RowRememberMeTextBox = new TextBox();
      ((System.ComponentModel.ISupportInitialize)(this.RowLogo)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.RowCheck)).BeginInit();
      this.SuspendLayout();
      // 
      // RowLogo
      // 
      this.RowLogo.Image = global::UFIDA.Retail.ControlPanel.Properties.Resources.user;     
      // 
      // RowCheck
      // 
      this.RowCheck.Anchor = AnchorStyles.Left | AnchorStyles.Right;
      this.RowCheck.BackColor = System.Drawing.Color.FromArgb(250, 252, 254);
      this.RowCheck.Image = ((System.Drawing.Image)(resources.GetObject("RowCheck.Image")));
      this.RowCheck.Location = new System.Drawing.Point(249, 9);
      this.RowCheck.Name = "RowCheck";
      this.RowCheck.Size = new System.Drawing.Size(16, 16);
      this.RowCheck.SizeMode = PictureBoxSizeMode.AutoSize;
      this.RowCheck.TabIndex = 4;
      this.RowCheck.TabStop = false;
      // 
      // RowUpdatePasswordTextBox
      // 
      this.RowRememberMeTextBox.Anchor = AnchorStyles.Left | AnchorStyles.Right;
      this.RowRememberMeTextBox.BackColor = System.Drawing.Color.FromArgb(250, 252, 254);
      this.RowRememberMeTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.RowRememberMeTextBox.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Regular,
        System.Drawing.GraphicsUnit.Point, ((byte)(134)));
      this.RowRememberMeTextBox.ForeColor = System.Drawing.Color.FromArgb(116, 119, 121);
      this.RowRememberMeTextBox.Location = new System.Drawing.Point(273, 10);
      this.RowRememberMeTextBox.Name = "RowUpdatePasswordTextBox";
      this.RowRememberMeTextBox.ReadOnly = true;
      this.RowRememberMeTextBox.Size = new System.Drawing.Size(40, 16);
      this.RowRememberMeTextBox.TabIndex = 2;
      this.RowRememberMeTextBox.TabStop = false;
      
      // 
      // RowOperatorUserControl
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.RowCheck);
      this.Controls.Add(this.RowRememberMeTextBox);
      this.Name = "RowOperatorUserControl";
      this.Controls.SetChildIndex(this.RowLogo, 0);
      this.Controls.SetChildIndex(this.RowName, 0);
      this.Controls.SetChildIndex(this.RowCheck, 0);
      this.Controls.SetChildIndex(this.RowRememberMeTextBox, 0);
      ((System.ComponentModel.ISupportInitialize)(this.RowLogo)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.RowCheck)).EndInit();
      this.ResumeLayout(false);

    }
    #endregion
  }
}

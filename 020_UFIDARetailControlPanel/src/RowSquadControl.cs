namespace UFIDA.Retail.ControlPanel
{
    using System.Windows.Forms;

    /// <summary>
    /// The shift row of the login: a drop-down of the shifts, its logo set by LoadRowStyle.
    /// </summary>
    public class RowSquadControl : RowDropDownUserControl
    {
        public RowSquadControl()
        {
            base.AutoScaleMode = AutoScaleMode.Font;
        }

        public override string GetText()
        {
            return base.GetText().Trim();
        }
    }
}

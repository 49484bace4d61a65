/*
 * Holds shared images and settings for the login window and its lists. The bitmaps are read-only
 * static fields loaded from the project resources: three states for each login-window button, plus
 * one combo-box highlight. Beside them sit a combo row height and integer image indexes for the
 * business menu, which are plain static fields. Each class's static fields are set when that class
 * is first used.
 */
namespace UFIDA.Retail.ControlPanel {
  using System.Windows.Forms;

  #region 登陆主窗口按钮图片
  /// <summary>
  /// Each nested class below holds one button's three bitmaps, in the same order of resting,
  /// hovered and pressed.
  /// </summary>
  internal class LoginFormButtonImage {
    #region 登陆按钮
    public static class LoginButton {
      //正常
      public static readonly System.Drawing.Bitmap Inter = Properties.Resources.login_btn; 
      //鼠标移上
      public static readonly System.Drawing.Bitmap Inter_Hover = Properties.Resources.login_btn_hover; 
      //鼠标点击按下不松开
      public static readonly System.Drawing.Bitmap Inter_Click = Properties.Resources.login_btn_click; 
    }
    #endregion

    #region 关闭按钮
    public static class CloseButton {
      public static readonly System.Drawing.Bitmap Close = Properties.Resources.close;
      public static readonly System.Drawing.Bitmap Close_Hover = Properties.Resources.close_hover;
      public static readonly System.Drawing.Bitmap Close_Click = Properties.Resources.close_click;
    }
    #endregion

    #region 帮助按钮
    public static class HelpButton {
      public static readonly System.Drawing.Bitmap Help = Properties.Resources.help;
      public static readonly System.Drawing.Bitmap Help_Hover = Properties.Resources.help_hover;
      public static readonly System.Drawing.Bitmap Help_Click = Properties.Resources.help_click;
    }
    #endregion
  }
  #endregion

  /// <summary>
  /// RowLabelHeight is not readonly, so any caller can reassign it, and the new value applies
  /// everywhere it is read.
  /// </summary>
  internal class ComboBoxItemData {
    //下拉列表项高度
    public static int RowLabelHeight = 26;

    //悬浮在列表项上的线条颜色
    public static readonly System.Drawing.Bitmap ComboBoxItem_Hight = Properties.Resources.dropdownselect_hi;
  }

  /// <summary>
  /// Five consecutive indexes, 0 to 4, none readonly, so any caller can change them at run time.
  /// </summary>
  public class BusinessMenuImages {
    public static int Root = 0;
    public static int SelectedRoot = 1;
    public static int Folder = 2;
    public static int SelectedFolder = 3;
    public static int Leaf = 4;
  }
}

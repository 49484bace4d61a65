/*
 * Static helpers that style the retail screen's custom controls: they load button images from
 * disk, set fonts, colours and sizes, and pick button dimensions from the primary screen's working
 * area. The image-based setters share GetImage, so a missing or unreadable file stops the styling
 * call with an exception naming the image. The methods hold no state and can be called in any
 * order; each one overwrites only the properties it sets.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt {
  /// <summary>
  /// 《销售界面修改》
  /// 处理按钮样式显示
  /// </summary>
  public class RetailTools {

    /// <summary>
    /// Resolves the name against an Images folder beside the startup directory, e.g. startup folder
    /// App\bin and name a.png give App\Images\a.png. A null or empty name returns null. Any
    /// failure, such as a missing file or bad image data, is rethrown as a plain Exception carrying
    /// the name, and the original exception is dropped.
    /// </summary>
    public static Image GetImage(string ImageName) {
      try {
        Image Result = null;
        if (!string.IsNullOrEmpty(ImageName)) {
          DirectoryInfo dr = new DirectoryInfo(Application.StartupPath);
          string conPath = System.IO.Path.Combine(System.IO.Path.Combine(dr.Parent.FullName, "Images"), ImageName);
          Result = new Bitmap(conPath);
          return Result;
        }
        return Result;
      }
      catch (Exception) {
        throw new Exception(string.Format("图片{0}无法读取！请检查图片！", ImageName));
      }
    }

    /// <summary>
    /// Each image argument is skipped when it is an empty string; null is not accepted, because
    /// Equals is called on it. A background image also resizes the button to that image's exact
    /// pixel size.
    /// </summary>
    public static void SetBtnStyle(ref UControlShortCutNew btn, string imageName,
      string backImage,
      string mousedownImage, Color fontColor) {

      Image newImage;
      if (!imageName.Equals("")) {
        newImage = GetImage(imageName);
        btn.Image = newImage;
      }
      if (!backImage.Equals("")) {
        newImage = GetImage(backImage);
        btn.BackgroundImage = newImage;
        btn.Size = new Size(newImage.Width, newImage.Height);
      }
      if (!mousedownImage.Equals("")) {
        newImage = GetImage(mousedownImage);
        btn.MouseDownBackgroundImage = newImage;
      }
      btn.ForeColor = fontColor;
    }

    public static void SetBtnStyle(ref UButton btn, string imageName, string backImage,
              string mousedownImage, Color fontColor) {
      Image newImage;
      if (!imageName.Equals("")) {
        newImage = GetImage(imageName);
        btn.Image = newImage;
      }
      if (!backImage.Equals("")) {
        newImage = GetImage(backImage);
        btn.BackgroundImage = newImage;
        btn.Size = new Size(newImage.Width, newImage.Height);
      }
      if (!mousedownImage.Equals("")) {
        newImage = GetImage(mousedownImage);
        btn.MouseDownBackgroundImage = newImage;
      }

      btn.ForeColor = fontColor;
    }



    /// <summary>
    /// Here the background image only supplies the button's size; the look comes from the border,
    /// back and mouse-down colours set below.
    /// </summary>
    public static void SetBtnMethod(ref UControlShortCutNew btn, string imageName,
              string backImage, string mousedownImage, Color fontColor, Color borderColor,
              Color backColor, Color mouseDownBackColor) {
      Image newImage;
      if (!imageName.Equals("")) {
        newImage = GetImage(imageName);
        btn.Image = newImage;
      }
      if (!backImage.Equals(""))
      {
        newImage = GetImage(backImage);
        btn.Size = new Size(newImage.Width, newImage.Height);
      }

      if (!mousedownImage.Equals("")) {
        newImage = GetImage(mousedownImage);
      }
      btn.ForeColor = fontColor;
      btn.BorderColor = borderColor;
      btn.BackColor = backColor;
      btn.MouseDownBackColor = mouseDownBackColor;

    }



    /// <summary>
    /// The size is read before the fonts change and written back afterwards, so the control keeps
    /// its layout size whatever the new fonts do to it.
    /// </summary>
    public static void SetRefControlType(ref URefControl Control) {
      int width = Control.Width;
      int height = Control.Height;
      Control.IsTouchPanelStyle = true;
      Control.Font = new Font("微软雅黑", 10.5f,
        System.Drawing.FontStyle.Bold, GraphicsUnit.Point);
      Control.lblCaption.Font = new Font("宋体", 10.5f, System.Drawing.FontStyle.Bold,
        System.Drawing.GraphicsUnit.Point);
      ((Control)Control).ForeColor = Color.Black;
      Control.lblCaption.ForeColor = Color.Black;
      Control.Width = width;
      Control.Height = height;
    }
    /// <summary>
    /// 设置Label样式
    /// </summary>
    /// <returns></returns>
    public static Font SetWordsFont() {
      Font f = new Font("微软雅黑", 9, System.Drawing.FontStyle.Bold, GraphicsUnit.Point);
      return f;
    }
    /// <summary>
    /// 设置按钮样式
    /// </summary>
    /// <returns></returns>
    public static Font SetBtnFont() {
      Font f = new Font("微软雅黑", 10.5f, System.Drawing.FontStyle.Bold, GraphicsUnit.Point);
      return f;
    }

    public static void SetLabelInfoStyle(ref UControlLabelInfo LabelInfo) {
      LabelInfo.Font = SetWordsFont();
      LabelInfo.ForeColor = System.Drawing.Color.Black;
    }

    public static void SetLabelControlType(ref UFIDA.Retail.Components.NewControls.ULabelControl Control) {
      Control.Font = new Font("微软雅黑", 10.5f, System.Drawing.FontStyle.Bold, GraphicsUnit.Point);
      ((Control)Control).ForeColor = Color.Black;
    }

    /// <summary>
    /// Small size 73x35 is used when the working area is at most 600 high, or at least 1024 wide
    /// and at most 800 high. For example, 1366x728 gives the small size and 1920x1040 the large
    /// one, 78x38. The font is the same in both branches.
    /// </summary>
    public static void SetBtnFontAndSize(UControlShortCutNew myShortCut) {
      if ((Screen.PrimaryScreen.WorkingArea.Height <= 600)
          || ((Screen.PrimaryScreen.WorkingArea.Width >= 1024)
          && Screen.PrimaryScreen.WorkingArea.Height <= 800)) {

        myShortCut.Size = new Size(73, 35);
        myShortCut.Font = new System.Drawing.Font("微软雅黑", 10.5f, System.Drawing.FontStyle.Bold,
          System.Drawing.GraphicsUnit.Point, ((byte)(134)));

      }
      else {
        myShortCut.Size = new Size(78, 38);
        myShortCut.Font = new System.Drawing.Font("微软雅黑", 10.5f, System.Drawing.FontStyle.Bold,
          System.Drawing.GraphicsUnit.Point, ((byte)(134)));

      }

      myShortCut.IsRoundCorner = true;
    }

    public static void SetUTouchPanelFont(UControlShortCutNew myShortCut) {
      // On non-touch screens the caption and key text move into Title, joined by ",,,", e.g. Text
      // "Pay" and KeyText "F5" give "Pay,,,F5". Text and tooltip are then cleared.
      if (!SysPara.GetBoolean("IsTouchPanel")) {
        myShortCut.TitleFont = new Font("宋体", 10, System.Drawing.FontStyle.Bold,
              System.Drawing.GraphicsUnit.Point, ((byte)(134)));
        myShortCut.Title = myShortCut.Text + ",,," + myShortCut.KeyText;
        myShortCut.Text = "";
        myShortCut.ToolTips = "";
      }
    }

    public static void SetBtnColor(ref UControlShortCutNew btn, Color fontColor, Color borderColor,
      Color backColor, Color mouseDownForeColor, Color mouseDownBorderColor,
      Color mouseDownBackColor, Color disableBackColor) {
      btn.ForeColor = fontColor;
      btn.BorderColor = borderColor;
      btn.BackColor = backColor;
      btn.MouseDownForeColor = mouseDownForeColor;
      btn.MouseDownBorderColor = mouseDownBorderColor;
      btn.MouseDownBackColor = mouseDownBackColor;
      btn.DisableBackColor = disableBackColor;
    }

    /// <summary>
    /// Same as SetBtnColor, except that the disabled back, border and fore colours are fixed
    /// values.
    /// </summary>
    public static void SetBtnColorNew(ref UControlShortCutNew btn, Color fontColor, Color borderColor,
      Color backColor, Color mouseDownForeColor, Color mouseDownBorderColor,
      Color mouseDownBackColor, Color disableBackColor) {
      btn.ForeColor = fontColor;
      btn.BorderColor = borderColor;
      btn.BackColor = backColor;
      btn.MouseDownForeColor = mouseDownForeColor;
      btn.MouseDownBorderColor = mouseDownBorderColor;
      btn.MouseDownBackColor = mouseDownBackColor;
      btn.DisableBackColor = Color.FromArgb(216, 229, 242);
      btn.DisableBorderColor = Color.FromArgb(216, 229, 242);
      btn.DisabledForeColor = Color.FromArgb(173, 173, 173);

    }
  }
}

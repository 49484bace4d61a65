/*
 * Sizes shortcut buttons and their font in proportion to the current screen, using 1280x1024 as
 * the reference resolution.
 */
using System;
using System.Drawing;
namespace UFIDA.Retail.RetailReceipt.Styles
{

	/// <summary>
	/// Summary description for ShortCutStyle.
	/// </summary>
	public class ShortCutStyle:ButtonStyle
	{
		public ShortCutStyle()
		{
			int nCurWidth,nCurHeight;
			Rectangle rec=CurScreenRec;
			nCurWidth=rec.Width;
			nCurHeight=rec.Height;
			// For example, on 1920x1080 the width is 1920/1280*64 = 96 and the height is
			// 1080/1024*48 ≈ 50.6, rounded to 51; the font scales by the width ratio only.
			ButtonWidth=Convert.ToInt32((double)nCurWidth/1280d*64d);
			ButtonHeight=Convert.ToInt32((double)nCurHeight/1024d*48d);			
			DefaultStartColor=Color.White;
			DefaultEndColor=Color.Silver;
			FontEmSize=nCurWidth/1280f*FontEmSize;
		}
		public override int ButtonHeight
		{
			get 
			{
				return base.ButtonHeight;
			}
			set
			{
				base.ButtonHeight=value;
			}
		}
		public override int ButtonWidth
		{
			get 
			{
				return base.ButtonWidth;
			}
			set
			{
				base.ButtonWidth=value;
			}
		}
	}
}

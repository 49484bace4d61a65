/*
 * Loads resources embedded in the assembly that defines a given type and turns them into cursors,
 * icons, bitmaps or image lists. Each name must be the full manifest resource name;
 * GetManifestResourceStream gives null when no resource matches. The public bitmap and strip
 * overloads forward to protected versions that can make one sampled colour transparent.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
	public class ResourceHelper
	{
		public static System.Windows.Forms.Cursor LoadCursor( Type assemblyType, string cursorName )
		{
			Assembly thisAss = Assembly.GetAssembly(assemblyType) ;
			System.IO.Stream input=thisAss.GetManifestResourceStream(cursorName);
			return new System.Windows.Forms.Cursor(input);
		}

		public static System.Drawing.Icon LoadIcon( Type assemblyType, string iconName )
		{
			Assembly thisAss = Assembly.GetAssembly(assemblyType) ;
			System.IO.Stream input=thisAss.GetManifestResourceStream(iconName);
			return new Icon(input);
		}

		public static System.Drawing.Icon LoadIcon( Type assemblyType, string iconName, Size iconSize )
		{
			// The icon is loaded at its default size first; the Icon(Icon, Size) constructor then
			// picks the image closest to iconSize.
			Icon original = ResourceHelper.LoadIcon(assemblyType, iconName) ;
			return new Icon(original,iconSize);
		}

		public static System.Drawing.Bitmap LoadBitmap( Type assemblyType, string imageName )
		{
			// Forwards with transparency off, so the point (0,0) is not read.
			return LoadBitmap(assemblyType, imageName, false, new Point(0,0));
		}

		public static System.Drawing.Bitmap LoadBitmap( Type assemblyType, string imageName, Point transparentPixel )
		{
			return LoadBitmap(assemblyType, imageName, true, transparentPixel);
		}

		public static System.Windows.Forms.ImageList LoadBitmapStrip( Type assemblyType, string imageName, Size imageSize)
		{
			return LoadBitmapStrip( assemblyType,  imageName,  imageSize, false, new Point(0,0));
		}

		public static System.Windows.Forms.ImageList LoadBitmapStrip( Type assemblyType, string imageName, Size imageSize, Point transparentPixel )
		{
			return LoadBitmapStrip(assemblyType, imageName, imageSize, true, transparentPixel);
		}
		protected static System.Drawing.Bitmap LoadBitmap( Type assemblyType, string imageName, bool makeTransparent, Point transparentPixel )
		{
			Assembly thisAss = Assembly.GetAssembly(assemblyType) ;
			System.IO.Stream input=thisAss.GetManifestResourceStream(imageName);
			Bitmap bmp=new Bitmap(input);
			if(makeTransparent)
			{
				// The colour found at the given pixel, e.g. (0,0) for the top-left corner, becomes
				// transparent everywhere in the bitmap; the point must lie inside the image or
				// GetPixel throws.
				Color clrTransparent=bmp.GetPixel(transparentPixel.X,transparentPixel.Y);
				bmp.MakeTransparent(clrTransparent);
			}
			return bmp;
		}

		protected static System.Windows.Forms.ImageList LoadBitmapStrip( Type assemblyType, string imageName, Size imageSize, bool makeTransparent, Point transparentPixel )
		{
			ImageList imageList = new ImageList();
			imageList.ImageSize=imageSize;
			Assembly thisAss = Assembly.GetAssembly(assemblyType) ;
			System.IO.Stream input=thisAss.GetManifestResourceStream(imageName);
			Bitmap bmp=new Bitmap(input);
			if(makeTransparent)
			{
				Color clrTransparent=bmp.GetPixel(transparentPixel.X,transparentPixel.Y);
				bmp.MakeTransparent(clrTransparent);
			}
			// AddStrip cuts the bitmap horizontally into images of ImageSize, so a 64x16 strip
			// with 16x16 images gives four; the bitmap height must equal ImageSize.Height.
			imageList.Images.AddStrip(bmp);
			return imageList;
		}
	}}

using System.Drawing;
using System.Drawing.Imaging;

using Microsoft.Win32;

namespace ADFinder.Utils.Imaging
{
	internal class ImageHelper
	{
		public ImageHelper()
		{
		}
		/// <summary>
		/// Resizes a System.Drawing.Bitmap and returns a duplicate object that is resized 
		/// but maintains its height:width ratio.
		/// </summary>
		/// <param name="currImg">Bitmap object to resize</param>
		/// <param name="destW">The new width of the cropped/resized bitmap object</param>
		/// <param name="destH">The new height of the cropped/resized bitmap object</param>
		/// <returns>A new Bitmap object that represents the resized input image.</returns>
		public static Bitmap ResizeImage(Bitmap currImg, int destW, int destH)
		{
			Bitmap newBmp = null;
			try
			{
				// Any failure, including a null image or a size of zero, makes this method return
				// null.
				Size imgDims = GenerateImageDimensions(currImg.Width, currImg.Height, destW, destH);
				newBmp = new Bitmap(currImg, imgDims.Width, imgDims.Height);

			}
			catch
			{
				newBmp = null;
			}
			return newBmp;
		}
		/// <summary>
		/// Passing -1 for one target dimension scales to fit the other. Otherwise the longer side
		/// sets the scale: 800x600 into 200x200 gives a scale of 0.25, so 200x150. Results are
		/// truncated, and a zero current size divides by zero.
		/// </summary>
		public static Size GenerateImageDimensions(int currW, int currH, int destW, int destH)
		{
			double scaleVal = 0.0;
			if (destW == -1)
			{
				scaleVal = (double)destH / currH;
			}
			else if (destH == -1)
			{
				scaleVal = (double)destW / currW;
			}
			else if (currH > currW)
			{
				scaleVal = (double)destH / currH;
			}
			else
			{
				scaleVal = (double)destW / currW;
			}
			return new Size((int)(currW * scaleVal), (int)(currH * scaleVal));
		}
	}
}

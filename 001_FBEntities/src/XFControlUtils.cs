using System;
using System.Drawing;

namespace XFControls
{
	public static class XFControlUtils
	{
		/// <summary>
		/// Scales image's size to fit inside container with its aspect ratio kept. The result
		/// stands at the origin, or is centred in container when center is set.
		/// </summary>
		public static Rectangle ScaleToFitInside(Rectangle container, Rectangle image, bool center)
		{
			double scale = Math.Min((double) container.Width / image.Width, (double) container.Height / image.Height);
			Rectangle retVal = new Rectangle(0, 0, (int) (image.Width * scale), (int) (image.Height * scale));
			if (center)
				retVal.Offset(container.X + (container.Width - retVal.Width) / 2, container.Y + (container.Height - retVal.Height) / 2);
			return retVal;
		}
	}
}

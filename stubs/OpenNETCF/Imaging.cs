// Stand-in for the device library OpenNETCF.Drawing.Imaging, which no registry serves: only the
// image interface and rectangle that DaldaLix's SenseSlider calls. The host hands in the IImage.
using System;
using System.Drawing;

namespace OpenNETCF.Drawing.Imaging
{
	/// <summary>An image that draws itself into a device context.</summary>
	public interface IImage
	{
		void GetPhysicalDimension(out Size size);

		void Draw(IntPtr hdc, RECT dstRect, RECT srcRect);
	}

	/// <summary>A rectangle by its edges, as the device's drawing calls take it.</summary>
	public struct RECT
	{
		public int Left, Top, Right, Bottom;

		public RECT(int left, int top, int right, int bottom)
		{
			Left = left;
			Top = top;
			Right = right;
			Bottom = bottom;
		}

		public RECT(Rectangle rectangle)
			: this(rectangle.Left, rectangle.Top, rectangle.Right, rectangle.Bottom)
		{
		}
	}
}

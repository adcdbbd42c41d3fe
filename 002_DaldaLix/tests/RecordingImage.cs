using System;
using System.Collections.Generic;
using System.Drawing;
using OpenNETCF.Drawing.Imaging;
using Xunit;

namespace DaldaLix.Tests
{
	/// <summary>An icon as a host hands it in, recording where it is drawn.</summary>
	public class RecordingImage : IImage
	{
		public readonly List<RECT> Drawn = new List<RECT>();
		public readonly List<IntPtr> Hdcs = new List<IntPtr>();

		public void GetPhysicalDimension(out Size size)
		{
			size = new Size(48, 48);
		}

		public void Draw(IntPtr hdc, RECT dstRect, RECT srcRect)
		{
			Assert.Equal(48, srcRect.Right);
			Drawn.Add(dstRect);
			Hdcs.Add(hdc);
		}
	}
}

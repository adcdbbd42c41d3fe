using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace DaldaLix.Tests
{
	public class PanelAndHelperTests
	{
		[Fact]
		public void APaintAfterUpdateTransparencyFillsABufferOfThePanelsSize()
		{
			Bitmap buffer;
			using (Form form = new Form())
			{
				TransparentPanel panel = new TransparentPanel { Bounds = new Rectangle(10, 10, 120, 80) };
				panel.Controls.Add(new Label { Text = "child" });
				form.Controls.Add(panel);
				form.Show();
				Application.DoEvents();

				panel.UpdateTransparency();
				panel.Refresh();
				Application.DoEvents();

				buffer = panel.GetBuffer();
				Assert.NotNull(buffer);
				Assert.Equal(panel.Size, buffer.Size);
			}
			// Closing the form released the panel's buffers.
			Assert.Throws<ArgumentException>(() => buffer.Width);
		}

		[Fact]
		public void TheDrawingHelpersAndVibrateReturnThroughTheDeviceLibrary()
		{
			using (Bitmap target = new Bitmap(50, 50))
			using (Bitmap source = new Bitmap(50, 50))
			using (Graphics graphics = Graphics.FromImage(target))
			{
				Win32Helper.FillRoundedRectangle(graphics, Pens.Black, Color.Red, new Rectangle(0, 0, 40, 40), new Size(8, 8));
				Win32Helper.FillRoundedRectangle(graphics, new Pen(Color.Blue) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dot }, Color.Empty, new Rectangle(0, 0, 40, 40), new Size(8, 8));
				Win32Helper.DoAlphaBlend(graphics, source, 0, 0, 50, 50, 128);
				// Each helper has released the device context, so the Graphics draws again.
				graphics.Clear(Color.White);
			}
			Win32Helper.Vibrate();
			// The test host ignores exceptions on other threads, so the pulse that Vibrate starts
			// on its own thread is run here as well, where a missing driver would throw.
			typeof(Win32Helper).GetMethod("VibrateThreadRun", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
		}
	}
}

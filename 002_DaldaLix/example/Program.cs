/*
 * Builds a Windows Forms window with a SenseSlider holding three solid-colour icons, a label that
 * follows its selection, and a TransparentPanel holding a button. BitmapImage adapts a Bitmap to
 * the IImage interface the slider takes. It reports the bitmap's pixel size and draws a source
 * rectangle of the bitmap into a destination rectangle on a device context.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using OpenNETCF.Drawing.Imaging;

namespace DaldaLix.Example
{
	/// <summary>
	/// The IImage a host hands to the slider: draws a Bitmap into a device context.
	/// </summary>
	class BitmapImage : IImage
	{
		private readonly Bitmap bitmap;

		public BitmapImage(Bitmap bitmap)
		{
			this.bitmap = bitmap;
		}

		public void GetPhysicalDimension(out Size size)
		{
			size = bitmap.Size;
		}

		public void Draw(IntPtr hdc, RECT dstRect, RECT srcRect)
		{
			// The RECT edges become Rectangles through FromLTRB. The Graphics over the device
			// context is disposed after each draw, leaving the context to its owner.
			using (Graphics graphics = Graphics.FromHdc(hdc))
				graphics.DrawImage(bitmap,
					Rectangle.FromLTRB(dstRect.Left, dstRect.Top, dstRect.Right, dstRect.Bottom),
					Rectangle.FromLTRB(srcRect.Left, srcRect.Top, srcRect.Right, srcRect.Bottom),
					GraphicsUnit.Pixel);
		}
	}

	/// <summary>
	/// A SenseSlider with three icons, a label showing the selected index, and a TransparentPanel
	/// with a child control.
	/// </summary>
	class Program
	{
		[STAThread]
		static void Main()
		{
			Form form = new Form { Text = "DaldaLix example", ClientSize = new Size(320, 260) };
			Label label = new Label { Text = "SelectedIndex: 0", Location = new Point(10, 110), AutoSize = true };
			SenseSlider slider = new SenseSlider { Location = new Point(0, 0), Size = new Size(320, 100) };
			foreach (Color color in new[] { Color.Red, Color.Green, Color.Blue })
			{
				Bitmap icon = new Bitmap(48, 48);
				using (Graphics graphics = Graphics.FromImage(icon))
					graphics.Clear(color);
				slider.AddIcon(new BitmapImage(icon));
			}
			// Runs on each selection change and reads the index from the slider itself.
			slider.SelectedIndexChanged += (sender, e) => label.Text = "SelectedIndex: " + slider.SelectedIndex;

			TransparentPanel panel = new TransparentPanel { Location = new Point(10, 140), Size = new Size(300, 100) };
			panel.Controls.Add(new Button { Text = "Inside the panel", Location = new Point(20, 30), Size = new Size(200, 30), BackColor = Color.White });

			form.Controls.Add(slider);
			form.Controls.Add(label);
			form.Controls.Add(panel);
			// Called from Shown, once the form and the panel are on screen, after all three
			// controls have been added.
			form.Shown += (sender, e) => panel.UpdateTransparency();
			Application.Run(form);
			((IDisposable) slider).Dispose();
		}
	}
}

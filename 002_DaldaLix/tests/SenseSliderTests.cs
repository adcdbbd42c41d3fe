/*
 * Drives a SenseSlider through its virtual mouse methods and records each event it raises as a
 * string, so a test can compare the exact sequence. Each test gets a fresh 240×90 slider holding
 * the same recording icon three times, with haptic feedback off. Every press, move and release
 * happens at y 40 with the left button.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace DaldaLix.Tests
{
	public class SenseSliderTests
	{
		private readonly SenseSlider slider = new SenseSlider();
		private readonly RecordingImage icon = new RecordingImage();
		private readonly List<string> events = new List<string>();

		/// <summary>
		/// Three 64-pixel icons with 25 pixels of spacing on a 240-pixel slider: the thumb is 89
		/// wide and travels from 0 to 151.
		/// </summary>
		public SenseSliderTests()
		{
			slider.Size = new Size(240, 90);
			slider.HapticFeedback = false;
			for (int i = 0; i < 3; i++)
				slider.AddIcon(icon);
			slider.SelectedIndexChanged += (s, e) => events.Add("changed " + slider.SelectedIndex);
			slider.StartedSliding += (s, e) => events.Add("started");
			slider.OnSliding += (s, e) => events.Add("sliding " + e.HoveredIndex);
			slider.StoppedSliding += (s, e) => events.Add("stopped");
		}

		private void Down(int x) { slider.VirtualMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x, 40, 0)); }
		private void Move(int x) { slider.VirtualMouseMove(new MouseEventArgs(MouseButtons.Left, 1, x, 40, 0)); }
		private void Up(int x) { slider.VirtualMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x, 40, 0)); }

		[Fact]
		public void ATapOnAnotherIconSelectsIt()
		{
			// Turned on only here, so a tap is also run with feedback.
			slider.HapticFeedback = true;
			// 200 lies in the third 89-pixel slot, from 178, and off the thumb at 0 to 89, so this
			// is a tap: the selection changes and no slide starts.
			Down(200);
			Up(200);

			Assert.Equal(2, slider.SelectedIndex);
			Assert.Equal(new[] { "changed 2" }, events);
		}

		[Fact]
		public void DraggingTheThumbSlidesAndSnapsToTheNearestIcon()
		{
			Down(40);
			// Moving the thumb 80 pixels leaves its left edge at 80, nearest the second stop at 75
			// of the stops 0, 75 and 151, so icon 1 is hovered and then chosen.
			Move(120);
			Up(120);

			Assert.Equal(1, slider.SelectedIndex);
			Assert.Equal(new[] { "started", "sliding 1", "changed 1", "stopped" }, events);

			// Snapped to 75, the thumb now starts left of where the drag left it (80).
			Down(77);
			// 77 is on a thumb spanning 75 to 164 but not on one spanning 80 to 169.
			Assert.Equal("started", events[events.Count - 1]);
		}

		[Fact]
		public void ADragBegunOffTheThumbTurnsIntoASlidePastOneIconWidth()
		{
			Down(200);
			// 150 is 50 pixels from the press, less than one 89-pixel slot, so no slide starts
			// yet.
			Move(150);
			Assert.Equal(new[] { "changed 2" }, events);

			// 100 is 100 pixels from the press, past one slot, so the slide starts and ends on
			// icon 1.
			Move(100);
			Up(100);

			Assert.Equal(1, slider.SelectedIndex);
			Assert.Equal(new[] { "changed 2", "started", "changed 1", "stopped" }, events);
		}

		[Fact]
		public void AFlickFromOffTheThumbToTheEndSelectsTheLastIcon()
		{
			// 120 lies in the second slot, 89 to 178, so the press first selects icon 1 as a tap.
			Down(120);
			Move(239);
			Up(239);

			Assert.Equal(2, slider.SelectedIndex);
			Assert.Equal(new[] { "changed 1", "started", "changed 2", "stopped" }, events);
		}

		[Fact]
		public void RemovingTheSelectedIconMovesTheSelectionBack()
		{
			slider.SelectedIndex = 2;
			// The selection moves from the removed last icon to the new last one, raising a second
			// change.
			slider.RemoveIconAt(2);

			Assert.Equal(1, slider.SelectedIndex);
			Assert.Equal(2, slider.NoOfIcons);
			Assert.Equal(new[] { "changed 2", "changed 1" }, events);

			// Removing an earlier icon keeps the selection on the same icon.
			slider.RemoveIconAt(0);
			Assert.Equal(0, slider.SelectedIndex);
		}

		[Fact]
		public void ASelectedIndexOutOfRangeIsIgnored()
		{
			slider.SelectedIndex = 3;
			slider.SelectedIndex = -1;

			Assert.Equal(0, slider.SelectedIndex);
			Assert.Empty(events);
		}

		[Fact]
		public void DrawingToABufferDrawsEveryIconAndTheHoveredOneOnTheThumb()
		{
			using (Bitmap bitmap = new Bitmap(240, 90))
			using (Graphics graphics = Graphics.FromImage(bitmap))
			{
				slider.DrawSenseSliderToBuffer(graphics, 0, 0, false);
				Assert.Equal(4, icon.Drawn.Count);
				// 12 is (89 − 64) / 2 rounded down, which centres a 64-pixel icon in its slot; the
				// third slot starts at 178.
				Assert.Equal(12 + 89 * 2, icon.Drawn[2].Left);

				slider.DrawSenseSliderToBuffer(graphics, 0, 0, true);
				slider.DrawIcon(graphics, 1, 5, 6, 30, 20);
				// Entry 5 comes after the four draws of the first call and the one of the
				// transparent call.
				Assert.Equal(new Rectangle(5, 6, 30, 20), Rectangle.FromLTRB(icon.Drawn[5].Left, icon.Drawn[5].Top, icon.Drawn[5].Right, icon.Drawn[5].Bottom));

				// After a transparent draw, the thumb goes to the off-screen buffer again.
				slider.DrawSenseSliderToBuffer(graphics, 0, 0, false);
				Assert.Equal(icon.Hdcs[3], icon.Hdcs[6]);
				// Clear fails while a device context taken from graphics is still held, so this
				// shows that each draw released it.
				graphics.Clear(Color.White);
			}
		}
	}
}

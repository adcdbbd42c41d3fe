/*
 * Paints the panel as a darkened copy of whatever lies beneath it, in two passes.
 * UpdateTransparency clears a flag so that the next paint copies the screen pixels into a
 * background bitmap, blends a black bitmap over it using Alpha, and then calls Refresh. The
 * repaint that follows copies that background into an off-screen buffer, lets the base Paint
 * handlers draw over it, and blits the buffer to the screen. Resizing marks the background and
 * black bitmaps for rebuilding, while the buffer is rebuilt whenever its size differs.
 */
using System;
using System.Drawing;
using Microsoft.Win32;
using System.Xml.Serialization;
using System.Windows.Forms;
using OpenNETCF.Drawing;

namespace DaldaLix
{
    public class TransparentPanel : System.Windows.Forms.Panel, IDisposable
    {
        /// <summary>
        /// The setter only invalidates, and the next paint reuses the stored background, so a new
        /// value takes effect once UpdateTransparency runs.
        /// </summary>
        public byte Alpha
        {
            get
            {
                return fAlpha;
            }
            set
            {
                fAlpha = value;
                Invalidate(); // Force the control to re-paint
            }
        }
        /// <summary>
        /// Default of 128 out of 255.
        /// </summary>
        private byte fAlpha = 128;

        /// <summary>
        /// False makes the next OnPaint capture and blend instead of drawing.
        /// </summary>
        bool isPaintBackgroundComplete = true;
        /// <summary>
        /// Stops a nested paint from re-entering the drawing branch.
        /// </summary>
        bool currentlyDrawing = false;

        private Bitmap bufferBmp = null;
        private Graphics bufferG = null;
        /// <summary>
        /// Held only between the paired GetHdc and ReleaseHdc calls in OnPaint.
        /// </summary>
        private IntPtr bufferHdc = IntPtr.Zero;

        private Bitmap bgBmp = null;
        private Graphics bG = null;
        /// <summary>
        /// Stays obtained for the bitmap's whole lifetime and is released only when the bitmap is
        /// replaced or disposed.
        /// </summary>
        private IntPtr bgHdc = IntPtr.Zero;

        private Bitmap blackBmp = null;
        private Graphics blackG = null;
        private IntPtr blackHdc = IntPtr.Zero;

        /// <summary>
        /// Set by OnResize and cleared only at the end of a capture pass.
        /// </summary>
        private bool RecreateBuffer = true;

        public TransparentPanel(): base()
        {
            BackColor = Color.Black;
        }

        /// <summary>
        /// Left empty so the area is not erased, which keeps the pixels beneath available for
        /// capture.
        /// </summary>
        protected override void OnPaintBackground(System.Windows.Forms.PaintEventArgs e)
        {
            
        }

        /// <summary>
        /// A hidden panel keeps the flag false, so the capture happens on its next paint once
        /// shown.
        /// </summary>
        public void UpdateTransparency()
        {
            isPaintBackgroundComplete = false;
            if(Visible)
                Invalidate();
        }

        /// <summary>
        /// Returns null until a drawing pass has run.
        /// </summary>
        public Bitmap GetBuffer()
        {
            return bufferBmp;
        }

        protected override void OnResize(EventArgs e)
        {
            RecreateBuffer = true;
            base.OnResize (e);
        }

        protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
        {
            if (!isPaintBackgroundComplete)
            {
                // For example, after a resize to 200x100, the old bitmap and DC are released and a
                // new 200x100 bitmap is made.
                if (bgBmp == null || RecreateBuffer)
                {
                    if (bgBmp != null)
                    {
                        bG.ReleaseHdc(bgHdc);
                        bG.Dispose();
                        bgBmp.Dispose();
                    }
                    bgBmp = new Bitmap(this.Width, this.Height);
                    bG = Graphics.FromImage(bgBmp);
                    bgHdc = bG.GetHdc();

                }
                // Draw parent's background to bgBmp
                IntPtr pHdc = e.Graphics.GetHdc();

                Win32Helper.BitBlt(bgHdc, 0, 0, this.Width, this.Height, pHdc, 0, 0, Win32Helper.SRCCOPY);
                e.Graphics.ReleaseHdc(pHdc);

                // Apply alpha black to bgBmp
                if (Alpha > 0)
                {
                    if (blackBmp == null || RecreateBuffer)
                    {
                        if (blackBmp != null)
                        {
                            blackG.ReleaseHdc(blackHdc);
                            blackG.Dispose();
                            blackBmp.Dispose();
                        }
                        blackBmp = new Bitmap(this.Width, this.Height);
                        blackG = Graphics.FromImage(blackBmp);
                        blackHdc = blackG.GetHdc();

                    }

                    // BLACKNESS ignores the source, so no source DC is needed.
                    Win32Helper.BitBlt(blackHdc, 0, 0,
                        this.Width, this.Height, IntPtr.Zero, 0, 0,
                        Win32Helper.BLACKNESS);

                    Win32Helper.DoAlphaBlend(bgHdc, blackHdc,
                        0, 0, this.Width, this.Height, this.fAlpha);
                }

                // The flags are reset before Refresh so that the repaint it forces takes the
                // drawing branch and is not skipped by currentlyDrawing.
                RecreateBuffer = false;
                isPaintBackgroundComplete = true;
                currentlyDrawing = false;
                Refresh();
            }
            else
            {
                if (currentlyDrawing) return;
                currentlyDrawing = true;

                // Before any capture pass, nothing is drawn.
                if (bgBmp != null)
                {
                    if (bufferBmp == null || (bufferBmp.Width != this.Width || bufferBmp.Height != this.Height))
                    {
                        if(bufferG!=null)
                            bufferG.Dispose();
                        if(bufferBmp != null)
                            bufferBmp.Dispose();
                        bufferBmp = new Bitmap(this.Width, this.Height);
                        bufferG = Graphics.FromImage(bufferBmp);
                    }

                    bufferHdc = bufferG.GetHdc();
                    Win32Helper.BitBlt(bufferHdc, 0, 0, this.Width, this.Height, bgHdc, 0, 0, Win32Helper.SRCCOPY);
                    // Released before base.OnPaint because a Graphics cannot draw while its HDC is
                    // held.
                    bufferG.ReleaseHdc(bufferHdc);
                    // Paint handlers draw onto the darkened buffer, not the screen.
                    base.OnPaint(new PaintEventArgs(bufferG, e.ClipRectangle));
                    bufferHdc = bufferG.GetHdc();
                    IntPtr eHdc = e.Graphics.GetHdc();
                    Win32Helper.BitBlt(eHdc, 0, 0, this.Width, this.Height, bufferHdc, 0, 0, Win32Helper.SRCCOPY);
                    bufferG.ReleaseHdc(bufferHdc);
                    e.Graphics.ReleaseHdc(eHdc);
                }
                currentlyDrawing = false;
            }
        }


        #region IDisposable Members

        protected override void Dispose(bool disposing)
        {
            // Each bitmap is disposed only if it was created, and only on an explicit dispose.
            if (disposing && !IsDisposed && bgBmp != null)
            {
                if (bG != null)
                {
                    if (bgHdc != IntPtr.Zero)
                        bG.ReleaseHdc(bgHdc);
                    bG.Dispose();
                }
                bgBmp.Dispose();
            }
            if (disposing && !IsDisposed && blackBmp != null)
            {
                if (blackG != null)
                {
                    if (blackHdc != IntPtr.Zero)
                        blackG.ReleaseHdc(blackHdc);
                    blackG.Dispose();
                }
                blackBmp.Dispose();
            }
            if (disposing && !IsDisposed && bufferBmp != null)
            {
                if (bufferG != null)
                {
                    // bufferHdc needs no release here because OnPaint releases it after each use.
                    bufferG.Dispose();
                }
                bufferBmp.Dispose();
            }
            base.Dispose(disposing);


        }

        #endregion
    }
}

/*
 * Fills a rectangle with a two-colour linear gradient through the native GradientFill call. The
 * Graphics overload borrows the device context, passes alpha 0xFF to the handle overload and
 * releases the context. The handle overload places one vertex at each opposite corner and joins
 * them with one mesh rectangle.
 */
using System;
using System.Diagnostics;
using System.Drawing;

namespace DaldaLix
{
    sealed class GradientFill
    {
        /// <summary>
        /// The values are GradientFill's modes, so the enum is cast straight to the dwMode argument.
        /// </summary>
        public enum FillDirection
        {
            LeftToRight = Win32Helper.GRADIENT_FILL_RECT_H,
            TopToBottom = Win32Helper.GRADIENT_FILL_RECT_V
        }

        public static bool Fill(Graphics gr, Rectangle rc, Color startColor, Color endColor, FillDirection fillDir)
        {
            IntPtr hdc = gr.GetHdc();
            GradientFill.Fill(hdc, rc, startColor, endColor, 0xFF, fillDir);
            gr.ReleaseHdc(hdc);
            return true;
        }

        public static bool Fill(IntPtr hdc, Rectangle rc, Color startColor, Color endColor, UInt16 alpha, FillDirection fillDir)
        {
            Win32Helper.TRIVERTEX[] tv = new Win32Helper.TRIVERTEX[2];
            // The vertex constructor shifts each channel left by 8, so 0xFF becomes 0xFF00.
            tv[0] = new Win32Helper.TRIVERTEX(rc.X, rc.Y, startColor, alpha);
            tv[1] = new Win32Helper.TRIVERTEX(rc.Right, rc.Bottom, endColor, alpha);
            // Indexes into tv: vertex 0 is upper-left, vertex 1 lower-right.
            Win32Helper.GRADIENT_RECT[] rect = new Win32Helper.GRADIENT_RECT[] { new Win32Helper.GRADIENT_RECT(0, 1) };
            bool result = Win32Helper.GradientFill(
                hdc,
                tv,
                (uint)tv.Length,
                rect,
                (uint)rect.Length,
                (uint)fillDir
            );
            // The error code is readable because the import sets SetLastError.
            Debug.Assert(result, string.Format("GradientFill failed: {0}", System.Runtime.InteropServices.Marshal.GetLastWin32Error()));
            return result;
        }
    }
}

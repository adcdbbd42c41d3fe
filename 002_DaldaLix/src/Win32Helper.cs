using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.InteropServices;
using System.Threading;

namespace DaldaLix
{
    /// <summary>
    /// P/Invoke wrappers over the device graphics API and the notification LED driver, used by the
    /// slider for drawing and touch feedback.
    /// </summary>
    public class Win32Helper
    {
        private const int PS_SOLID = 0;
        private const int PS_DASH = 1;

        /// <summary>
        /// Represents the NLED_SETTINGS_INFO structure that contains information about an LED. For more information see: http://msdn.microsoft.com/en-us/library/aa928479.aspx
        /// </summary>
        private struct NLED_SETTINGS_INFO
        {
            public int LedNum;
            public int OffOnBlink;
            public int TotalCycleTime;
            public int OnTime;
            public int OffTime;
            public int MetaCycleOn;
            public int MetaCycleOff;
        }

        /// <summary>
        /// One corner of a GradientFill rectangle. The colour channels are 16-bit, and only the
        /// high byte carries the colour.
        /// </summary>
        public struct TRIVERTEX
        {
            // left,top must be less than rigtht, bottom.
            public int x;
            public int y;  // for the rectangle to be filled
            public UInt16 Red;    // alpha value must be left shifted by 8
            public UInt16 Green;  // as GradientFill only fills 16 bit value
            public UInt16 Blue;   // rest 8 bits are unused
            public UInt16 Alpha;

            public TRIVERTEX(int x, int y, Color color, UInt16 alpha)
                : this(x, y, color.R, color.G, color.B, alpha)
            {
            }

            /// <summary>
            /// The channel arguments are expected as 0-255 and are shifted into the high byte. For
            /// example, 0xFF becomes 0xFF00. Values above 255 lose their high bits when cast back
            /// to UInt16.
            /// </summary>
            public TRIVERTEX(int x, int y, UInt16 red, UInt16 green, UInt16 blue, UInt16 alpha)
            {
                this.x = x;
                this.y = y;
                this.Red = (UInt16)(red << 8);
                this.Green = (UInt16)(green << 8);
                this.Blue = (UInt16)(blue << 8);
                this.Alpha = (UInt16)(alpha << 8);
            }
        }

        /// <summary>
        /// The two fields are indices into the TRIVERTEX array, not coordinates.
        /// </summary>
        public struct GRADIENT_RECT
        {
            public UInt32 UpperLeft;
            public UInt32 LowerRight;

            public GRADIENT_RECT(UInt32 ul, UInt32 lr)
            {
                UpperLeft = ul;
                LowerRight = lr;
            }
        }

        public const int GRADIENT_FILL_RECT_H = 0x00000000;

        public const int GRADIENT_FILL_RECT_V = 0x00000001;

        [DllImport("coredll.dll", SetLastError = true)]
        public static extern bool GradientFill(
            IntPtr hdc,
            TRIVERTEX[] pVertex,
            UInt32 dwNumVertex,
            GRADIENT_RECT[] pMesh,
            UInt32 dwNumMesh,
            UInt32 dwMode);

        [DllImport("coredll.dll")]
        private static extern IntPtr CreatePen(int fnPenStyle, int nWidth, uint crColor);

        [DllImport("coredll.dll")]
        private static extern int SetBrushOrgEx(IntPtr hdc, int nXOrg, int nYOrg, ref Point lppt);

        [DllImport("coredll.dll")]
        private static extern IntPtr CreateSolidBrush(uint color);

        [DllImport("coredll.dll")]
        private static extern IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobject);

        [DllImport("coredll.dll")]
        private static extern bool DeleteObject(IntPtr hgdiobject);

        [DllImport("coredll", SetLastError = true)]
        public static extern IntPtr GetStockObject(int fnObject);

        [DllImport("coredll.dll")]
        private static extern bool RoundRect(IntPtr hdc, int nLeftRect, int nTopRect, int nRightRect, int nBottomRect, int nWidth, int nHeight);

        [DllImport("coredll.dll")]
        public static extern int AlphaBlend(IntPtr hdcDest, int xDest, int yDest, int cxDest, int cyDest, IntPtr hdcSrc, int xSrc, int ySrc, int cxSrc, int cySrc, BlendFunction blendFunction);

        [DllImport("coredll.dll")]
        public static extern int BitBlt(IntPtr hdcDest,             // handle to destination DC 
                                      int nXDest,   // x-coord of destination upper-left corner 
                                      int nYDest,   // y-coord of destination upper-left corner 
                                      int nWidth,   // width of destination rectangle 
                                      int nHeight,  // height of destination rectangle 
                                      IntPtr hdcSrc,              // handle to source DC 
                                      int nXSrc,    // x-coordinate of source upper-left corner 
                                      int nYSrc,    // y-coordinate of source upper-left corner 
                                      uint dwRop    // raster operation code 
        );

        [DllImport("coredll.dll")]
        public static extern bool MaskBlt(IntPtr hdcDest,           // handle to destination DC 
                                       int nXDest,                  // x-coord of destination upper-left corner 
                                       int nYDest,                  // y-coord of destination upper-left corner 
                                       int nWidth,                  // width of destination rectangle 
                                       int nHeight,                 // height of destination rectangle 
                                       IntPtr hdcSrc,               // handle to source DC 
                                       int nXSrc,                   // x-coordinate of source upper-left corner 
                                       int nYSrc,                   // y-coordinate of source upper-left corner 
                                       IntPtr hbmMask,              // handle to monochrome mask bitmap 
                                       int xMask,                   // horizontal offset into mask bitmap 
                                       int yMask,                   // vertical offset into mask bitmap 
                                       uint dwRop                   // raster operation code 
        );

        public const uint BLACKNESS = 0x00000042;
        public const uint DSTINVERT = 0x00550009;
        public const uint MERGECOPY = 0x00C000CA;
        public const uint MERGEPAINT = 0x00BB0226;
        public const uint NOTSRCCOPY = 0x00330008;
        public const uint NOTSRCERASE = 0x001100A6;
        public const uint PATCOPY = 0x00F00021;
        public const uint PATINVERT = 0x005A0049;
        public const uint PATPAINT = 0x00FB0A09;
        public const uint SRCAND = 0x008800C6;
        public const uint SRCCOPY = 0x00CC0020;
        public const uint SRCERASE = 0x00440328;
        public const uint SRCINVERT = 0x00660046;
        public const uint SRCPAINT = 0x00EE0086;
        public const uint WHITENESS = 0x00FF0062;

        [DllImport("Coredll")]
        private static extern bool NLedSetDevice(int deviceId, ref NLED_SETTINGS_INFO info);

        private static uint GetColorRef(Color value)
        {
            // The top byte of the COLORREF stays zero, and the order is B,G,R with red in the low
            // byte. For example, red (R=255) gives 0x000000FF.
            return ((uint)(value.B << 16) | (uint)(value.G << 8) | value.R);
        }

        public static void FillRoundedRectangle(Graphics graphics, Pen border, Color color, Rectangle rectangle, Size ellipseSize)
        {
            Point point = new Point();
            IntPtr hdc = graphics.GetHdc();
            // Any dash style other than Solid maps to a plain dash pen, so Dot or DashDot borders
            // come out as dashes.
            int penStyle = (border.DashStyle == DashStyle.Solid ? Win32Helper.PS_SOLID : PS_DASH);
            IntPtr hgdiObject = Win32Helper.CreatePen(penStyle, (int)border.Width, GetColorRef(border.Color));
            IntPtr brush = IntPtr.Zero;
            
            if (color == Color.Empty)
            {
                // Stock object 5 is the null brush, so an empty fill colour draws only the border.
                // Stock objects are not created here, so only a created brush is passed to
                // DeleteObject in the finally block.
                int stockObject = 5;//NULL_BRUSH
                brush = Win32Helper.GetStockObject(stockObject);
            }
            else
                brush = Win32Helper.CreateSolidBrush(GetColorRef(color));
            IntPtr oldPen = IntPtr.Zero;
            IntPtr oldBrush = IntPtr.Zero;
                
            try
            {
                // This aligns brush patterns to the rectangle corner and saves the previous origin
                // into point so it can be restored afterwards.
                Win32Helper.SetBrushOrgEx(hdc, rectangle.Left, rectangle.Top, ref point);
                oldPen = Win32Helper.SelectObject(hdc, hgdiObject);
                oldBrush = Win32Helper.SelectObject(hdc, brush);
                Win32Helper.RoundRect(hdc, rectangle.Left, rectangle.Top, rectangle.Right, rectangle.Bottom,
                                      ellipseSize.Width, ellipseSize.Height);
            }
            finally
            {
                Win32Helper.SetBrushOrgEx(hdc, point.X, point.Y, ref point);
                // The old pen and brush are selected back, so the created ones can be deleted.
                Win32Helper.SelectObject(hdc, oldPen);
                Win32Helper.SelectObject(hdc, oldBrush);
                Win32Helper.DeleteObject(hgdiObject);
                if (color != Color.Empty)
                    Win32Helper.DeleteObject(brush);
                // The HDC must be released before the Graphics object is used again. Until then,
                // managed drawing calls on it will fail.
                graphics.ReleaseHdc(hdc);
            }
        }
        
        public enum AlphaFormat : byte
        {
            AC_SRC_ALPHA = 0x01
        }

        public enum BlendFlags : byte
        {
            Zero = 0x00
        }

        /// <summary>
        /// Specifies the alpha transparency for the source bitmap. For more information see: http://msdn.microsoft.com/en-us/library/aa930372.aspx
        /// </summary>
        public enum SourceConstantAlpha : byte
        {
            /// <summary>
            /// Completely transparent
            /// </summary>
            Transparent = 0x00,
            /// <summary>
            /// Completely opaque
            /// </summary>
            Opaque = 0xFF
        }
        
        public struct BlendFunction
        {
            public byte BlendOp;
            public byte BlendFlags;
            public byte SourceConstantAlpha;
            public byte AlphaFormat;
        }
        
        public enum BlendOperation : byte
        {
            AC_SRC_OVER = 0x00
        }
        
        /// <summary>
        /// Blends the top-left width x height area of source onto target at (left, top) with the
        /// given constant alpha, from 0 (invisible) to 255 (opaque).
        /// </summary>
        public static void DoAlphaBlend(
            Graphics target, //destination graphics device
            Graphics source, //source graphics device
            int left, //left of source graphics device inside target graphics device 
            int top, //top of source graphics device inside target graphics device
            int width, //width of source graphics device
            int height, //height of source graphics device
            byte alpha)
        {
            IntPtr TargetHDC = target.GetHdc();
            // Both HDCs stay locked until they are released below. No try/finally is used, so an
            // exception inside AlphaBlend would leave them held.
            IntPtr SourceHDC = source.GetHdc();

            BlendFunction blend = new BlendFunction();

            blend.BlendOp = (byte)BlendOperation.AC_SRC_OVER;
            blend.BlendFlags = (byte)BlendFlags.Zero;
            blend.SourceConstantAlpha = alpha;
            // Zero means the per-pixel source alpha is ignored, and only SourceConstantAlpha
            // applies.
            blend.AlphaFormat = 0;

            // Display bitmap with transparent
            Win32Helper.AlphaBlend(TargetHDC, left, top, width, height, SourceHDC, 0, 0, width, height, blend);

            source.ReleaseHdc(SourceHDC);
            target.ReleaseHdc(TargetHDC);
        }

        /// <summary>
        /// This overload works on raw HDCs the caller already holds, and the caller stays
        /// responsible for releasing them.
        /// </summary>
        public static void DoAlphaBlend(IntPtr hdcDst, IntPtr hdcSrc, int left, int top, int width, int height, byte alpha)
        {
            BlendFunction blend = new BlendFunction();
            blend.BlendOp = (byte)BlendOperation.AC_SRC_OVER;
            blend.BlendFlags = (byte)BlendFlags.Zero;
            blend.SourceConstantAlpha = alpha;
            blend.AlphaFormat = 0;
            // Display bitmap with transparent
            Win32Helper.AlphaBlend(hdcDst, left, top, width, height, hdcSrc, 0, 0, width, height, blend);
        }
        
        public static void DoAlphaBlend(
            Graphics target, //destination graphics device
            Image source, //source graphics device
            int left, //left of source graphics device inside target graphics device 
            int top, //top of source graphics device inside target graphics device
            int width, //width of source graphics device
            int height, //height of source graphics device
            byte alpha) 
        {
            // The temporary Graphics is disposed once the blend finishes, and the image itself
            // stays owned by the caller.
            using (Graphics sourceGraph = Graphics.FromImage(source))
                DoAlphaBlend(target, sourceGraph, left, top, width, height, alpha);
        }
        
        /// <summary>
        /// Returns at once. Each call starts a new thread, so rapid calls can overlap, and one
        /// pulse's off can cut another's on short.
        /// </summary>
        public static void Vibrate()
        {
            //new thread so we don't have to wait for it
            Thread vibrateThread = new Thread(VibrateThreadRun);
            vibrateThread.Start();
        }

        /// <summary>
        /// Changes the state of the Trigger LED (LED 1). The trigger LED is usually located on the top right corner on devices. For more information see: http://msdn.microsoft.com/en-us/library/aa927529.aspx
        /// </summary>
        /// <param name="state"></param>
        private static void SetVibrate(bool state)
        {
            NLED_SETTINGS_INFO info = new NLED_SETTINGS_INFO();
            
            // LED 1 is driven as the vibration device here. Only LedNum and OffOnBlink are set,
            // and the timing fields stay zero.
            info.LedNum = 1; //the index number of LED
            info.OffOnBlink = state ? 1 : 0; //sets the state

            // Id 2 is NLED_SETTINGS_INFO_ID. The result is ignored, so a device without this LED
            // simply gives no feedback.
            NLedSetDevice(2, ref info);
        }

        private static void VibrateThreadRun()
        {
            SetVibrate(true);
            // The pulse lasts about 30 ms. This sleep blocks only the worker thread.
            Thread.Sleep(30);
            SetVibrate(false);
        }
    }
}

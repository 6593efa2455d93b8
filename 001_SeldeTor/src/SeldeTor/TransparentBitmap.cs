using System;
using System.Drawing;

namespace SeldeTor
{
    /// <summary>
    /// TransparentBitmap provides transparent <see cref="System.Drawing.Bitmap"/>'s (kind of)
    /// </summary>
    public sealed class TransparentBitmap : IDisposable
    {
        #region " Private Vars, One more useless control and some getters and setters "        
        
        /// <summary>
        /// MaskDC holds the mask: white where the source pixel equals the key colour, black
        /// everywhere else.
        /// </summary>
        private IntPtr MaskDC;
        /// <summary>
        /// ImageDC holds the source image with every key-coloured pixel forced to black, so it can
        /// be ORed onto a masked destination.
        /// </summary>
        private IntPtr ImageDC;
        private IntPtr MaskBitmap;
        private IntPtr ImageBitmap;
        /// <summary>
        /// AlphaBitmap and AlphaDC are scratch space sized to the image; DrawConstAlpha composes
        /// the transparent image over the destination here before blending it back.
        /// </summary>
        private IntPtr AlphaBitmap;        
        private IntPtr AlphaDC;

        private int width;
        private int height;

        public int Width
        {
            get
            {
                return width;
            }
        }

        public int Height
        {
            get
            {
                return height;
            }
        }

        #endregion        

        /// <summary>
        /// Constructor for TransparentBitmap.
        /// </summary>
        /// <param name="fromBitmap">a Bitmap to make transparent</param>
        /// <param name="keyColor">the color in the bitmap that should be transparent</param>
        public TransparentBitmap(Bitmap fromBitmap, Color keyColor)
        {
            // All GDI handles are created here; Dispose must be called to free them because there
            // is no finalizer.
            PrepareImages(fromBitmap, keyColor);
        }

        /// <summary>
        /// Constructor for TransparentBitmap.
        /// </summary>
        /// <param name="resourceName">Reference to the name of the stored Bitmap resource you want to load</param>
        /// <param name="keyColor">The color of the bitmap that should be transparent</param>
        public TransparentBitmap(string resourceName, Color keyColor)
        {
            Bitmap fromBitmap = ResourceHelper.LoadBitmapResource(resourceName);
            PrepareImages(fromBitmap, keyColor);
        }

        /// <summary>
        /// Builds the mask and the black-keyed image once, so each Draw only needs two BitBlt
        /// calls. The caller keeps ownership of fromBitmap, which is never disposed here.
        /// </summary>
        private void PrepareImages(Bitmap fromBitmap, Color keyColor)
        {
            Graphics sourceGraphics = Graphics.FromImage(fromBitmap);
            IntPtr sourceDC = IntPtr.Zero;
            try
            {
                // GetHdc fails if the same Graphics already has an HDC out, so the inner exception
                // is wrapped with a hint about an unreleased HDC.
                sourceDC = sourceGraphics.GetHdc();
            }
            catch (Exception e)
            {
                throw new Exception(@"Error when getting hdc. Have you really released the hdc before?",e);
            }
            width = fromBitmap.Width;
            height = fromBitmap.Height;

            MaskDC = GDIPlus.CreateCompatibleDC(sourceDC);
            ImageDC = GDIPlus.CreateCompatibleDC(sourceDC);
            AlphaDC = GDIPlus.CreateCompatibleDC(sourceDC);
            AlphaBitmap = GDIPlus.CreateCompatibleBitmap(sourceDC, width, height);
            // SelectObject returns the object that was selected before; AlphaBitmap keeps the new
            // bitmap, which Dispose frees after deleting the DC.
            GDIPlus.SelectObject(AlphaDC, AlphaBitmap);

            
            // A 1 bpp bitmap: blitting a colour DC into it turns pixels equal to the source
            // background colour white and all other pixels black.
            IntPtr hbitmap =  GDIPlus.CreateBitmap(width, height, 1, 1, IntPtr.Zero);
            IntPtr monoDC = GDIPlus.CreateCompatibleDC(IntPtr.Zero);
            GDIPlus.SelectObject(monoDC, hbitmap);

            // COLORREF layout is 0x00BBGGRR. For example, magenta (R=255, G=0, B=255) gives
            // 0x00FF00FF.
            uint keyColorRef = (uint)(keyColor.R | (keyColor.G << 8) | (keyColor.B << 16));
            // The background colour has to be set on the source DC before the colour-to-mono blit,
            // and is restored straight after so the caller's DC is left as it was.
            uint oldBkColor = GDIPlus.SetBkColor(sourceDC, keyColorRef);
            GDIPlus.BitBlt(monoDC, 0, 0, width, height, sourceDC, 0, 0, GDIPlus.SRCCOPY);
            GDIPlus.SetBkColor(sourceDC, oldBkColor);

            MaskBitmap =  GDIPlus.CreateCompatibleBitmap(sourceDC, width, height);
            // The mask is copied into a colour-compatible bitmap so it can later be ANDed against
            // colour DCs without mono conversion.
            GDIPlus.SelectObject(MaskDC, MaskBitmap);

            

            GDIPlus.BitBlt(MaskDC, 0, 0, width, height, monoDC, 0, 0, GDIPlus.SRCCOPY);
            GDIPlus.DeleteDC(monoDC);
            // The mono DC is deleted first so the bitmap handle it holds is no longer selected
            // when DeleteObject runs.
            GDIPlus.DeleteObject(hbitmap);


            IntPtr maskInvDC =  GDIPlus.CreateCompatibleDC(IntPtr.Zero);
            IntPtr maskInverted =  GDIPlus.CreateCompatibleBitmap(ImageDC, width, height);

            GDIPlus.SelectObject(maskInvDC, maskInverted);
            // The inverted mask is black where the key colour was and white elsewhere.
            GDIPlus.BitBlt(maskInvDC, 0, 0, width, height, MaskDC, 0, 0, GDIPlus.NOTSRCCOPY);


            ImageBitmap = GDIPlus.CreateCompatibleBitmap(sourceDC, width, height);
            GDIPlus.SelectObject(ImageDC, ImageBitmap );

            
            GDIPlus.BitBlt(ImageDC, 0, 0, width, height, sourceDC, 0, 0, GDIPlus.SRCCOPY);
            // ANDing with the inverted mask blacks out key-coloured pixels, so the later SRCPAINT
            // leaves the destination unchanged there.
            GDIPlus.BitBlt(ImageDC, 0, 0, width, height, maskInvDC, 0, 0, GDIPlus.SRCAND);

            GDIPlus.DeleteDC(maskInvDC);
            GDIPlus.DeleteObject(maskInverted);

            // The HDC must be released before the Graphics is disposed, and before any other
            // GetHdc on the same bitmap.
            sourceGraphics.ReleaseHdc(sourceDC);
            sourceGraphics.Dispose();
        }

        /// <summary>
        /// Dispose the bitmaps
        /// </summary>
        public void Dispose()
        {
            // Each DC is deleted before its bitmap handle. Calling Dispose twice passes stale
            // handles to GDI.
            GDIPlus.DeleteDC(MaskDC);
            GDIPlus.DeleteObject(MaskBitmap);
            GDIPlus.DeleteDC(ImageDC);
            GDIPlus.DeleteObject(ImageBitmap);
            GDIPlus.DeleteDC(AlphaDC);
            GDIPlus.DeleteObject(AlphaBitmap);
        }
        
        /// <summary>
        /// Draws the non transparent parts of the bitmap in hdc
        /// </summary>
        /// <param name="hdc">The HDC you want to draw in</param>
        /// <param name="x"> The number of pixels to the right from the protected hdc's origin to the upper-left corner of the destination rectangle.</param>
        /// <param name="y">The number of pixels down from the protected hdc's origin to the upper-left corner of the destination rectangle.</param>
        public void Draw(IntPtr hdc, int x, int y)
        {

            // The order matters: AND with the mask first keeps the destination only where the key
            // colour was, then OR with the blacked-out image paints the opaque pixels.
            GDIPlus.BitBlt(hdc, x, y, width, height, MaskDC, 0, 0, GDIPlus.SRCAND);
            GDIPlus.BitBlt(hdc, x, y, width, height, ImageDC, 0, 0, GDIPlus.SRCPAINT);
        }

        /// <summary>
        /// Draws the non transparent parts of this bitmap in hdc
        /// </summary>
        /// <param name="hdc">The HDC you want to draw in</param>
        /// <param name="x">The number of pixels to the right from the protected hdc's origin to the upper-left corner of the destination rectangle.</param>
        /// <param name="y">The number of pixels down from the protected hdc's origin to the upper-left corner of the destination rectangle.</param>
        /// <param name="width">The width, in pixels of the source and destination rectangles.</param>
        /// <param name="height">The height, in pixels of the source and the destination rectangles.</param>
        /// <param name="xsrc">The x-coordinate, in logical units, of the upper-left corner of the source rectangle.</param>
        /// <param name="ysrc">The y-coordinate, in logical units, of the upper-left corner of the source rectangle.</param>
        public void Draw(IntPtr hdc, int x, int y, int width, int height, int xsrc, int ysrc)
        {
            // The source rectangle must stay within the stored width and height. The parameters
            // shadow the fields, so only the given size is drawn.
            GDIPlus.BitBlt(hdc, x, y, width, height, MaskDC, xsrc, ysrc, GDIPlus.SRCAND);
            GDIPlus.BitBlt(hdc, x, y, width, height, ImageDC, xsrc, ysrc, GDIPlus.SRCPAINT);
        }

        /// <summary>
        /// Draws the non transparent parts with a constant level of alpha into hdc. 0 = 0% non transparent, 255 = 100% non transparent.
        /// </summary>
        /// <param name="hdc">The HDC we want to draw in</param>
        /// <param name="x">The number of pixels to the right from the protected hdc's origin to the upper-left corner of the destination rectangle.</param>
        /// <param name="y">The number of pixels down from the protected hdc's origin to the upper-left corner of the destination rectangle.</param>
        /// <param name="alpha">The level of alpha to use, 0 = 0% non transparent, 255 = 100% non transparent</param>
        public void DrawConstAlpha(IntPtr hdc, int x, int y, byte alpha)
        {
            // Copies the destination background under the image so the composed image can be
            // blended back over itself. Without this the transparent areas would blend whatever
            // was left from the last call.
            GDIPlus.BitBlt(AlphaDC, 0, 0, width, height,
                hdc, x, y, GDIPlus.SRCCOPY);


            GDIPlus.BitBlt(AlphaDC, 0, 0, width, height, MaskDC, 0, 0, GDIPlus.SRCAND);
            GDIPlus.BitBlt(AlphaDC, 0, 0, width, height, ImageDC, 0, 0, GDIPlus.SRCPAINT);

            // BLENDFUNCTION packed into a uint: BlendOp (low byte) and BlendFlags are 0,
            // SourceConstantAlpha goes in bits 16..23, and AlphaFormat stays 0 so no per-pixel
            // alpha is used. For example, alpha 128 gives 0x00800000.
            uint blendFunction = ((uint)alpha) << 16;

            GDIPlus.AlphaBlend(hdc, x, y, width, height,
                AlphaDC, 0, 0, width, height, blendFunction);
        
        }
    }

    /// <summary>
    /// Class for help when loading/finding Bitmap resources in ResourceHelper.
    /// </summary>
    internal class BitmapResourceHelper
    {
        /// <summary>
        /// The manifest name of the resource, e.g. "GPSMissionWM5PPC.Graphics_240x320.header.png".
        /// </summary>
        public string name;

        /// <summary>
        /// The data, shoud be set when loading the resource
        /// </summary>
        public Bitmap data;

        /// <summary>
        /// Counts users of the shared loaded bitmap.
        /// </summary>
        public int referenceCounter;

    }

    /// <summary>
    /// Util class for handling GDIPlus.
    /// </summary>
    public static class GDIPlus
    {
        // BitBlt op codes, see http://msdn.microsoft.com/library/en-us/gdi/bitmaps_3c9a.asp
        public const uint SRCCOPY = 0x00CC0020;
        /// <summary>
        /// Raster operation codes passed as dwRop to BitBlt.
        /// </summary>
        public const uint MERGEPAINT = 0x00BB0226;
        public const uint NOTSRCCOPY = 0x00330008;
        public const uint SRCAND = 0x008800C6;
        public const uint SRCINVERT = 0x00660046;
        public const uint SRCPAINT = 0x00EE0086;
        public const uint SRCERASE = 0x00440328;

        // Pinvokes for GDIPlus
        [System.Runtime.InteropServices.DllImport("CoreDll.dll")]
        public static extern IntPtr CreateCompatibleDC(IntPtr HDC);
        /// <summary>
        /// Creates a bitmap with the specified width, height, and color format (color depth).
        /// </summary>
        /// <param name="height"></param>
        /// <param name="width"></param>
        /// <param name="colrodata"></param>
        /// <param name="planes"></param>
        /// <param name="bitsPerPixel"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("CoreDLL.dll")]
        public static extern IntPtr CreateBitmap(int width, int height, uint planes, uint bitsPerPixel, IntPtr colrodata);
        /// <summary>
        /// Creates a bitmap compatible with the device that is associated with the specified device context.
        /// </summary>
        /// <param name="width"></param>
        /// <param name="height"></param>
        /// <param name="hdc"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("CoreDLL.dll")]
        public static extern IntPtr CreateCompatibleBitmap(IntPtr hdc, int width, int height);
        /// <summary>
        /// Sets the current background color to the specified color value.
        /// </summary>
        /// <param name="crColor"></param>
        /// <param name="hdc"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("CoreDll.dll")]
        public static extern uint SetBkColor(IntPtr hdc, uint crColor);
        /// <summary>
        /// Selects an object into the specified device context (DC). The new object replaces the previous object of the same type.
        /// </summary>
        /// <param name="hdc"></param>
        /// <param name="gdiobj"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("CoreDll.dll")]
        public static extern IntPtr SelectObject(IntPtr hdc, IntPtr gdiobj);
        /// <summary>
        /// Performs a bit-block transfer of the color data corresponding to a rectangle of pixels from the specified source device context into a destination device context.
        /// </summary>
        /// <param name="nXDest"></param>
        /// <param name="nYDest"></param>
        /// <param name="nXSrc"></param>
        /// <param name="nYSrc"></param>
        /// <param name="hdcDest"></param>
        /// <param name="nWidth"></param>
        /// <param name="nHeight"></param>
        /// <param name="dwRop"></param>
        /// <param name="hdcSrc"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("CoreDLL.dll")]
        public static extern bool BitBlt(
            IntPtr hdcDest, // handle to destination  DC
            int nXDest, // x-coord of destination  upper-left corner
            int nYDest, // y-coord of destination  upper-left corner
            int nWidth, // width of destination rectangle
            int nHeight, // height of destination rectangle
            IntPtr hdcSrc, // handle to source DC
            int nXSrc, // x-coordinate of source  upper-left corner
            int nYSrc, // y-coordinate of source  upper-left corner
            uint dwRop // raster operation code
            );
        /// <summary>
        /// Deletes a logical pen, brush, font, bitmap, region, or palette, freeing all system resources associated with the object. After the object is deleted, the specified handle is no longer valid.
        /// </summary>
        /// <param name="gdiobj"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("coredll.dll")]
        public static extern bool DeleteObject(IntPtr gdiobj);
        /// <summary>
        /// Deletes the specified device context (DC).
        /// </summary>
        /// <param name="hdc"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DllImport("coredll.dll")]
        public static extern bool DeleteDC(IntPtr hdc);
        /// <summary>
        /// Displays bitmaps that have transparent or semitransparent pixels.
        /// </summary>
        /// <param name="heightsrc"></param>
        /// <param name="widthsrc"></param>
        /// <param name="ysrc"></param>
        /// <param name="xsrc"></param>
        /// <param name="hdcsrc"></param>
        /// <param name="y"></param>
        /// <param name="x"></param>
        /// <param name="hdcdst"></param>
        /// <param name="height"></param>
        /// <param name="width"></param>
        /// <param name="blendFunc"></param>
        /// <returns></returns>
		[System.Runtime.InteropServices.DllImport("coredll.dll")]
        public static extern bool AlphaBlend(
            IntPtr hdcdst                                                  ,
            int x                                                     ,
            int y                                                     ,
            int width                                                 ,
            int height                                                ,
            IntPtr hdcsrc                                                  ,
            int xsrc                                                  ,
            int ysrc                                                  ,
            int widthsrc                                              ,
            int heightsrc                                             ,
            uint blendFunc)
            ;
    }
}

using System.Drawing;

namespace SeldeTor
{
    /// <summary>
    /// Colours, brushes, pens and fonts shared by the radar and every screen. The screens are
    /// dark with light text; the legends and the radar's parchment and map are light and take
    /// black text. Font sizes are in points, so they suit both layouts.
    /// </summary>
    public static class GlobalDrawingObjects
    {
        public static readonly Color BackgroundColor = Color.Black;
        public static readonly Color TextColor = Color.White;
        public static readonly Color PopupBackgroundColor = Color.FromArgb(21, 21, 21);
        public static readonly Color PopupTextColor = Color.White;

        /// <summary>
        /// Pixels of this colour are left out when an image is drawn with it as colour key.
        /// </summary>
        public static readonly Color globalTransparentColor = Color.FromArgb(255, 0, 255);

        public static readonly Brush textBrush = new SolidBrush(TextColor);
        public static readonly Brush popupTextBrush = new SolidBrush(PopupTextColor);
        public static readonly Brush blackBrush = new SolidBrush(Color.Black);
        public static readonly Brush whiteBrush = new SolidBrush(Color.White);
        public static readonly Brush darkGreyBrush = new SolidBrush(PopupBackgroundColor);
        public static readonly Brush redBrush = new SolidBrush(Color.Red);
        public static readonly Brush blueBrush = new SolidBrush(Color.Blue);

        public static readonly Pen fatRed = new Pen(Color.Red, 3);
        public static readonly Pen fatGreen = new Pen(Color.Green, 3);

        public static readonly Font fontSmall = new Font("Tahoma", 7, FontStyle.Regular);
        public static readonly Font fontSmallBold = new Font("Tahoma", 7, FontStyle.Bold);
        public static readonly Font plainFont = new Font("Tahoma", 8, FontStyle.Regular);
        public static readonly Font defaultFont = new Font("Tahoma", 9, FontStyle.Regular);
        public static readonly Font defaultFontBold = new Font("Tahoma", 9, FontStyle.Bold);
        public static readonly Font defaultFontUnderline = new Font("Tahoma", 9, FontStyle.Underline);
        public static readonly Font fontLarge = new Font("Tahoma", 10, FontStyle.Regular);
        public static readonly Font fontLargeBold = new Font("Tahoma", 10, FontStyle.Bold);
        public static readonly Font fontVeryLarge = new Font("Tahoma", 12, FontStyle.Bold);
    }
}

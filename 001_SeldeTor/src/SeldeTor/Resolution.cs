namespace SeldeTor
{
    /// <summary>
    /// The screen sizes the screens lay out. Each size has one value; the other names are
    /// aliases the screens use for the same value, so a screen that compares with an alias
    /// paints the same layout that BaseScreen.Layout chose.
    /// </summary>
    public enum Resolution
    {
        /// <summary>
        /// 240x320 pixels (QVGA portrait).
        /// </summary>
        WIDTH_240_HEIGHT_320,
        LOW = WIDTH_240_HEIGHT_320,
        Low = WIDTH_240_HEIGHT_320,
        QVGA = WIDTH_240_HEIGHT_320,
        R240_320 = WIDTH_240_HEIGHT_320,
        RESOLUTION_240_320 = WIDTH_240_HEIGHT_320,
        Res_240x320 = WIDTH_240_HEIGHT_320,
        Resolution240 = WIDTH_240_HEIGHT_320,
        Resolution_240x320 = WIDTH_240_HEIGHT_320,
        res240x320 = WIDTH_240_HEIGHT_320,

        /// <summary>
        /// 480x640 pixels (VGA portrait).
        /// </summary>
        WIDTH_480_HEIGHT_640,
        HIGH = WIDTH_480_HEIGHT_640,
        High = WIDTH_480_HEIGHT_640,
        standardLandscape = WIDTH_480_HEIGHT_640,
        R480_640 = WIDTH_480_HEIGHT_640,
        RESOLUTION_480_640 = WIDTH_480_HEIGHT_640,
        Res_480x640 = WIDTH_480_HEIGHT_640,
        Resolution480 = WIDTH_480_HEIGHT_640,
        Resolution_480x640 = WIDTH_480_HEIGHT_640,
        res480x640 = WIDTH_480_HEIGHT_640,

        /// <summary>
        /// Any other screen size: no layout fits, the FallbackControl is shown instead.
        /// </summary>
        UNSUPPORTED
    }
}

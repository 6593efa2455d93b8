namespace SeldeTor
{
    /// <summary>
    /// The screen sizes the screens lay out.
    /// </summary>
    public enum Resolution
    {
        /// <summary>
        /// 240x320 pixels (QVGA portrait).
        /// </summary>
        WIDTH_240_HEIGHT_320,

        /// <summary>
        /// 480x640 pixels (VGA portrait).
        /// </summary>
        WIDTH_480_HEIGHT_640,

        /// <summary>
        /// Any other screen size: no layout fits, the FallbackControl is shown instead.
        /// </summary>
        UNSUPPORTED
    }
}

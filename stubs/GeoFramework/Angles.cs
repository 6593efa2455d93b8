// Stand-in for the GeoFramework GPS library: angle types (Latitude, Longitude, Azimuth, Radian).
using System;
using System.Globalization;

namespace GeoFramework
{
    /// <summary>A latitude in signed decimal degrees (south is negative).</summary>
    public struct Latitude
    {
        /// <summary>Creates a latitude from decimal degrees.</summary>
        public Latitude(double decimalDegrees) => DecimalDegrees = decimalDegrees;

        /// <summary>The signed value in decimal degrees.</summary>
        public double DecimalDegrees { get; }

        /// <summary>Degrees, minutes, seconds to 0.0001" (about 3 mm) and hemisphere, e.g. 49°00'28.8000"N.</summary>
        public override string ToString() => AngleFormat.Dms(DecimalDegrees, DecimalDegrees < 0 ? 'S' : 'N');
    }

    /// <summary>A longitude in signed decimal degrees (west is negative).</summary>
    public struct Longitude
    {
        /// <summary>Creates a longitude from decimal degrees.</summary>
        public Longitude(double decimalDegrees) => DecimalDegrees = decimalDegrees;

        /// <summary>The signed value in decimal degrees.</summary>
        public double DecimalDegrees { get; }

        /// <summary>Degrees, minutes, seconds to 0.0001" and hemisphere, e.g. 8°24'36.0000"E.</summary>
        public override string ToString() => AngleFormat.Dms(DecimalDegrees, DecimalDegrees < 0 ? 'W' : 'E');
    }

    /// <summary>A direction in degrees clockwise from true north; values are never normalised.</summary>
    public struct Azimuth
    {
        /// <summary>Due north (0°).</summary>
        public static readonly Azimuth North = new Azimuth(0);

        /// <summary>Creates an azimuth from decimal degrees, kept as given.</summary>
        public Azimuth(double decimalDegrees) => DecimalDegrees = decimalDegrees;

        /// <summary>The value in decimal degrees.</summary>
        public double DecimalDegrees { get; }

        /// <summary>The largest whole degree not above this value.</summary>
        public Azimuth Floor() => new Azimuth(Math.Floor(DecimalDegrees));

        /// <summary>The plain product, not normalised.</summary>
        public Azimuth Multiply(double value) => new Azimuth(DecimalDegrees * value);

        /// <summary>The same angle in radians.</summary>
        public Radian ToRadians() => new Radian(DecimalDegrees * Math.PI / 180.0);
    }

    /// <summary>A number of radians; Sine and Cosine return their result as a Radian.</summary>
    public struct Radian
    {
        /// <summary>Creates a value in radians.</summary>
        public Radian(double value) => Value = value;

        /// <summary>The number.</summary>
        public double Value { get; }

        /// <summary>The sum of both angles.</summary>
        public Radian Add(Radian other) => new Radian(Value + other.Value);

        /// <summary>The sine of this angle.</summary>
        public Radian Sine() => new Radian(Math.Sin(Value));

        /// <summary>The cosine of this angle.</summary>
        public Radian Cosine() => new Radian(Math.Cos(Value));
    }

    /// <summary>Culture-invariant degrees/minutes/seconds text.</summary>
    internal static class AngleFormat
    {
        /// <summary>Rounds to whole 0.0001" first, so seconds never print as 60.</summary>
        internal static string Dms(double degrees, char hemisphere)
        {
            long units = (long)Math.Round(Math.Abs(degrees) * 36000000.0);
            return string.Format(CultureInfo.InvariantCulture, "{0}\u00B0{1:00}'{2:00.0000}\"{3}",
                units / 36000000, units % 36000000 / 600000, units % 600000 / 10000.0, hemisphere);
        }
    }
}

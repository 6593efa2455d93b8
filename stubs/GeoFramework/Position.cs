// Stand-in for the GeoFramework GPS library: Position with WGS84 geodesic calculations.
using System;
using System.Globalization;

namespace GeoFramework
{
    /// <summary>A point on the earth's surface; distances and bearings use the WGS84 ellipsoid.</summary>
    public class Position
    {
        private const double A = 6378137.0, F = 1 / 298.257223563, B = A * (1 - F);
        private const double Rad = Math.PI / 180.0;

        /// <summary>Latitude 0, longitude 0.</summary>
        public Position()
        {
        }

        /// <summary>Builds a position from its parts.</summary>
        public Position(Latitude latitude, Longitude longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        /// <summary>Copies another position.</summary>
        public Position(Position value) : this(value.Latitude, value.Longitude)
        {
        }

        /// <summary>Parses "latitude, longitude" in invariant decimal degrees, e.g. "49.008, 8.41".</summary>
        public Position(string value)
        {
            string[] parts = value.Split(',');
            if (parts.Length != 2)
            {
                throw new FormatException("Expected \"latitude, longitude\": " + value);
            }
            Latitude = new Latitude(Parse(parts[0], CultureInfo.InvariantCulture, 90));
            Longitude = new Longitude(Parse(parts[1], CultureInfo.InvariantCulture, 180));
        }

        /// <summary>Parses decimal degrees with the given culture; throws on bad or out-of-range input.</summary>
        public Position(string latitude, string longitude, CultureInfo culture)
        {
            Latitude = new Latitude(Parse(latitude, culture, 90));
            Longitude = new Longitude(Parse(longitude, culture, 180));
        }

        /// <summary>The latitude.</summary>
        public Latitude Latitude { get; }

        /// <summary>The longitude.</summary>
        public Longitude Longitude { get; }

        /// <summary>Geodesic distance in metres (Vincenty; haversine if that does not converge).</summary>
        public Distance DistanceTo(Position destination)
        {
            Inverse(destination, out double meters, out _);
            return new Distance(meters, DistanceUnit.Meters);
        }

        /// <summary>Initial bearing towards destination, clockwise from true north, in [0,360).</summary>
        public Azimuth BearingTo(Position destination)
        {
            Inverse(destination, out _, out double bearing);
            return new Azimuth(bearing);
        }

        /// <summary>The point reached by going distance along the geodesic starting at bearing (Vincenty direct).</summary>
        public Position TranslateTo(Azimuth bearing, Distance distance)
        {
            double s = distance.ToMeters().Value, a1 = bearing.DecimalDegrees * Rad;
            double sinA1 = Math.Sin(a1), cosA1 = Math.Cos(a1);
            double tanU1 = (1 - F) * Math.Tan(Latitude.DecimalDegrees * Rad);
            double cosU1 = 1 / Math.Sqrt(1 + tanU1 * tanU1), sinU1 = tanU1 * cosU1;
            double sigma1 = Math.Atan2(tanU1, cosA1), sinA = cosU1 * sinA1, cos2A = 1 - sinA * sinA;
            double ac = Coefficients(cos2A, out double bc), sigma = s / (B * ac), last = double.MaxValue;
            for (int i = 0; i < 200 && Math.Abs(sigma - last) > 1e-12; i++)
            {
                last = sigma;
                sigma = s / (B * ac) + DeltaSigma(bc, Math.Sin(sigma), Math.Cos(sigma), Math.Cos(2 * sigma1 + sigma));
            }
            double cos2Sm = Math.Cos(2 * sigma1 + sigma), sinS = Math.Sin(sigma), cosS = Math.Cos(sigma);
            double t = sinU1 * sinS - cosU1 * cosS * cosA1;
            double lat2 = Math.Atan2(sinU1 * cosS + cosU1 * sinS * cosA1, (1 - F) * Math.Sqrt(sinA * sinA + t * t));
            double lambda = Math.Atan2(sinS * sinA1, cosU1 * cosS - sinU1 * sinS * cosA1);
            double c = F / 16 * cos2A * (4 + F * (4 - 3 * cos2A));
            double l = lambda - (1 - c) * F * sinA * (sigma + c * sinS * (cos2Sm + c * cosS * (-1 + 2 * cos2Sm * cos2Sm)));
            double lon2 = Longitude.DecimalDegrees + l / Rad;
            return new Position(new Latitude(lat2 / Rad), new Longitude(lon2 - 360.0 * Math.Floor((lon2 + 180.0) / 360.0)));
        }

        /// <summary>Latitude and longitude in degrees, minutes and seconds.</summary>
        public override string ToString() => Latitude + ", " + Longitude;

        private static double Parse(string text, CultureInfo culture, double limit)
        {
            double v = double.Parse(text.Trim(), NumberStyles.Float, culture);
            if (double.IsNaN(v) || Math.Abs(v) > limit)
            {
                throw new ArgumentOutOfRangeException(nameof(text), text, "Coordinate out of range.");
            }
            return v;
        }

        private static double Coefficients(double cos2A, out double bc)
        {
            double u2 = cos2A * (A * A - B * B) / (B * B);
            bc = u2 / 1024 * (256 + u2 * (-128 + u2 * (74 - 47 * u2)));
            return 1 + u2 / 16384 * (4096 + u2 * (-768 + u2 * (320 - 175 * u2)));
        }

        private static double DeltaSigma(double bc, double sinS, double cosS, double cos2Sm) =>
            bc * sinS * (cos2Sm + bc / 4 * (cosS * (-1 + 2 * cos2Sm * cos2Sm)
                - bc / 6 * cos2Sm * (-3 + 4 * sinS * sinS) * (-3 + 4 * cos2Sm * cos2Sm)));

        /// <summary>Vincenty inverse on WGS84; spherical (mean radius) if it does not converge.</summary>
        private void Inverse(Position to, out double meters, out double bearing)
        {
            double lat1 = Latitude.DecimalDegrees * Rad, lat2 = to.Latitude.DecimalDegrees * Rad;
            double l = (to.Longitude.DecimalDegrees - Longitude.DecimalDegrees) * Rad, lambda = l;
            double u1 = Math.Atan((1 - F) * Math.Tan(lat1)), u2 = Math.Atan((1 - F) * Math.Tan(lat2));
            double sinU1 = Math.Sin(u1), cosU1 = Math.Cos(u1), sinU2 = Math.Sin(u2), cosU2 = Math.Cos(u2);
            for (int i = 0; i < 200 && Math.Abs(lambda) <= 1.5 * Math.PI; i++)
            {
                double x = cosU2 * Math.Sin(lambda), y = cosU1 * sinU2 - sinU1 * cosU2 * Math.Cos(lambda);
                double sinS = Math.Sqrt(x * x + y * y), cosS = sinU1 * sinU2 + cosU1 * cosU2 * Math.Cos(lambda);
                if (sinS == 0)
                {
                    meters = bearing = 0;
                    return;
                }
                double sigma = Math.Atan2(sinS, cosS), sinA = cosU1 * cosU2 * Math.Sin(lambda) / sinS;
                double cos2A = 1 - sinA * sinA, cos2Sm = cos2A != 0 ? cosS - 2 * sinU1 * sinU2 / cos2A : 0;
                double c = F / 16 * cos2A * (4 + F * (4 - 3 * cos2A)), prev = lambda;
                lambda = l + (1 - c) * F * sinA * (sigma + c * sinS * (cos2Sm + c * cosS * (-1 + 2 * cos2Sm * cos2Sm)));
                if (Math.Abs(lambda - prev) < 1e-12)
                {
                    double ac = Coefficients(cos2A, out double bc);
                    meters = B * ac * (sigma - DeltaSigma(bc, sinS, cosS, cos2Sm));
                    bearing = Normalize(Math.Atan2(cosU2 * Math.Sin(lambda), cosU1 * sinU2 - sinU1 * cosU2 * Math.Cos(lambda)));
                    return;
                }
            }
            double h = Math.Pow(Math.Sin((lat2 - lat1) / 2), 2) + Math.Cos(lat1) * Math.Cos(lat2) * Math.Pow(Math.Sin(l / 2), 2);
            meters = 2 * 6371008.8 * Math.Asin(Math.Min(1, Math.Sqrt(h)));
            bearing = Normalize(Math.Atan2(Math.Sin(l) * Math.Cos(lat2), Math.Cos(lat1) * Math.Sin(lat2) - Math.Sin(lat1) * Math.Cos(lat2) * Math.Cos(l)));
        }

        /// <summary>Radians to degrees in [0,360).</summary>
        private static double Normalize(double radians)
        {
            double d = radians / Rad % 360.0;
            d = d < 0 ? d + 360.0 : d;
            return d >= 360.0 ? 0 : d;
        }
    }
}

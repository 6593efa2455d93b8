// Stand-in for the GeoFramework GPS library: Distance and DistanceUnit.
namespace GeoFramework
{
    /// <summary>Units of a Distance; Meters is the default (0).</summary>
    public enum DistanceUnit
    {
        Meters = 0,
        Kilometers,
        StatuteMiles
    }

    /// <summary>A length in a unit; default(Distance) is 0 metres and empty.</summary>
    public struct Distance
    {
        private readonly DistanceUnit unit;

        /// <summary>Creates a distance of value in the given unit.</summary>
        public Distance(double value, DistanceUnit unit)
        {
            Value = value;
            this.unit = unit;
        }

        /// <summary>The number in this distance's unit.</summary>
        public double Value { get; }

        /// <summary>True when Value is 0, whatever the unit.</summary>
        public bool IsEmpty => Value == 0;

        /// <summary>The sum, in this distance's unit.</summary>
        public Distance Add(Distance other) => new Distance(Value + other.In(unit), unit);

        /// <summary>Unit-aware comparison.</summary>
        public bool IsGreaterThan(Distance other) => Meters > other.Meters;

        /// <summary>Unit-aware comparison.</summary>
        public bool IsLessThan(Distance other) => Meters < other.Meters;

        /// <summary>The same length in metres.</summary>
        public Distance ToMeters() => new Distance(In(DistanceUnit.Meters), DistanceUnit.Meters);

        /// <summary>The same length in kilometres.</summary>
        public Distance ToKilometers() => new Distance(In(DistanceUnit.Kilometers), DistanceUnit.Kilometers);

        private double Meters => Value * MetersPer(unit);

        private double In(DistanceUnit target) => target == unit ? Value : Meters / MetersPer(target);

        private static double MetersPer(DistanceUnit u) =>
            u == DistanceUnit.Kilometers ? 1000.0 : u == DistanceUnit.StatuteMiles ? 1609.344 : 1.0;
    }
}

/*
 * Wraps a DateTime that is converted to UTC when it is built, so arithmetic and comparisons all
 * run in one time zone. Each operator or Add method that yields a UtcDateTime goes back through
 * the implicit conversion, and so through the constructor.
 */
using System;

namespace brilevio.Licensing.TimeHandling
{
    internal struct UtcDateTime : IEquatable<UtcDateTime>
    {
        private DateTime _value;

        public UtcDateTime(DateTime value)
        {
            // ToUniversalTime treats an Unspecified kind as local time and returns a value of Utc
            // kind unchanged, so re-wrapping results never shifts them twice.
            _value = value.ToUniversalTime();
        }

        public static UtcDateTime operator +(UtcDateTime dt, TimeSpan ts) => (UtcDateTime) (dt._value + ts);
        public static UtcDateTime operator -(UtcDateTime dt, TimeSpan ts) => (UtcDateTime) (dt._value - ts);
        /// <summary>
        /// Both operands are already UTC, so the difference is true elapsed time even across a
        /// daylight-saving change.
        /// </summary>
        public static TimeSpan operator -(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value - dt2._value);
        public static bool operator <(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value < dt2._value);
        public static bool operator >(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value > dt2._value);
        public static bool operator <=(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value <= dt2._value);
        public static bool operator >=(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value >= dt2._value);
        /// <summary>
        /// DateTime equality compares ticks only and ignores Kind.
        /// </summary>
        public static bool operator ==(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value == dt2._value);
        public static bool operator !=(UtcDateTime dt1, UtcDateTime dt2) => (dt1._value != dt2._value);

        public static implicit operator UtcDateTime(DateTime dt) => new UtcDateTime(dt);

        public UtcDateTime AddDays(double value) => (UtcDateTime) _value.AddDays(value);
        public UtcDateTime AddMinutes(double value) => (UtcDateTime) _value.AddMinutes(value);
        public DateTime AsDateTime() => _value;

        public override bool Equals(object obj)
        {
            return (obj is UtcDateTime) && Equals((UtcDateTime) obj);
        }

        public bool Equals(UtcDateTime other)
        {
            return _value == other._value;
        }

        public override int GetHashCode()
        {
            return _value.GetHashCode();
        }
    }
}

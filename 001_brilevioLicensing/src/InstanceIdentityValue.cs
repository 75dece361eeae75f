using brilevio.Licensing.Utilities;
using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// A value in an instance identity.
    /// </summary>
    public class InstanceIdentityValue
    {
        internal const bool DefaultCaseSensitive = true;
        internal const int DefaultWeight = 1;
        /// <summary>
        /// Applied even to single-string values, whose constructor has no parameter for it.
        /// </summary>
        internal const int DefaultMaxArrayValueDifference = 1;

        /// <summary>
        /// Constructs an <see cref="InstanceIdentityValue"/> with a <c>string</c> value.
        /// </summary>
        /// <param name="value">The value, which cannot be <c>null</c>.</param>
        /// <param name="caseSensitive">Whether the value is case-sensitive.</param>
        /// <param name="weight">The weight to use when comparing this value.</param>
        /// <exception cref="ArgumentNullException"><paramref name="value"/> is <c>null</c>.</exception>
        public InstanceIdentityValue(string value, bool caseSensitive = DefaultCaseSensitive, int weight = DefaultWeight)
        {
            // Only null is rejected. An empty string is accepted as a value.
            if (value == null)
            {
                throw new ArgumentNullException(nameof(value));
            }

            this.Value = value;
            this.CaseSensitive = caseSensitive;
            this.Weight = weight;
            this.MaxArrayValueDifference = DefaultMaxArrayValueDifference;
        }

        /// <summary>
        /// Constructs an <see cref="InstanceIdentityValue"/> with a string array value.
        /// </summary>
        /// <param name="value">The value, which cannot be <c>null</c>. This is assumed to be the ownership of the <see cref="InstanceIdentityValue"/> and should not be modified outside of the context of the created <see cref="InstanceIdentityValue"/>.</param>
        /// <param name="caseSensitive">Whether the value is case-sensitive.</param>
        /// <param name="weight">The weight to use when comparing this value.</param>
        /// <param name="maxArrayValueDifference">The value used to specify how many array values can mismatch and still be valid. This value should not be greater than the size of the value array.</param>
        /// <exception cref="ArgumentNullException"><paramref name="value"/> is <c>null</c>.</exception>
        public InstanceIdentityValue(string[] value, bool caseSensitive = DefaultCaseSensitive, int weight = DefaultWeight, int maxArrayValueDifference = DefaultMaxArrayValueDifference)
        {
            // Only null is rejected. An empty array and null elements are accepted.
            if (value == null)
            {
                throw new ArgumentNullException(nameof(value));
            }

            // The array is stored by reference, not copied. Changes the caller later makes to it
            // show through Value.
            this.Value = value;
            this.CaseSensitive = caseSensitive;
            this.Weight = weight;
            // Not checked against the array length. For example, 3 with a two-element array is
            // accepted.
            this.MaxArrayValueDifference = maxArrayValueDifference;
        }

        /// <summary>
        /// Gets the value, either a <c>string</c> or <c>string[]</c>.
        /// </summary>
        public object Value { get; }

        /// <summary>
        /// Gets whether the value is case-sensitive.
        /// </summary>
        public bool CaseSensitive { get; }

        /// <summary>
        /// Gets the weight to use when comparing this value.
        /// </summary>
        public int Weight { get; }

        /// <summary>
        /// Gets the value used to specify how many array values can mismatch and still be valid. This value should not be greater than the size of the value array.
        /// </summary>
        public int MaxArrayValueDifference { get; }
    }
}

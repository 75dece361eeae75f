using brilevio.Licensing.Utilities;
using System;
using System.Collections.Generic;

namespace brilevio.Licensing
{
    /// <summary>
    /// Extension methods for <see cref="InstanceIdentity"/>.
    /// </summary>
    public static class InstanceIdentityExtensions
    {
        /// <summary>
        /// Adds the given value to the instance identity and returns the identity object.
        /// </summary>
        /// <param name="identity">Instance identity.</param>
        /// <param name="key">The key to add.</param>
        /// <param name="value">The value to add. This is assumed to be the ownership of the <see cref="InstanceIdentity"/>, which may modify it internally.</param>
        /// <exception cref="ArgumentNullException"><paramref name="identity"/> or <paramref name="value"/> is <c>null</c>.</exception>
        /// <exception cref="ArgumentException"><paramref name="identity"/> already contains an instance identity value with the given key.</exception>
        /// <returns><paramref name="identity" />.</returns>
        public static InstanceIdentity AddValue(this InstanceIdentity identity, string key, InstanceIdentityValue value)
        {
            // Only identity is checked here. Key and value handling is left to Values.Add.
            if (identity == null)
            {
                throw new ArgumentNullException(nameof(identity));
            }

            // The same identity is returned so that calls can be chained, for example
            // identity.AddValue(a, x).AddValue(b, y).
            identity.Values.Add(key, value);
            return identity;
        }
    }

    /// <summary>
    /// Contains values for identifying a license instance.
    /// </summary>
    public class InstanceIdentityValueDictionary : ExtensibleDictionary<string, InstanceIdentityValue>
    {
        /// <summary>
        /// Creates a new <see cref="InstanceIdentityValueDictionary"/>.
        /// </summary>
        public InstanceIdentityValueDictionary() : this(StringComparer.OrdinalIgnoreCase)
        {
        }

        /// <summary>
        /// Creates a new <see cref="InstanceIdentityValueDictionary"/> using the specified equality comparer for keys.
        /// </summary>
        /// <param name="comparer">The equality comparer for keys.</param>
        public InstanceIdentityValueDictionary(IEqualityComparer<string> comparer) : base(comparer)
        {
        }

        /// <summary>
        /// Adds the given item to the dictionary.
        /// </summary>
        /// <param name="key">The key to add.</param>
        /// <param name="value">The value to add.</param>
        /// <exception cref="ArgumentNullException"><paramref name="value"/> is <c>null</c>.</exception>
        protected override void AddItem(string key, InstanceIdentityValue value)
        {
            // Both the add path and the set path reject null. No value stored through either can
            // be null, so readers of Values need no null check.
            if (value == null)
            {
                throw new ArgumentNullException(nameof(value));
            }
            base.AddItem(key, value);
        }

        /// <summary>
        /// Sets the given item in the dictionary.
        /// </summary>
        /// <param name="key">The key to set.</param>
        /// <param name="value">The value to set.</param>
        /// <exception cref="ArgumentNullException"><paramref name="value"/> is <c>null</c>.</exception>
        protected override void SetItem(string key, InstanceIdentityValue value)
        {
            // Without this override, assigning through the indexer could store null even though
            // adding cannot.
            if (value == null)
            {
                throw new ArgumentNullException(nameof(value));
            }
            base.SetItem(key, value);
        }
    }
}

using System;
using System.Collections.Generic;

namespace brilevio.Licensing
{
    /// <summary>
    /// Instance identity information.
    /// </summary>
    public class InstanceIdentity
    {
        internal const int DefaultVersion = 1;
        internal const int DefaultMaximumMismatchCount = 1;

        /// <summary>
        /// Constructs a new <see cref="InstanceIdentity"/>.
        /// </summary>
        /// <param name="values">A collection of values, which will initialize the state of the new instance identity object.</param>
        /// <param name="version">The instance identity schema version to use. Should only be non-default to upgrade to newer versions.</param>
        /// <param name="maximumMismatchCount">The maximum number of mismatched instance identity values to consider the identity still valid.</param>
        public InstanceIdentity(IEnumerable<KeyValuePair<string, InstanceIdentityValue>> values = null, int version = DefaultVersion, int maximumMismatchCount = DefaultMaximumMismatchCount)
        {
            // Keys compare ordinal ignore-case, so host_name and HOST_NAME are the same key.
            this.Values = new InstanceIdentityValueDictionary(StringComparer.OrdinalIgnoreCase);

            if(values != null)
            {
                // Entries are added one at a time in enumeration order. Two keys equal apart from
                // case therefore meet the dictionary's duplicate handling.
                foreach(var kvp in values)
                {
                    this.Values.Add(kvp.Key, kvp.Value);
                }
            }

            // Version and MaximumMismatchCount are stored unchecked. Zero and negative values are
            // accepted as given.
            this.Version = version;
            this.MaximumMismatchCount = maximumMismatchCount;
        }

        /// <summary>
        /// The version for this identity.
        /// </summary>
        public int Version { get; }

        /// <summary>
        /// The maximum number of mismatched instance identity values to consider the identity still valid.
        /// </summary>
        /// <remarks>Only xor-capable instance identity values are considered for this number. Values which incrementally change the instance identity, for example, will not count towards these mismatches.</remarks>
        public int MaximumMismatchCount { get; }

        /// <summary>
        /// Gets the <see cref="InstanceIdentityValueDictionary"/> that this instance identity contains.
        /// </summary>
        public InstanceIdentityValueDictionary Values { get; }
    }
}

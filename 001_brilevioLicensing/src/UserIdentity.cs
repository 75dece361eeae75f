using System;
using System.Collections.Generic;

namespace brilevio.Licensing
{
    /// <summary>
    /// User identity information.
    /// </summary>
    /// <seealso cref="Product.ProvideUser(UserInfo, ControlStrategy)"/>
    public class UserIdentity
    {
        internal const int DefaultVersion = 1;

        /// <summary>
        /// Gets the version number of this identity.
        /// </summary>
        public int Version { get; }

        /// <summary>
        /// Constructs a <see cref="UserIdentity"/>.
        /// </summary>
        /// <param name="version">The user identity schema version to use. Should only be non-default to upgrade to newer versions.</param>
        public UserIdentity(int version = DefaultVersion)
        {
            // Keys compare ordinal ignore-case, so keys that differ only in case are the same key.
            this.Data = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            this.Version = version;
        }

        /// <summary>
        /// Constructs a <see cref="UserIdentity"/> with the provided values.
        /// </summary>
        /// <param name="data">A collection of values which will initialize the state of the new user identity object.</param>
        /// <param name="version">The user identity schema version to use. Should only be non-default to upgrade to newer versions.</param>
        public UserIdentity(IEnumerable<KeyValuePair<string, string>> data, int version = DefaultVersion) : this(version)
        {
            // Null data leaves Data empty. A duplicate key, ignoring case, makes Dictionary.Add
            // throw ArgumentException.
            if (data != null)
            {
                foreach (var v in data)
                {
                    this.Data.Add(v);
                }
            }
        }

        /// <summary>
        /// The data associated with this user.
        /// </summary>
        public IDictionary<string, string> Data { get; }
    }
}

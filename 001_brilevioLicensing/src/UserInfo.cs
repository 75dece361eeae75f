using System;
using System.Collections.Generic;

namespace brilevio.Licensing
{
    /// <summary>
    /// Information about a user.
    /// </summary>
    /// <seealso cref="Product.ProvideUser(UserInfo, ControlStrategy)"/>
    public struct UserInfo
    {
        /// <summary>
        /// Construct a new <see cref="UserInfo"/> structure.
        /// </summary>
        /// <param name="name">The user's name. Assigned to the <c>Name</c> property.</param>
        /// <param name="email">The user's email address. Assigned to the <c>Email</c> property.</param>
        public UserInfo(string name, string email)
        {
            // Only the constructors check for null. default(UserInfo) and the public setters
            // bypass these checks, and a default value also has a null AdditionalData.
            if (name == null)
            {
                throw new ArgumentNullException(nameof(name));
            }
            if (email == null)
            {
                throw new ArgumentNullException(nameof(email));
            }

            this.Name = name;
            this.Email = email;
            // Keys compare ordinal ignore-case, the same as in UserIdentity.Data.
            this.AdditionalData = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Construct a new <see cref="UserInfo"/> structure.
        /// </summary>
        /// <param name="name">The user's name. Assigned to the <see cref="Name"/> property.</param>
        /// <param name="email">The user's email address. Assigned to the <see cref="Email"/> property.</param>
        /// <param name="data">A collection of values which will be used to populate <see cref="AdditionalData"/></param>
        public UserInfo(string name, string email, IEnumerable<KeyValuePair<string, string>> data = null) : this(name, email)
        {
            // Entries are copied after the two-argument constructor has run. A duplicate key,
            // ignoring case, throws ArgumentException.
            if (data != null)
            {
                foreach(var v in data)
                {
                    this.AdditionalData.Add(v);
                }
            }
        }

        /// <summary>
        /// Gets or sets the user's name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the user's email address.
        /// </summary>
        public string Email { get; set; }

        /// <summary>
        /// Gets a dictionary of additional data associated with this user.
        /// </summary>
        public IDictionary<string, string> AdditionalData { get; }

        internal void Verify()
        {
            // Checked again here because the public setters may have set Name or Email to null
            // after construction.
            if (this.Name == null)
            {
                throw new ArgumentNullException("User name cannot be null");
            }
            if (this.Email == null)
            {
                throw new ArgumentNullException("User email cannot be null");
            }
        }
    }
}

/*
 * Wraps a value that is either one string or a string array, and rejects null. Callers can test
 * which form it holds, read it back typed, count its items and enumerate it as strings. Implicit
 * conversions let a plain string or array be passed wherever the wrapper is expected.
 */
using System;
using System.Collections.Generic;

namespace brilevio.Licensing
{
    internal class StringOrStringArray : IEnumerable<string>
    {
        public StringOrStringArray(string value)
        {
            if (value == null) { throw new ArgumentNullException(nameof(value)); }

            this.Value = value;
        }

        public StringOrStringArray(string[] value)
        {
            if (value == null) { throw new ArgumentNullException(nameof(value)); }

            this.Value = value;
        }

        /// <summary>
        /// A null string passed through this conversion reaches the constructor and throws
        /// ArgumentNullException.
        /// </summary>
        public static implicit operator StringOrStringArray(string value)
        {
            return new StringOrStringArray(value);
        }

        public static implicit operator StringOrStringArray(string[] value)
        {
            return new StringOrStringArray(value);
        }

        /// <summary>
        /// Explicit because it throws InvalidOperationException when the wrapper holds an array; a
        /// null wrapper throws NullReferenceException.
        /// </summary>
        public static explicit operator string(StringOrStringArray value)
        {
            return value.String;
        }

        public static explicit operator string[](StringOrStringArray value)
        {
            return value.StringArray;
        }

        public object Value { get; }

        public string String
        {
            get
            {
                if (!(this.Value is string v))
                {
                    throw new InvalidOperationException("Value is not a string.");
                }
                return v;
            }
        }

        public string[] StringArray
        {
            get
            {
                if (!(this.Value is string[] v))
                {
                    throw new InvalidOperationException("Value is not a string array.");
                }
                return v;
            }
        }

        public int Count
        {
            get
            {
                // A single string counts as 1, and an array counts its length, so an empty array
                // gives 0.
                return this.IsString ? 1 : this.StringArray.Length;
            }
        }

        public bool IsString => this.Value is string;

        /// <summary>
        /// The constructors accept only string or string[], so a value that is not a string is an
        /// array.
        /// </summary>
        public bool IsStringArray => !this.IsString;

        public IEnumerator<string> GetEnumerator()
        {
            // An array yields each element in order, null elements included; a single string
            // yields itself once.
            if (this.Value is string[] strArray)
            {
                foreach (var item in strArray)
                {
                    yield return item;
                }
            }
            else
            {
                yield return (string)this.Value;
            }
        }

        /// <summary>
        /// Non-generic enumeration goes through the typed enumerator, so both give the same
        /// sequence.
        /// </summary>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}

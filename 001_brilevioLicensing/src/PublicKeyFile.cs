using System;
using System.IO;

namespace brilevio.Licensing
{
    /// <summary>
    /// Represents the content of an BrileVio PFLX certificate.
    /// </summary>
    public class PublicKeyFile
    {
        /// <summary>
        /// Reads a public key file and parses it.
        /// </summary>
        /// <param name="path">Path to the public key file.</param>
        /// <returns>A <see cref="PublicKeyFile"/> object representing the file content.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="path"/> is <c>null</c>.</exception>
        /// <exception cref="DirectoryNotFoundException">The specified path is invalid, such as being on an unmapped drive.</exception>
        /// <exception cref="IOException">An I/O error occurred while opening the file.</exception>
        /// <exception cref="UnauthorizedAccessException">path specified a directory or cannot be accessed.</exception>
        /// <exception cref="PathTooLongException">The specified path, file name, or both exceed the system-defined maximum length. For example, for-based platforms, paths must be less than 248 characters, and file names must be less than 260 characters.</exception>
        /// <exception cref="NotSupportedException"><paramref name="path"/> is in an invalid format.</exception>
        /// <exception cref="SecurityException">The caller does not have the required permission.</exception>
        public static PublicKeyFile ReadFrom(string path)
        {
            // Reads the whole file as text with File.ReadAllText. The encoding is detected from a
            // byte order mark, with UTF-8 otherwise.
            return new PublicKeyFile(File.ReadAllText(path));
        }

        /// <summary>
        /// Parses a public key file from a string.
        /// </summary>
        /// <param name="fileText">File content string.</param>
        /// <returns>A <see cref="PublicKeyFile"/> object representing the file content.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="fileText"/> is <c>null</c>.</exception>
        public static PublicKeyFile Create(string fileText)
        {
            // The text is handed through as given, with no check of its form at this point.
            return new PublicKeyFile(fileText);
        }

        internal string FileText { get; }

        private PublicKeyFile(string fileText)
        {
            // Stored verbatim as the only state. Other code in the assembly reads it through the
            // internal FileText.
            this.FileText = fileText;
        }
    }
}

using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// Contains information about the results of a call to Product.GetCurrentRelease.
    /// </summary>
    public class CurrentReleaseResult
    {
        /// <summary>
        /// <c>true</c> if the operation was successful.
        /// </summary>
        public bool Success { get; }

        /// <summary>
        /// If <c>Success</c> is <c>false</c>, this property gives information about the error that occurred.
        /// </summary>
        public string ErrorMessage { get; }

        /// <summary>
        /// Indicates whether the product was found to have any releases or not.
        /// </summary>
        /// <value><c>true</c> if the product has a current release; <c>false</c> if the product does not have any releases, or if the operation failed.</value>
        public bool HasCurrentRelease { get { return this.Tag != null; } }

        /// <summary>
        /// If <c>HasCurrentRelease</c> is <c>true</c>, this property is the most recent release tag of the product.
        /// </summary>
        /// <value>The release tag, or <c>null</c> if <c>HasCurrentRelease</c> is <c>false</c>.</value>
        public string Tag { get; }

        /// <summary>
        /// If <c>HasCurrentRelease</c> is <c>true</c>, this property is the release's additional data.
        /// </summary>
        /// <value>The release data, or <c>null</c> if <c>HasCurrentRelease</c> is <c>false</c>.</value>
        public string Data { get; }

        /// <summary>
        /// Gets an object representing a error during the operation.
        /// </summary>
        /// <param name="errorMessage">Error information.</param>
        /// <returns></returns>
        public static CurrentReleaseResult GetError(string errorMessage)
        {
            // Tag is null here, so HasCurrentRelease is false for every error result; Success
            // being false is what tells it apart from a successful lookup that found no release.
            return new CurrentReleaseResult(false, errorMessage, null, null);
        }

        /// <summary>
        /// Gets an object representing a successful operation in which no current release was found.
        /// </summary>
        /// <returns></returns>
        public static CurrentReleaseResult GetSuccessWithoutCurrentRelease()
        {
            // Success with a null Tag, so HasCurrentRelease is false and Data is null.
            return new CurrentReleaseResult(true, null, null, null);
        }
        
        /// <summary>
        /// Gets an object representing a successful operation in which a current release was found.
        /// </summary>
        /// <returns></returns>
        /// <param name="tag">Current release tag.</param>
        /// <param name="data">Current release additional data.</param>
        /// <exception cref="ArgumentNullException"><paramref name="tag"/> was null.</exception>
        public static CurrentReleaseResult GetSuccess(string tag, string data)
        {
            // HasCurrentRelease is derived from Tag alone, so a null tag would make a found
            // release look like no release at all.
            if (tag == null)
            {
                throw new ArgumentNullException(nameof(tag));
            }
            return new CurrentReleaseResult(true, null, tag, data);
        }

        /// <summary>
        /// Private so that results come only from the three factories above, which keep Success,
        /// ErrorMessage and Tag consistent with each other. Data may be null even when a tag is
        /// present.
        /// </summary>
        private CurrentReleaseResult(bool success, string errorMessage, string tag, string data)
        {
            this.Success = success;
            this.ErrorMessage = errorMessage;
            this.Tag = tag;
            this.Data = data;
        }
    }
}

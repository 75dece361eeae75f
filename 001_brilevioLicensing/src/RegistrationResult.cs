namespace brilevio.Licensing
{
    /// <summary>
    /// The result of an instance registration attempt.
    /// </summary>
    public struct RegistrationResult
    {
        internal static RegistrationResult GetSuccess()
        {
            // Success results carry a null message, as the documented contract states.
            return new RegistrationResult(true, null);
        }

        internal static RegistrationResult GetError(string errorMessage)
        {
            return new RegistrationResult(false, errorMessage);
        }

        /// <summary>
        /// Create an instance of <see cref="RegistrationResult"/>.
        /// </summary>
        /// <param name="success">A value indicating whether the registration was successful.</param>
        /// <param name="errorMessage">A description of the failure, or <c>null</c> if <paramref name="success"/> is <c>true</c>.</param>
        public RegistrationResult(bool success, string errorMessage)
        {
            // The public constructor does not enforce that rule. Also, default(RegistrationResult)
            // has Success false and a null ErrorMessage.
            Success = success;
            ErrorMessage = errorMessage;
        }

        /// <summary>
        /// Gets a value indicating whether the registration was successful.
        /// </summary>
        public bool Success { get; }

        /// <summary>
        /// A description of the failure, or <c>null</c> if <see cref="Success"/> is <c>true</c>.
        /// </summary>
        public string ErrorMessage { get; }
    }
}

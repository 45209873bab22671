namespace ValvoVex.DMZ.WebApi.Models
{
    /// <summary>
    /// Defines the behavior of api models that need some custom sanitization.
    /// </summary>
    public interface ISanitizable
    {
        /// <summary>
        /// Sanitizes the contents of the current model.
        /// </summary>
        void SanitizeContents();

        /// <summary>
        /// Returns the list of properties to be ignored during the default sanitization process.
        /// </summary>
        /// <remarks>The names should be one of the names returned by <see cref="ReflectionHelper.PropertyOf{T}"/> </remarks>
        string[] PropertiesToIgnore();

        /// <summary>
        /// Determines if the current type model can benefit of the default api sanitization process.
        /// </summary>
        bool CanAutoSanitize();
    }
}

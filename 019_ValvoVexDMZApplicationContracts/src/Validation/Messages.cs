namespace ValvoVex.DMZ.Application.Contracts.Validation
{
    /// <summary>
    /// Texts the validation attributes put into the model state when a value is rejected.
    /// </summary>
    public static class Messages
    {
        public const string IncorrectFields = "The field has an incorrect value.";

        public const string InvalidFilename = "The file name contains characters that are not allowed.";
    }
}

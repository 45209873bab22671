namespace ValvoVex.DMZ.Application.Contracts.Result.Errors
{
    /// <summary>
    /// Values are explicit, so stored or sent numbers stay fixed.
    /// </summary>
    public enum ErrorType
    {
        InternalError = 0,
        PermissionDenied = 1,
        ResourceNotFound = 2,
        MissingParameters = 3,
        InvalidParameters = 4,
        Conflict = 5,
    }
}

/*
 * Error categories for results: seven base values from 0 to 6, plus many alias names that reuse
 * those same numbers. An alias is not a separate value but equals its base, so ErrorType.NotFound
 * == ErrorType.ResourceNotFound holds and a switch cannot list both as cases. The attribute points
 * Newtonsoft.Json at a custom converter for reading and writing these values.
 */
namespace ValvoVex.DMZ.Application.Contracts.Result.Errors
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum ErrorType
    {
        /// <summary>
        /// Zero, so an unset ErrorType is InternalError, and every alias in the first block below
        /// compares equal to it.
        /// </summary>
        InternalError = 0,
        PermissionDenied = 1,
        ResourceNotFound = 2,
        MissingParameters = 3,
        InvalidParameters = 4,
        Conflict = 5,
        BadRequest = 6,

        // Names the handlers, services and controllers use for the same kinds of error.
        Unknown = InternalError,
        UnknownError = InternalError,
        UnexpectedError = InternalError,
        Unhandled = InternalError,
        UnhandledException = InternalError,
        Internal = InternalError,
        InternalServerError = InternalError,
        ErrorOccurred = InternalError,
        Fatal = InternalError,
        Generic = InternalError,
        Common = InternalError,
        Other = InternalError,
        None = InternalError,
        /// <summary>
        /// Ok, OK and None are also 0, so a value set to any of them cannot be told apart from
        /// InternalError.
        /// </summary>
        Ok = InternalError,
        OK = InternalError,
        Logical = InternalError,
        WrongResult = InternalError,
        NotReady = InternalError,
        OferFailure = InternalError,
        BadGateway = InternalError,
        InsufficientStorage = InternalError,

        NotAllowed = PermissionDenied,
        Forbidden = PermissionDenied,
        Permission = PermissionDenied,
        Access = PermissionDenied,
        Unauthorized = PermissionDenied,
        WrongUser = PermissionDenied,
        Session = PermissionDenied,
        Security = PermissionDenied,
        SubjectToSecurity = PermissionDenied,
        Hacking = PermissionDenied,

        NotFound = ResourceNotFound,
        ObjectNotFound = ResourceNotFound,
        FileNotFound = ResourceNotFound,
        FolderNotFound = ResourceNotFound,
        NoEntities = ResourceNotFound,

        Missing = MissingParameters,
        MissingRequired = MissingParameters,
        EmptyRequest = MissingParameters,

        Validation = InvalidParameters,
        ValidationError = InvalidParameters,
        DataValidationError = InvalidParameters,
        Invalid = InvalidParameters,
        InvalidInput = InvalidParameters,
        InvalidSettings = InvalidParameters,
        BadParameter = InvalidParameters,
        WrongParameter = InvalidParameters,
        ParameterMessagingError = InvalidParameters,
        UnprocessableEntity = InvalidParameters,
        UserInput = InvalidParameters,
        Syntax = InvalidParameters,
        BadAttachmentError = InvalidParameters,
        OverQuota = InvalidParameters,

        AlreadyProcessed = Conflict,
        ConflictError = Conflict,
        DependencyConflict = Conflict,
        Concurrency = Conflict,

        /// <summary>
        /// AlreadyExists resolves to BadRequest (6), not to Conflict (5), so a test for Conflict
        /// will not match it.
        /// </summary>
        AlreadyExists = BadRequest,
        Client = BadRequest,
    }
}

namespace ValvoVex.DMZ.Application.Result.Errors
{
    /// <summary>Engine error numbers the settings handlers map to error types.</summary>
    public enum Error
    {
        No_Error = 0,
        AccessDenied = 2010,
        SERVER_INVALID_HOST_NAME = 3101,
        SERVER_INVALID_HOST_IP = 3102,
        SERVER_INVALID_HOST_NAME_OR_IP = 3103,
        SERVER_OBJECT_ALREADY_EXISTS = 3104,
        SERVER_OBJECT_NOT_UPDATED = 5000,
        NOT_CONFIGURED_FOR = 5001,
    }
}

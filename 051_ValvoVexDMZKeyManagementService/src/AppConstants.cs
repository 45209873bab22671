namespace ValvoVex.DMZ.KeyManagementService
{
    /// <summary>
    /// Fixed numbers the service code names.
    /// </summary>
    internal static class AppConstants
    {
        internal static class Time
        {
            internal const int MILLISECONDS_IN_SECOND = 1000;
        }
    }
}

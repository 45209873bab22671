namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Message numbers that audit-log entries carry; each name holds its number.
    /// </summary>
    public enum AuditLogMessages
    {
        E0 = 0,
        E2025_Invalid_Package_Access_Code = 2025,
        E2976_Not_Allowed_To_Access = 2976
    }
}

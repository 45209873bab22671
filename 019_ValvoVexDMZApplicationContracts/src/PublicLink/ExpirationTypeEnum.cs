/*
 * Expiry unit choices, Hour through Month, plus Date for a fixed date.
 */
namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public enum ExpirationTypeEnum
    {
        Hour,
        Day,
        Week,
        Month,
        Date
    }
}

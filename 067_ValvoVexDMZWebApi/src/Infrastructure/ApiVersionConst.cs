/*
 * Version strings for API versions one and two.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public static class ApiVersionConst
    {
        public const string v1 = "1.0";
        public const string v2 = "2.0";
    }
}

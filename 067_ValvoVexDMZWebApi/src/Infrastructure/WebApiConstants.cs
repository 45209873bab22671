namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public static class WebApiConstants
    {
        public const string MediaTypeOctetStream = "application/octet-stream";
    }
}

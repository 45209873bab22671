/*
 * The HTTP methods that resource operations can declare.
 */
namespace ValvoVex.DMZ.WebApi.Models
{
    public enum HttpMethodEnum
    {
        GET,
        POST,
        PUT,
        PATCH,
        DELETE,
        HEAD,
        OPTIONS
    }
}

using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public static class StringExtensions
    {
        /// <summary>
        /// Reads a stored flag ("1", "true", ...) as SILUtility.StrToBool does.
        /// </summary>
        public static bool StrToBool(this string value)
        {
            return SILUtility.StrToBool(value);
        }
    }
}

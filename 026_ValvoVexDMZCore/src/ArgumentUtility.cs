namespace ValvoVex.DMZ.Core
{
    public static class ArgumentUtility
    {
        /// <summary>
        /// Reads command-line arguments of the forms "/name=value", "-name:value" and "/flag" into
        /// a dictionary keyed by the lower-case name (a flag has an empty value). A name that was
        /// not given answers null.
        /// </summary>
        public static SILDictionary<string, string> ParseArguments(string[] args)
        {
            var result = new SILDictionary<string, string>(null);
            foreach (string arg in args)
            {
                string text = arg.TrimStart('/', '-');
                if (text.Length == 0)
                    continue;
                int separator = text.IndexOfAny(new[] { '=', ':' });
                string name = (separator < 0 ? text : text.Substring(0, separator)).ToLowerInvariant();
                string value = separator < 0 ? string.Empty : text.Substring(separator + 1);
                result[name] = value;
            }
            return result;
        }
    }
}

using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILGlobals
    {
        /// <summary>The request's query string as names and values (at most <paramref name="maxCount"/>, nameless values left out).</summary>
        public SILDictionary<string, string> MakeQueryDict(int maxCount)
        {
            var dict = new SILDictionary<string, string>(string.Empty);
            var query = MyRequest?.QueryString;
            if (query == null)
                return dict;
            foreach (string key in query.AllKeys)
            {
                if (dict.Count >= maxCount)
                    break;
                if (!string.IsNullOrEmpty(key))
                    dict[key] = query[key];
            }
            return dict;
        }
    }
}

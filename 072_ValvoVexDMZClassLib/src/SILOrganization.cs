using System.Collections.Generic;
using System.Linq;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Organization-wide lists: the color schemes shipped with the site.</summary>
    public static class SILOrganization
    {
        public class SchemeInfo
        {
            public int Id { get; set; }
            public string Name { get; set; }
            public string StylesheetFile { get; set; }
        }

        /// <summary>ID of the scheme new organizations get.</summary>
        public const int DEFAULT_SCHEME_ID = 100;

        /// <summary>The schemes the site ships (IDs below 1000; higher IDs are organizations' own).</summary>
        public static readonly IReadOnlyList<SchemeInfo> Schemes = new List<SchemeInfo>
        {
            new SchemeInfo { Id = DEFAULT_SCHEME_ID, Name = "Default", StylesheetFile = "stylesheet_Default.css" },
        };

        public static SchemeInfo GetDefaultScheme()
        {
            return Schemes.First(s => s.Id == DEFAULT_SCHEME_ID);
        }
    }
}

using System.IO;
using System.Reflection;

namespace ValvoVex.DB.Properties
{
    /// <summary>
    /// The library's resources: the XSD of the schema description format, embedded from
    /// Properties/ValvoVexDatabaseSchema.xsd.
    /// </summary>
    internal static class Resources
    {
        private static string valvoVexDatabaseSchema;

        internal static string ValvoVexDatabaseSchema
        {
            get
            {
                if (valvoVexDatabaseSchema == null)
                {
                    using (Stream s = typeof(Resources).Assembly.GetManifestResourceStream("ValvoVex.DB.Properties.ValvoVexDatabaseSchema.xsd"))
                    using (StreamReader r = new StreamReader(s))
                    {
                        valvoVexDatabaseSchema = r.ReadToEnd();
                    }
                }
                return valvoVexDatabaseSchema;
            }
        }
    }
}

using System;
using System.Collections.Generic;
using System.IO;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Messages in the current language (objI11N). Each language is a text file
    /// NonWebRoot\Languages\&lt;lang&gt;.txt of lines "number=text"; "%1" and "%2" in a text take the
    /// arguments. A message missing from the current language falls back to the default language.
    /// </summary>
    public partial class SILI11N : Application.Contracts.Engine.ISILGetMsg
    {
        public const string DEFAULT_LANG = "en";

        private readonly SILGlobals m_globs;
        private readonly Dictionary<string, Dictionary<int, string>> m_catalogs = new Dictionary<string, Dictionary<int, string>>(StringComparer.OrdinalIgnoreCase);
        private string m_lang = DEFAULT_LANG;

        public SILI11N(SILGlobals globs)
        {
            m_globs = globs;
        }

        private static string CatalogPath(string lang) => FileUtility.ConcatDirs(SystemSettings.NonWebRoot, "Languages", lang + ".txt");

        public bool LanguageExists(string lang) => File.Exists(CatalogPath(lang));

        public void SetLang(string lang)
        {
            m_lang = string.IsNullOrEmpty(lang) ? DEFAULT_LANG : lang;
        }

        public string GetLang() => m_lang;

        private Dictionary<int, string> Catalog(string lang)
        {
            if (m_catalogs.TryGetValue(lang, out var cat))
                return cat;
            cat = new Dictionary<int, string>();
            string path = CatalogPath(lang);
            if (File.Exists(path))
            {
                foreach (string line in File.ReadAllLines(path))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0 && int.TryParse(line.Substring(0, eq).Trim(), out int id))
                        cat[id] = line.Substring(eq + 1).Replace("\\n", "\n");
                }
            }
            m_catalogs[lang] = cat;
            return cat;
        }

        public string GetMsg(int msgNum) => GetMsg(msgNum, string.Empty, string.Empty);

        public string GetMsg(int msgNum, string sArg1) => GetMsg(msgNum, sArg1, string.Empty);

        public string GetMsg(int msgNum, string sArg1, string sArg2)
        {
            if (!Catalog(m_lang).TryGetValue(msgNum, out string text) && !Catalog(DEFAULT_LANG).TryGetValue(msgNum, out text))
            {
                m_globs.objDebug.Log(LogLev.Warning, "SILI11N.GetMsg: message " + msgNum + " not found for language " + m_lang);
                return string.Empty;
            }
            return text.Replace("%1", sArg1 ?? string.Empty).Replace("%2", sArg2 ?? string.Empty);
        }
    }
}

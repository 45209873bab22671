using System.IO;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILUtility
    {
        /// <summary>
        /// The organization's logo, page background and page line images under the web root's
        /// images/InstLogos (logobig_, pagebg_ and pageline_ followed by the organization ID), as
        /// relative URLs; a name with the .gif ending where the organization has none.
        /// </summary>
        public static void GetLogoFiles(string orgId, ref string logoFile, ref string pageBGFile, ref string pageLineFile)
        {
            logoFile = FindLogoFile("logobig_", orgId);
            pageBGFile = FindLogoFile("pagebg_", orgId);
            pageLineFile = FindLogoFile("pageline_", orgId);
        }

        internal static string FindLogoFile(string prefix, string orgId)
        {
            const string relativeDir = "images/InstLogos/";
            string dir = FileUtility.ConcatDirs(new[] { SystemSettings.WebRoot, "images", "InstLogos" });
            if (Directory.Exists(dir))
            {
                string[] found = Directory.GetFiles(dir, prefix + orgId + ".*", SearchOption.TopDirectoryOnly);
                if (found.Length > 0)
                    return relativeDir + Path.GetFileName(found[0]);
            }
            return relativeDir + prefix + orgId + ".gif";
        }
    }
}

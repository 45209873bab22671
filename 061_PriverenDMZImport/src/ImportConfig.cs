/*
 * Holds the supported version range and an import configuration that is read from an optional XML
 * file and then checked. LoadSettings keeps the field defaults when the file is absent or has no
 * root element. Otherwise it overrides only the attributes present under /Config/Mode,
 * /Config/Import and /Config/Package. ValidateSettings then enforces the version range and the
 * admin, package and password requirements. Call it after LoadSettings or after the setters have
 * been used.
 */
using System;
using System.IO;
using System.Xml;
using Priveren.Common.Util;

namespace Priveren.DMZ.Import
{
    public static class ImportConstants
    {
        /// <summary>
        /// Inclusive bounds handed to IsVersionBetween; the upper bound carries a build part, 900.
        /// </summary>
        public static System.Version MinDMZ = new System.Version(9, 0);
        public static System.Version MaxDMZ = new System.Version(13, 0, 900);
    }

    public class ImportConfig
    {
        /// <summary>
        /// Defaults to check-only, so a run changes nothing unless the config file or setter turns
        /// this off.
        /// </summary>
        bool m_checkonly = true;
        bool m_skipservices = false;
        bool m_clearsys = true;

        string m_dmzadmin = "SysAdmin";

        FileInfo m_package = null;
        string m_packagepass = null;

        public bool IsCheckOnly { get { return m_checkonly; } set { m_checkonly = value; } }
        public bool IsSkipServices { get { return m_skipservices; } set { m_skipservices = value; } }
        /// <summary>
        /// Read-only; only LoadSettings can change it from its default of true.
        /// </summary>
        public bool IsClearSystemData { get { return m_clearsys; } }
        public string DMZSysAdmin { get { return m_dmzadmin; } set { m_dmzadmin = value; } }

        public FileInfo Package { get { return m_package; } set { m_package = value; } }
        public string PackagePassword { get { return m_packagepass; } set { m_packagepass = value; } }

        public void LoadSettings(string ConfigFilePath)
        {
            if (!File.Exists(ConfigFilePath))
            {
                return;
            }

            XmlDocument config = new XmlDocument();
            // With no resolver, Load does not fetch external DTDs or entities referenced by the
            // file.
            config.XmlResolver = null;
            config.Load(ConfigFilePath);

            if (config.DocumentElement == null)
                return;

            XmlElement mode = (XmlElement)config.SelectSingleNode("/Config/Mode");
            if (mode != null)
            {
                if (mode.HasAttribute("CheckOnly"))
                {
                    // Only the exact, case-sensitive text "True" yields true; "true" or "1" yield
                    // false.
                    m_checkonly = mode.GetAttribute("CheckOnly") == "True";
                }
                if (mode.HasAttribute("SkipServices"))
                {
                    m_skipservices = mode.GetAttribute("SkipServices") == "True";
                }
            }

            XmlElement import = (XmlElement)config.SelectSingleNode("/Config/Import");
            if (import != null)
            {
                if (import.HasAttribute("SysAdmin"))
                {
                    m_dmzadmin = import.GetAttribute("SysAdmin");
                }
                if (import.HasAttribute("ClearSystem"))
                {
                    m_clearsys = import.GetAttribute("ClearSystem") == "True";
                }
            }

            XmlElement package = (XmlElement)config.SelectSingleNode("/Config/Package");
            if (package != null)
            {
                if (package.HasAttribute("File"))
                {
                    // A relative path is resolved against the process's current directory when
                    // FileInfo is created.
                    m_package = new FileInfo(package.GetAttribute("File"));
                }
                if (package.HasAttribute("Password"))
                {
                    m_packagepass = package.GetAttribute("Password");
                }
            }
        }

        public void ValidateSettings()
        {
            if ( !DMZVersionAssistant.IsVersionBetween( ImportConstants.MinDMZ, ImportConstants.MaxDMZ ) )
            {
                // The reported version comes from QueryMaxVersion, not from the range check
                // itself.
                throw new SimpleException( "This utility only supports imports for DMZ versions from {0} to {1}, it appears you are running version {2}. ", new object[] { ImportConstants.MinDMZ, ImportConstants.MaxDMZ, DMZVersionAssistant.QueryMaxVersion() } );
            }

            // An admin name is needed only when system data is to be cleared.
            if (m_clearsys && m_dmzadmin.Length == 0)
            {
                throw new SimpleException("Missing DMZ SysAdmin user");
            }
            if (m_package == null)
            {
                throw new SimpleException("Missing package file.");
            }
            // Exists reflects the file's state when the FileInfo was created or last refreshed.
            if (!m_package.Exists)
            {
                throw new SimpleException("Package file {0} is missing.", m_package.FullName);
            }
            // A password is required only when the package's extension is exactly ".3des".
            if (m_package.Extension == ".3des" && string.IsNullOrEmpty(m_packagepass))
            {
                throw new SimpleException("Missing package file password.");
            }
        }

    }
}

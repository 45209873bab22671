/*
 * Holds the export options (review-only mode, skipping services, the package file and its
 * password), reads them from an XML config file and checks them before an export. LoadSettings
 * overwrites a value only when its element and attribute are present, so the defaults (review-only
 * on, skip services off) survive a missing file or element. ValidateSettings then checks the
 * installed WS_FTP version and, unless in review-only mode, the package path. Load or set the
 * values before validating, because validation reads the fields.
 */
using System.IO;
using System.Xml;
using Priveren.Common.Util;

namespace Priveren.WSFTP.Export.API;

public class ExportConfig
{
    private bool m_skipservices;

    private FileInfo m_package;

    private string m_packagepass;

    /// <summary>
    /// Defaults to true, so nothing beyond a review happens unless the config file or the caller
    /// turns it off.
    /// </summary>
    private bool m_reviewonly = true;

    public bool IsReviewOnly
    {
        get
        {
            return m_reviewonly;
        }
        set
        {
            m_reviewonly = value;
        }
    }

    public bool IsSkipServices
    {
        get
        {
            return m_skipservices;
        }
        set
        {
            m_skipservices = value;
        }
    }

    public FileInfo Package
    {
        get
        {
            return m_package;
        }
        set
        {
            m_package = value;
        }
    }

    public string PackagePassword
    {
        get
        {
            return m_packagepass;
        }
        set
        {
            m_packagepass = value;
        }
    }

    public void LoadSettings(string ConfigFilePath)
    {
        if (!File.Exists(ConfigFilePath))
        {
            return;
        }
        // With no resolver, the parser does not fetch external resources such as DTDs that the
        // file refers to.
        XmlDocument config = new XmlDocument
        {
            XmlResolver = null
        };
        config.Load(ConfigFilePath);
        if (config.DocumentElement == null)
        {
            return;
        }
        XmlElement modeElement = (XmlElement)config.SelectSingleNode("/Config/Mode");
        if (modeElement != null)
        {
            if (modeElement.HasAttribute("ReviewOnly"))
            {
                // The comparison is case-sensitive: only exactly "True" turns this on, and "true"
                // or any other text turns it off.
                m_reviewonly = modeElement.GetAttribute("ReviewOnly") == "True";
            }
            if (modeElement.HasAttribute("SkipServices"))
            {
                m_skipservices = modeElement.GetAttribute("SkipServices") == "True";
            }
        }
        XmlElement packageElement = (XmlElement)config.SelectSingleNode("/Config/Package");
        if (packageElement != null)
        {
            if (packageElement.HasAttribute("File"))
            {
                // A relative path resolves against the process's current directory.
                m_package = new FileInfo(packageElement.GetAttribute("File"));
            }
            if (packageElement.HasAttribute("Password"))
            {
                m_packagepass = packageElement.GetAttribute("Password");
            }
        }
    }

    public void ValidateSettings()
    {
        // The version check runs in every mode, before any package check.
        if (!WSFTPVersionAssistant.IsVersionBetween(ExportConstants.MinVersion, ExportConstants.MaxVersion))
        {
            throw new SimpleException("This wizard only supports exports for WS_FTP versions from {0} to {1}, it appears you are running version {2}. ", new object[3]
            {
                ExportConstants.MinVersion,
                ExportConstants.MaxVersion,
                WSFTPVersionAssistant.QueryVersion()
            });
        }
        if (!m_reviewonly)
        {
            if (m_package == null)
            {
                throw new SimpleException("Missing package file.");
            }
            try
            {
                // Creating the parent directory now shows early whether the path is usable. A
                // directory that already exists is left as it is. Any failure, including a
                // permission error, is reported as an invalid path.
                m_package.Directory.Create();
            }
            catch
            {
                throw new SimpleException("Package file {0} cannot be created because the directory path is invalid.", new object[1] { m_package.FullName });
            }
        }
    }
}

using System;
using System.Collections.Generic;
using System.Text;
using System.Security;
using System.Xml;
using System.IO;

namespace ValvoVex.DMZ.API
{
    /// <summary>
    /// Base client for connecting to and working with the ValvoVex platform.
    /// </summary>
    public class Client
    {
        /// <summary>
        /// Create a new client.
        /// </summary>
        public Client()
            : this(new ClientCommService()) { }

        /// <summary>
        /// Constants that may be used with the FileConvert method for
        /// specifying conversion formats.
        /// </summary>
        public enum ConversionFormat
        {
            /// <summary>
            /// The numeric values are sent to the server as is, so they must not be renumbered.
            /// </summary>
            CSV = 3,
            XML = 4
        }

        /// <summary>
        /// Constants used with the UserAdd method that specify whether the new 
        /// user account will be a typical end user or an administrative user with 
        /// higher privilege.
        /// </summary>
        public enum UserPermission
        {
            /// <summary>
            /// The values are sent as integers in the user-add request; the gaps between them are
            /// part of the protocol.
            /// </summary>
            TemporaryUser = 6,
            User = 10,
            FileAdmin = 20,
            Admin = 30,
            SysAdmin = 40
        }

        /// <summary>
        /// Constants used with the AddressBookLookup method that define how 
        /// to semantically treat the input value, whether it represents a
        /// remote user's login name or a remote user's email address.
        /// </summary>
        public enum AddressBookLookupType
        {
            /// <summary>
            /// Sent as the second argument of the lookup request; the value chooses how Value is
            /// read.
            /// </summary>
            User = 0,
            Group = 1,
            Email = 2
        }

        /// <summary>
        /// Constants used with the UserListAdvanced method that toggle which
        /// permission level of users to return.
        /// </summary>
        public enum UserPermissionFilter
        {
            /// <summary>
            /// Sent as the integer code of the filter; the order is not a permission ranking.
            /// </summary>
            AllUsers = 0,
            EndUsers = 1,
            Administrators = 2,
            FileAdmins = 3,
            GroupAdmins = 4,
            TemporaryUsers = 5,
            SysAdmins = 6
        }

        /// <summary>
        /// Constants that may be used with the UserListAdvanced method that
        /// toggle which status level of user accounts to return.
        /// </summary>
        public enum UserStatusFilter
        {
            /// <summary>
            /// Sent to the server as its integer code.
            /// </summary>
            AllUsers = 0,
            ActiveUsers = 1,
            InactiveUsers = 2,
            NeverSignedOnUsers = 3,
            TemplateUsers = 4
        }

        /// <summary>
        /// Constants that may be used with the UserListAdvanced method to toggle
        /// which user fields to utilize when filtering search results.
        /// </summary>
        public enum UserSearchStringFilter
        {
            /// <summary>
            /// The values run 0, 1, 2, 4 and are sent as integers; 3 is not defined here.
            /// </summary>
            AllUsers = 0,
            Username = 1,
            Realname = 2,
            Email = 4
        }

        /// <summary>
        /// Constants that may be used with the UserGroupAdd and UserGroupChangeMembership
        /// methods to toggle whether a group admin or just a regular member.
        /// </summary>
        public enum UserGroupMemberRelationship
        {
            /// <summary>
            /// Sent as the integer relationship code in the membership change request.
            /// </summary>
            Member = 1,
            GroupAdmin = 2
        }

        /// <summary>
        /// Constants that define output formats for results from the ReportRunCustom method.
        /// </summary>
        public enum ReportOutputFormat
        {
            /// <summary>
            /// Sent as the last argument of the custom report request.
            /// </summary>
            CSV = 0,
            XML = 1,
            HTMLNAKED = 2,
            HTMLSTYLED = 3
        }

        /// <summary>Communication service used for all requests to the remote node.</summary>
        internal IClientCommService commservice;

        /// <summary>API Library Version</summary>
        public readonly string VERSION = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

        /// <summary>
        /// Cached fields start empty, so the properties return "" before any signon; signon
        /// overwrites them with whatever the reply holds.
        /// </summary>
        private string m_OrgID = "";
        private string m_OrgName = "";
        private string m_RealName = "";
        private string m_HomeFolderPath = "";
        private string m_HomeFolderID = "";
        private string m_WelcomeMsg = "";
        /// <summary>
        /// -1 marks "no count available", both before any user list call and when the reply's count
        /// cannot be parsed.
        /// </summary>
        private int m_UserListCount = -1;
        /// <summary>
        /// Filled only by Signon and SAMLSignon; otherwise empty.
        /// </summary>
        private string m_CsrfToken = "";

        /// <summary>
        /// Create a new client using the given communication service.
        /// </summary>
        /// <param name="commservice">The communication service to use.</param>
        internal Client(IClientCommService commservice)
        {
            // All state shared between calls lives on this service: credentials, session, and the
            // last response used by StatusCode.
            this.commservice = commservice;

            // Every request identifies itself with this agent name and the library's assembly
            // version.
            this.commservice.AgentName = "ValvoVex API .NET";
            this.commservice.AgentVersion = VERSION;

            // Progress events of the communication service are re-raised from this client, with
            // the original sender, so callers subscribe here rather than on the internal service.
            this.commservice.FileDownloadBytesTransferredEvent += (s, e) =>
            {
                // The handler is copied to a local before the null check, so a subscriber removed
                // on another thread between the check and the call cannot cause a null invocation.
                EventHandler<BytesTransferredEventArgs> handler = FileDownloadBytesTransferredEvent;
                if (handler != null)
                {
                    handler(s, e);
                }
            };
            this.commservice.FileUploadBytesTransferredEvent += (s, e) =>
            {
                EventHandler<BytesTransferredEventArgs> handler = FileUploadBytesTransferredEvent;
                if (handler != null)
                {
                    handler(s, e);
                }
            };
        }

        #region public List<String> Transaction commands

        /// <summary>
        /// Signon command that first establishes a connection with the remote ValvoVex server
        /// and then attempts to log this client in using the specified username and password
        /// values.
        /// </summary>
        /// <param name="Username">The username to sign on with.</param>
        /// <param name="Password">The password to sign on with.</param>
        /// <returns><c>true</c> if the signon operation was successful, and <c>false</c> if not.</returns>
        public bool Signon(String Username, String Password)
        {
            // The credentials are set on the communication service before the request, because the
            // signon transaction reads them from there rather than from the parameters.
            commservice.Username = Username;
            commservice.Password = Password;
            if (commservice.DoTransactionRequest("signon", RequestParams.None))
            {
                XmlElement lxUserNode = Utils.XML.getChildNode(commservice.Response.Payload, "user");
                // If the server omits the "user" element, signon still succeeds, but the cached
                // org, name, folder and token fields keep their earlier values (empty after
                // construction).
                if (lxUserNode != null)
                {
                    m_OrgID = Utils.XML.getChildNodeValue(lxUserNode, "InstID");
                    m_OrgName = Utils.XML.getChildNodeValue(lxUserNode, "OrgName");
                    m_RealName = Utils.XML.getChildNodeValue(lxUserNode, "UserRealname");
                    m_HomeFolderPath = Utils.XML.getChildNodeValue(lxUserNode, "HomeFolderPath");
                    m_HomeFolderID = Utils.XML.getChildNodeValue(lxUserNode, "HomeFolderID");
                    m_WelcomeMsg = Utils.XML.getChildNodeValue(lxUserNode, "WelcomeMessage");
                    m_CsrfToken = Utils.XML.getChildNodeValue(lxUserNode, "CsrfToken");
                }
                return true;
            }
            // After a failed signon the credentials are cleared, so later requests do not carry a
            // rejected username and password.
            commservice.Username = string.Empty;
            commservice.Password = string.Empty;
            return false;
        }

        /// <summary>
        /// Get single-sign-on connection information for the specified organization.
        /// </summary>
        /// <param name="OrgID">[optional] ID for the organization to retrieve SAML data about. Reverts to empty string if blank/null.</param>
        /// <returns>An ValvoVexSAMLInfo object, or null.</returns>
        public ValvoVexSAMLInfo OrgGetSAMLInfo(String OrgID)
        {
            ValvoVexSAMLInfo result = null;

            RequestParams rp = new RequestParams().setOrgID(OrgID);
            if (commservice.DoTransactionRequest("instgetsamlsignoninfo", rp))
            {
                // The result wraps whatever InstSAMLEntities element the reply holds, which may be
                // missing.
                result = new ValvoVexSAMLInfo(Utils.XML.getChildNode(commservice.Response.Payload, "InstSAMLEntities"));
            }

            return result;
        }

        /// <summary>
        /// Get single-sign-on connection information for the specified organization.
        /// </summary>
        /// <returns>An ValvoVexSAMLInfo object, or null.</returns>
        public ValvoVexSAMLInfo OrgGetSAMLInfo()
        {
            // An empty OrgID asks for the SAML data of the server's default organization.
            return OrgGetSAMLInfo(String.Empty);
        }

        /// <summary>
        /// Do signon using the provided SAML assertion, which should be issued by the configured SAML identity provider
        /// of the desired organization of the user.
        /// </summary>
        /// <param name="SAMLAssertion">SAML $ASSERTION</param>
        /// <returns>true if signon is successful, false otherwise.</returns>
        public bool SAMLSignon(XmlElement SAMLAssertion)
        {
            XmlDocument doc = new XmlDocument();
            // With no resolver, loading the assertion does not fetch external DTDs or entities it
            // refers to; only the element's own content is copied into the new document.
            doc.XmlResolver = null;
            // The element is copied into a standalone document so it can be compressed and encoded
            // on its own, apart from whatever document the caller holds it in.
            doc.Load(new XmlNodeReader(SAMLAssertion));

            // The cast to object picks the RequestParams constructor that takes a single object,
            // so the encoded string is passed as one argument.
            RequestParams rp = new RequestParams((object)Utils.XML.compressXmlToBase64(doc));
            if (commservice.DoTransactionRequest("samlsignon", rp))
            {
                XmlElement lxUserNode = Utils.XML.getChildNode(commservice.Response.Payload, "user");
                // Without a "user" element the signon still counts as a success, and the cached
                // user fields keep their previous values.
                if (lxUserNode != null)
                {
                    m_OrgID = Utils.XML.getChildNodeValue(lxUserNode, "InstID");
                    m_OrgName = Utils.XML.getChildNodeValue(lxUserNode, "OrgName");
                    // SAML signon has no username from the caller, so the login name reported by
                    // the server becomes the session's username. Later calls such as
                    // MessageComposeNew and UserChangePassword rely on it.
                    commservice.Username = Utils.XML.getChildNodeValue(lxUserNode, "UserLoginName");
                    m_RealName = Utils.XML.getChildNodeValue(lxUserNode, "UserRealname");
                    m_HomeFolderPath = Utils.XML.getChildNodeValue(lxUserNode, "HomeFolderPath");
                    m_HomeFolderID = Utils.XML.getChildNodeValue(lxUserNode, "HomeFolderID");
                    m_WelcomeMsg = Utils.XML.getChildNodeValue(lxUserNode, "WelcomeMessage");
                    m_CsrfToken = Utils.XML.getChildNodeValue(lxUserNode, "CsrfToken");
                }
                return true;
            }
            // Unlike Signon, a failed SAML signon leaves the stored username and password as they
            // were.
            return false;
        }

        /// <summary>
        /// Signoff command that signs the client off and closes the remote ValvoVex platform session,
        /// and closes the connection to the remote platform.
        /// </summary>
        /// <returns><c>true</c> if the signoff operation is successful, and <c>false</c> if not.</returns>
        public bool Signoff()
        {
            if (commservice.DoTransactionRequest("signoff", RequestParams.None))
            {
                // The credentials are cleared only when signoff succeeds; on failure they are
                // kept, so signoff can be retried. The cached org and folder fields are never
                // reset here.
                commservice.Username = string.Empty;
                commservice.Password = string.Empty;
                return true;
            }
            return false;
        }

        /// <summary>Copy a file from a source to target folder on ValvoVex.</summary>
        /// <param name="ValvoVexPathFrom">Path and name of file to copy from.</param>
        /// <param name="ValvoVexFolderTo">Folder path to copy file to.</param>
        /// <returns>The ID of the newly created file on success; otheriwse returns 0.</returns>
        public string FileCopy(String ValvoVexPathFrom, String ValvoVexFolderTo)
        {
            // Each path is resolved to an ID with its own request first; any failed lookup returns
            // "0" without attempting the copy.
            string theFileID = filePathToID(ValvoVexPathFrom);
            if (!string.IsNullOrEmpty(theFileID))
            {
                string theFolderID = folderPathToID(ValvoVexFolderTo);
                if (!string.IsNullOrEmpty(theFolderID))
                {
                    if (commservice.DoTransactionRequest("filecopy", new RequestParams(theFileID, theFolderID)))
                    {
                        // The reply's node value is returned as the new file ID; callers must
                        // compare it with the string "0" to detect failure.
                        return Utils.XML.getNodeValue(commservice.Response.Payload);
                    }
                }
            }
            return "0";
        }

        /// <summary>Copy a file and to the remote ValvoVex node, as the specified file name and convert it from one format to another.</summary>
        /// <param name="ValvoVexPathFrom">Path and name of file to copy from.</param>
        /// <param name="ValvoVexFolderTo">Folder path to copy file to.</param>
        /// <param name="Format">The file format to convert to (from XML to CSV, for example).</param>
        /// <returns>The ID of the newly created file on success; otheriwse returns 0.</returns>
        public string FileCopyAndConvert(String ValvoVexPathFrom, String ValvoVexFolderTo, ConversionFormat Format)
        {
            string theFileID = filePathToID(ValvoVexPathFrom);
            if (!string.IsNullOrEmpty(theFileID))
            {
                string theFolderID = folderPathToID(ValvoVexFolderTo);
                if (!string.IsNullOrEmpty(theFolderID))
                {
                    // The format is sent as its integer value in the third slot; the request is
                    // the same filecopy as a plain copy.
                    RequestParams rp = new RequestParams(theFileID, theFolderID, (Int32)Format);
                    if (commservice.DoTransactionRequest("filecopy", rp))
                    {
                        return Utils.XML.getNodeValue(commservice.Response.Payload);
                    }
                }
            }
            return "0";
        }

        /// <summary>
        /// Deletes the file at the provided path.
        /// </summary>
        /// <param name="ValvoVexPath">Path and name of file to delete.</param>
        /// <returns>Whether operation was successful.</returns>
        public bool FileDelete(String ValvoVexPath)
        {
            // An unresolvable path returns false without sending a delete.
            string theFileID = filePathToID(ValvoVexPath);
            if (!string.IsNullOrEmpty(theFileID))
            {
                return commservice.DoTransactionRequest("filedelete", new RequestParams(theFileID));
            }
            return false;
        }

        /// <summary>
        /// Download a file from the remote ValvoVex Transfer node and save it
        /// to the local computer with its original file name in the specified 
        /// folder.
        /// </summary>
        /// <param name="ValvoVexPath">The path to the file on the remote ValvoVex Transfer node.</param>
        /// <param name="LocalFolder">The local folder to download the file to.</param>
        /// <returns><c>true</c> if the file transfer operation succeeds, and <c>false</c> if not.</returns>
        public bool FileDownload(String ValvoVexPath, String LocalFolder)
        {
            // Details are fetched first because both the file ID and the original file name are
            // needed to build the local path.
            ValvoVexFileInfo miFileInfo = FileGetDetails(ValvoVexPath);
            if (miFileInfo == null)
            {
                return false;
            }
            // GetFileName keeps only the last segment of the server-supplied name, so directory
            // parts in it cannot steer the local path outside LocalFolder; a null name is treated
            // as empty.
            string theFileName = System.IO.Path.GetFileName(miFileInfo.OriginalFilename ?? string.Empty);
            // An empty name, "." or ".." would make Combine point at the folder itself or its
            // parent rather than at a file, so these are rejected before any transfer starts.
            if (string.IsNullOrEmpty(theFileName) || theFileName == "." || theFileName == "..")
            {
                // The failure is recorded on the shared response so that StatusCode and
                // StatusDescription report it the same way as a server-side error.
                commservice.Response.ErrorCode = CALDEZOErrors.FILESYSTEM_FILEMOVE;
                commservice.Response.ErrorDescription = string.Format("Invalid file name '{0}'", miFileInfo.OriginalFilename);
                return false;
            }
            // Combine returns theFileName alone when LocalFolder is empty, so the file then lands
            // in the current directory.
            string loc = System.IO.Path.Combine(LocalFolder, theFileName);
            return FileDownloadAsByID(miFileInfo.ID, loc);
        }

        /// <summary>
        /// Download a file from the remote ValvoVex Transfer node and save it
        /// to the local computer under the new path and file name desired.
        /// </summary>
        /// <param name="ValvoVexPath">The path to the file on the remote ValvoVex Transfer node.</param>
        /// <param name="LocalPath">The local full path for the downloaded file.</param>
        /// <returns><c>true</c> if the file transfer operation succeeds, and <c>false</c> if not.</returns>
        public bool FileDownloadAs(String ValvoVexPath, String LocalPath)
        {
            // An unresolvable path fails before any local temp file is created.
            String theFileID = filePathToID(ValvoVexPath);
            if (string.IsNullOrEmpty(theFileID))
            {
                return false;
            }
            return FileDownloadAsByID(theFileID, LocalPath);
        }

        private bool FileDownloadAsByID(String FileID, String LocalPath)
        {
            // The download lands in LocalPath + ".tmp" first, so an existing file at LocalPath is
            // only replaced once a complete download has succeeded. For example, "C:\out\a.csv" is
            // fetched into "C:\out\a.csv.tmp".
            FileInfo theTempFileInfo = new FileInfo(LocalPath + ".tmp");
            bool results = commservice.DoFileDownloadToHandle(FileID, theTempFileInfo);
            // On a failed transfer nothing is deleted or renamed, and the result of the transfer
            // is returned unchanged.
            if (results)
            {
                //replace	any	existing file with the newly downloaded file
                if (File.Exists(LocalPath))
                {
                    // File.Move does not overwrite an existing target, so any old file must be
                    // removed first. If that delete fails, the downloaded data stays in the .tmp
                    // file and the old file is left in place.
                    try
                    {
                        File.Delete(LocalPath);
                    }
                    catch (Exception e)
                    {
                        Utils.DebugWrite("FileDownloadAsByID", "Error deleting existing file '{0}': {1}", LocalPath, e.Message);
                        commservice.Response.ErrorCode = CALDEZOErrors.FILESYSTEM_FILEMOVE;
                        commservice.Response.ErrorDescription = string.Format("Unable to delete existing file '{0}'", LocalPath);
                        return false;
                    }
                }

                //rename the temp file to its proper name
                try
                {
                    // This runs only after the old file is gone; if the rename fails, the target
                    // path may now hold no file, while the data remains in the temp file named in
                    // the error.
                    File.Move(theTempFileInfo.FullName, LocalPath);
                }
                catch (Exception ex)
                {
                    Utils.DebugWrite("FileDownloadAsByID", "Error renaming temp file '{0}': {1}", theTempFileInfo.FullName, ex.Message);
                    commservice.Response.ErrorCode = CALDEZOErrors.FILESYSTEM_FILEMOVE;
                    commservice.Response.ErrorDescription = string.Format("Unable to rename temporary file '{0}'. It may have been removed by anti-virus software.", theTempFileInfo.FullName);
                    return false;
                }
            }

            return results;
        }

        /// <summary>
        /// Download a file into a buffer stream from the remote ValvoVex node.
        /// </summary>
        /// <param name="ValvoVexPath">The path to the file on the remote ValvoVex Transfer node.</param>
        /// <returns>A byte[] containing the file content, or null.</returns>
        public byte[] FileDownloadToBuffer(String ValvoVexPath)
        {
            // Data written by a failed download is discarded; the caller only ever gets a complete
            // array or null.
            using (MemoryStream theBuffer = new MemoryStream())
            {
                if (FileDownloadToStream(ValvoVexPath, theBuffer))
                {
                    return theBuffer.ToArray();
                }
            }
            return null;
        }

        /// <summary>
        /// Download a file to a stream from the remote ValvoVex node.
        /// </summary>
        /// <param name="ValvoVexPath">The path to the file on the remote ValvoVex Transfer node.</param>
        /// <param name="OutputStream">The stream to write the downloaded file to as it is retrieved.</param>
        /// <returns><c>true</c> if the file transfer operation succeeds, and <c>false</c> if not.</returns>
        public bool FileDownloadToStream(String ValvoVexPath, Stream OutputStream)
        {
            // The output stream is written directly, with no temp file, so on failure it may
            // already hold part of the file.
            string theFileID = filePathToID(ValvoVexPath);
            if (string.IsNullOrEmpty(theFileID))
            {
                return false;
            }
            return commservice.DoFileDownloadToStream(theFileID, OutputStream);
        }

        /// <summary>
        /// Determine whether a file exists.
        /// </summary>
        /// <param name="ValvoVexPath">The path to the file in question.</param>
        /// <returns><c>true</c> if the file in question exists, and <c>false</c> if not.</returns>
        public bool FileExists(String ValvoVexPath)
        {
            // Every failure, whether a network error, no permission or a non-text reply, reads as
            // "does not exist".
            return filePathToID(ValvoVexPath) != string.Empty;
        }

        /// <summary>
        /// Returns a detailed description of a ValvoVex file.
        /// </summary>
        /// <param name="ValvoVexPath">The path to the file on the remote ValvoVex Transfer site. For example, "MyDir1/MySub2/Example.txt".</param>
        /// <returns>File instance to access methods and properties.</returns>
        public ValvoVexFileInfo FileGetDetails(String ValvoVexPath)
        {
            ValvoVexFileInfo result = null;
            string theFileID = filePathToID(ValvoVexPath);
            if (!string.IsNullOrEmpty(theFileID))
            {
                if (commservice.DoTransactionRequest("filegetdetails", new RequestParams(theFileID)))
                {
                    result = new ValvoVexFileInfo(Utils.XML.getChildNode(commservice.Response.Payload, "File"));
                }
            }
            return result;
        }

        /// <summary>
        /// Moves a ValvoVex file from one folder to another.
        /// </summary>
        /// <param name="ValvoVexPathFrom">Path and name of the file to move.</param>
        /// <param name="ValvoVexFolderTo">Path and name of the folder to move the file to.</param>
        /// <returns>Whether the operation was successful.</returns>
        public bool FileMove(String ValvoVexPathFrom, String ValvoVexFolderTo)
        {
            string theFileID = filePathToID(ValvoVexPathFrom);
            // Unlike FileCopy, the IDs are compared with "" only, so a null ID would still be sent
            // on.
            if (theFileID != string.Empty)
            {
                string theFolderID = folderPathToID(ValvoVexFolderTo);
                if (theFolderID != string.Empty)
                {
                    return commservice.DoTransactionRequest("filemove", new RequestParams(theFileID, theFolderID));
                }
            }
            return false;
        }

        /// <summary>
        /// Moves a ValvoVex file from one folder to another, while converting the file
        /// from one standard format to another in the process.
        /// </summary>
        /// <param name="ValvoVexPathFrom">Path and name of the file to move.</param>
        /// <param name="ValvoVexFolderTo">Path and name of the folder to move the file to.</param>
        /// <param name="Format">The format to convert the file to (CSV from XML for example).</param>
        /// <returns>Whether the operation was successful.</returns>
        public bool FileMoveAndConvert(String ValvoVexPathFrom, String ValvoVexFolderTo, ConversionFormat Format)
        {
            string theFileID = filePathToID(ValvoVexPathFrom);
            if (theFileID != string.Empty)
            {
                string theFolderID = folderPathToID(ValvoVexFolderTo);
                if (theFolderID != string.Empty)
                {
                    // Move with conversion uses the same filemove request, with the format's
                    // integer code as the third argument.
                    return commservice.DoTransactionRequest("filemove", new RequestParams(theFileID, theFolderID, (Int32)Format));
                }
            }
            return false;
        }

        /// <summary>
        /// Renames a ValvoVex file in place.
        /// </summary>
        /// <param name="ValvoVexPath">Path and name of the file to rename.</param>
        /// <param name="NewName">The new name for the file.</param>
        /// <returns>Whether the operation was successful.</returns>
        public bool FileRename(String ValvoVexPath, String NewName)
        {
            // Renaming needs both the file ID and its current folder ID, so a details request is
            // made first.
            var miFileInfo = FileGetDetails(ValvoVexPath);
            if (miFileInfo == null)
            {
                return false;
            }
            return commservice.DoTransactionRequest("filerename", new RequestParams(miFileInfo.ID, miFileInfo.FolderID, NewName));
        }

        /// <summary>
        /// Upload a file from the local computer to the indicated destination folder
        /// on the remote ValvoVex Transfer node.  The file will retain the same name as
        /// the local file name.
        /// </summary>
        /// <param name="LocalPath">The path to the local file name to upload.</param>
        /// <param name="ValvoVexFolder">The destination folder to upload the file to on the remote ValvoVex Transfer node.</param>
        /// <param name="Notes">[optional] A description to associate with this file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUpload(String LocalPath, String ValvoVexFolder, String Notes)
        {
            var theFileInfo = new FileInfo(LocalPath);
            // The local leaf name is appended with "/" to form the remote path. For example,
            // "C:\data\x.csv" with folder "/Home/u" gives "/Home/u/x.csv".
            string ValvoVexPath = ValvoVexFolder + "/" + theFileInfo.Name;
            return FileUploadAs(theFileInfo.FullName, ValvoVexPath, Notes);
        }

        /// <summary>
        /// Upload a file from the local computer to the indicated destination folder
        /// on the remote ValvoVex Transfer node.  The file will retain the same name as
        /// the local file name.
        /// </summary>
        /// <param name="LocalPath">The path to the local file name to upload.</param>
        /// <param name="ValvoVexFolder">The destination folder to upload the file to on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUpload(String LocalPath, String ValvoVexFolder)
        {
            return FileUpload(LocalPath, ValvoVexFolder, string.Empty);
        }

        /// <summary>
        /// Upload a file from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated.  This allows a different local file name and file path in the
        /// remote ValvoVex Transfer node.  The destination folders must already exist on the remote
        /// node.
        /// </summary>
        /// <param name="LocalPath">The path to the local file name to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <param name="Notes">[optional] A description to associate with this file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUploadAs(String LocalPath, String ValvoVexPath, String Notes)
        {
            // The path is normalized before splitting, so folder and leaf name come from the same
            // form of the path.
            ValvoVexPath = Utils.Path.NormalizeValvoVexPath(ValvoVexPath);
            String theFolderPath = Utils.Path.ExtractValvoVexFolderPath(ValvoVexPath);
            String theFileName = Utils.Path.ExtractValvoVexFileName(ValvoVexPath);

            /*Convert the target folder path to the folder ID.*/
            String theFolderID = folderPathToID(theFolderPath);
            // The destination folder must already exist; an unresolved folder returns "0" without
            // reading the local file.
            if (!string.IsNullOrEmpty(theFolderID))
            {
                return FileUploadAs(LocalPath, theFileName, theFolderID, Notes);
            }

            return "0";
        }

        /// <summary>
        /// Upload a file from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated.  This allows a different local file name and file path in the
        /// remote ValvoVex Transfer node.  The destination folders must already exist on the remote
        /// node.
        /// </summary>
        /// <param name="LocalPath">The path to the local file name to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUploadAs(String LocalPath, String ValvoVexPath)
        {
            return FileUploadAs(LocalPath, ValvoVexPath, "");
        }

        private String FileUploadAs(String LocalPath, String FileName, String FolderID, String Notes)
        {
            var theFileInfo = new FileInfo(LocalPath);
            // A missing local file is reported locally with a "0" result and no request is sent.
            if (theFileInfo.Exists)
            {
                using (FileStream fileStream = theFileInfo.OpenRead())
                {
                    // The file length is passed up front as the upload size.
                    String theNewFileID = commservice.DoFileUploadFromStream(FileName, Notes, FolderID, theFileInfo.Length, fileStream);
                    fileStream.Close();
                    return theNewFileID;
                }
            }

            commservice.Response.ErrorCode = CALDEZOErrors.INTERNAL;
            commservice.Response.ErrorDescription = string.Format("Unable to locate file '{0}'", theFileInfo.FullName);
            return "0";
        }

        /// <summary>
        /// Upload a buffer from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated.  The destination folders must already exist on the remote node.
        /// </summary>
        /// <param name="Buffer">The byte[] to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <param name="Notes">[optional] A description to associate with this file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public string FileUploadFromBuffer(Byte[] Buffer, String ValvoVexPath, String Notes)
        {
            ValvoVexPath = Utils.Path.NormalizeValvoVexPath(ValvoVexPath);
            var theFolderPath = Utils.Path.ExtractValvoVexFolderPath(ValvoVexPath);
            var theFileName = Utils.Path.ExtractValvoVexFileName(ValvoVexPath);

            /*Convert the target folder path to the folder ID.*/
            var theFolderID = folderPathToID(theFolderPath);
            if (!string.IsNullOrEmpty(theFolderID))
            {
                return FileUploadFromBuffer(Buffer, theFileName, theFolderID, Notes);
            }

            return "0";
        }

        /// <summary>
        /// Upload a buffer from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated.  The destination folders must already exist on the remote node.
        /// </summary>
        /// <param name="Buffer">The byte[] to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public string FileUploadFromBuffer(Byte[] Buffer, String ValvoVexPath)
        {
            return FileUploadFromBuffer(Buffer, ValvoVexPath, "");
        }

        /// <summary>
        /// The buffer's own length is the declared size; the stream wraps the caller's array
        /// without copying it.
        /// </summary>
        private String FileUploadFromBuffer(Byte[] Buffer, String FileName, String FolderID, String Notes)
        {
            using (var buffer = new MemoryStream(Buffer))
            {
                return commservice.DoFileUploadFromStream(FileName, Notes, FolderID, Buffer.Length, buffer);
            }
        }

        /// <summary>
        /// Upload a stream from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated. The destination folders must already exist on the remote node.
        /// </summary>
        /// <param name="InputStream">The stream to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <param name="Notes">[optional] A description to associate with this file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUploadFromStream(Stream InputStream, Int64 FileSize, String ValvoVexPath, String Notes)
        {
            ValvoVexPath = Utils.Path.NormalizeValvoVexPath(ValvoVexPath);
            String theFolderPath = Utils.Path.ExtractValvoVexFolderPath(ValvoVexPath);
            String theFileName = Utils.Path.ExtractValvoVexFileName(ValvoVexPath);

            /*Convert the target folder path to the folder ID.*/
            String theFolderID = folderPathToID(theFolderPath);
            if (!string.IsNullOrEmpty(theFolderID))
            {
                // The caller's stream is not disposed here; FileSize is passed through unchecked.
                return commservice.DoFileUploadFromStream(theFileName, Notes, theFolderID, FileSize, InputStream);
            }

            return "0";
        }

        /// <summary>
        /// Upload a stream from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated. The destination folders must already exist on the remote node.
        /// </summary>
        /// <param name="InputStream">The stream to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <param name="Notes">[optional] A description to associate with this file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUploadFromStream(Stream InputStream, String ValvoVexPath, String Notes)
        {
            // When the caller gives no size, -1 is passed on as the size.
            return FileUploadFromStream(InputStream, -1L, ValvoVexPath, Notes);
        }

        /// <summary>
        /// Upload a stream from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated. The destination folders must already exist on the remote node.
        /// </summary>
        /// <param name="InputStream">The stream to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUploadFromStream(Stream InputStream, Int64 FileSize, String ValvoVexPath)
        {
            return FileUploadFromStream(InputStream, FileSize, ValvoVexPath, string.Empty);
        }

        /// <summary>
        /// Upload a stream from the local computer to the remote ValvoVex Transfer node and save it
        /// to the path indicated. The destination folders must already exist on the remote node.
        /// </summary>
        /// <param name="InputStream">The stream to upload.</param>
        /// <param name="ValvoVexPath">The destination path of the file on the remote ValvoVex Transfer node.</param>
        /// <returns>The file ID of the new file on the remote node.</returns>
        public String FileUploadFromStream(Stream InputStream, String ValvoVexPath)
        {
            return FileUploadFromStream(InputStream, -1L, ValvoVexPath, string.Empty);
        }

        /// <summary>
        /// Add permissions for the specified group to the specified folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to add permissions to.</param>
        /// <param name="GroupName">Group to give folder access to.</param>
        /// <param name="PermString">[optional] Permissions to add as a "folder access letter string".</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool FolderAccessAddGroup(String ValvoVexFolder, String GroupName, String PermString)
        {
            // Groups are addressed by ID, so the name is resolved first; an unknown group fails
            // without sending the access change.
            string theGroupID = groupNameToID(GroupName);
            if (!string.IsNullOrEmpty(theGroupID))
            {
                return commservice.DoTransactionRequest("folderaccessaddgroup", new RequestParams(ValvoVexFolder, theGroupID, PermString));
            }
            return false;
        }

        /// <summary>
        /// Add permissions for the specified user to the specified folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to add permissions to.</param>
        /// <param name="Username">User to give folder access to.</param>
        /// <param name="PermString">[optional] Permissions to add as a "folder access letter string".</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool FolderAccessAddUser(String ValvoVexFolder, String Username, String PermString)
        {
            // Users are sent by name and the folder by path; no ID lookups are needed here.
            return commservice.DoTransactionRequest("folderaccessadduser", new RequestParams(ValvoVexFolder, Username, PermString));
        }

        /// <summary>
        /// Remove all permissions for the specified group on the specified folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to remove permissions from.</param>
        /// <param name="GroupName">Group to remove folder access from.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool FolderAccessDeleteGroup(String ValvoVexFolder, String GroupName)
        {
            string theGroupID = groupNameToID(GroupName);
            if (!string.IsNullOrEmpty(theGroupID))
            {
                return commservice.DoTransactionRequest("folderaccessdeletegroup", new RequestParams(ValvoVexFolder, theGroupID));
            }
            return false;
        }

        /// <summary>
        /// Remove all permissions for the specified user on the specified folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to remove permissions from.</param>
        /// <param name="Username">User to remove folder access from.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool FolderAccessDeleteUser(String ValvoVexFolder, String Username)
        {
            return commservice.DoTransactionRequest("folderaccessdeleteuser", new RequestParams(ValvoVexFolder, Username));
        }

        /// <summary>
        /// Formats a "folder access letter string" based on the vals found
        /// in the folder security relationship data.
        /// </summary>
        /// <param name="parentEle">The XML element containing the folder security relationship data.</param>
        /// <returns>folder access letter string</returns>
        private String makePermsString(XmlElement parentEle)
        {
            // Letters are appended in a fixed order, A D L N R W E, whatever order the XML uses.
            // All flags set gives "ADLNRWE", only read and list give "LR", and none gives "".
            String thePerms = string.Empty;
            // Only the exact text "1" grants a letter; "true", " 1" or a missing element leave it
            // out.
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_Admin").Equals("1"))
            {
                thePerms += "A";
            }
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_DeleteFiles").Equals("1"))
            {
                thePerms += "D";
            }
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_ListFiles").Equals("1"))
            {
                thePerms += "L";
            }
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_Interest").Equals("1"))
            {
                thePerms += "N";
            }
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_ReadFiles").Equals("1"))
            {
                thePerms += "R";
            }
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_WriteFiles").Equals("1"))
            {
                thePerms += "W";
            }
            if (Utils.XML.getChildNodeValue(parentEle, "Relationship_XSubs").Equals("1"))
            {
                thePerms += "E";
            }
            return thePerms;
        }

        /// <summary>
        /// List user and group permissions for the specified folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to list permissions for.</param>
        /// <returns>A collection of permission info for users/groups with rights to the folder.</returns>
        public Dictionary<String, String> FolderAccessList(String ValvoVexFolder)
        {
            // Null means the request failed; an empty dictionary means it succeeded but listed no
            // one.
            Dictionary<String, String> results = null;
            if (commservice.DoTransactionRequest("folderlistaccess", new RequestParams(ValvoVexFolder)))
            {
                results = new Dictionary<String, String>();
                XmlNodeList userNodes = commservice.Response.Payload.SelectNodes("FolderUser");
                foreach (XmlElement node in userNodes)
                {
                    string username = Utils.XML.getChildNodeValue(node, "Username");
                    if (!string.IsNullOrEmpty(username))
                    {
                        // Dictionary.Add throws on a duplicate username in the reply.
                        results.Add(username, makePermsString(node));
                    }
                }

                XmlNodeList groupNodes = commservice.Response.Payload.SelectNodes("FolderGroup");
                foreach (XmlElement node in groupNodes)
                {
                    String groupname = Utils.XML.getChildNodeValue(node, "Name");
                    if (!string.IsNullOrEmpty(groupname)) 
                    {
                        // Groups are keyed "GROUP:" plus the name, so a group and a user with the
                        // same name both fit. For example, group "Sales" becomes "GROUP:Sales".
                        results.Add("GROUP:" + groupname, makePermsString(node));
                    }
                }
            }
            return results;
        }

        /// <summary>
        /// Creates the folder specified by the provided path.  Attempts to create all parent
        /// folders is they do not exist as part of the request.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to create.</param>
        /// <returns>The ID of the new folder on success; returns 0 otherwise.</returns>
        public String FolderAdd(String ValvoVexFolder)
        {
            // Returns the new folder's ID as text, or "0" on failure.
            if (commservice.DoTransactionRequest("folderaddbypath", new RequestParams(ValvoVexFolder)))
            {
                return Utils.XML.getNodeValue(commservice.Response.Payload);
            }
            return "0";
        }

        /// <summary>
        /// Attempt to change the value of a named folder setting for a particular folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to change the setting of.</param>
        /// <param name="SettingName">The name of the folder setting to attempt to change (see values list in folderviewsettings).</param>
        /// <param name="NewValue">The new value for the named setting.</param>
        /// <returns>True if change succeeds, false otherwise.</returns>
        public bool FolderChangeSetting(String ValvoVexFolder, String SettingName, String NewValue)
        {
            return commservice.DoTransactionRequest("folderchangesetting", new RequestParams(ValvoVexFolder, SettingName, NewValue));
        }

        /// <summary>
        /// Deletes the specified folder path and all sub-folders within it.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to delete.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool FolderDelete(String ValvoVexFolder)
        {
            return commservice.DoTransactionRequest("folderdelete", new RequestParams(ValvoVexFolder));
        }

        /// <summary>Search folders where the network user has File Download rights for files with names matching the given pattern.</summary>
        /// <param name="Mask">Search pattern for the files to find. Users "*" as wildcard, OR "?".</param>
        /// <returns>List&lt;<see cref="ValvoVexFileInfo"/>&gt;; may be empty, but not null.</returns>
        public List<ValvoVexFileInfo> FolderFindFiles(String Mask)
        {
            return FolderFindFiles(Mask, string.Empty);
        }


        /// <summary>Search folders where the network user has File Download rights for files with names matching the given pattern.</summary>
        /// <param name="Mask">Search pattern for the files to find. Users "*" as wildcard, OR "?".</param>
        /// <param name="ValvoVexFolder">Optional folder to restrict which folders to search for files against.</param>
        /// <returns>List&lt;<see cref="ValvoVexFileInfo"/>&gt;; may be empty, but not null.</returns>
        public List<ValvoVexFileInfo> FolderFindFiles(String Mask, String ValvoVexFolder)
        {
            return FolderFindFiles(Mask, ValvoVexFolder, false);
        }

        /// <summary>Search folders where the network user has File Download rights for files with names matching the given pattern. Only include new files (where the user has not yet downloaded the file).</summary>
        /// <param name="Mask">Search pattern for the files to find. Users "*" as wildcard, OR "?".</param>
        /// <returns>List&lt;<see cref="ValvoVexFileInfo"/>&gt;; may be empty, but not null.</returns>
        public List<ValvoVexFileInfo> FolderFindNewFiles(String Mask)
        {
            return FolderFindNewFiles(Mask, string.Empty);
        }

        /// <summary>Search folders where the network user has File Download rights for files with names matching the given pattern. Only include new files (where the user has not yet downloaded the file).</summary>
        /// <param name="Mask">Search pattern for the files to find. Users "*" as wildcard, OR "?".</param>
        /// <param name="ValvoVexFolder">Optional folder to restrict which folders to search for files against.</param>
        /// <returns>List&lt;<see cref="ValvoVexFileInfo"/>&gt;; may be empty, but not null.</returns>
        public List<ValvoVexFileInfo> FolderFindNewFiles(String Mask, String ValvoVexFolder)
        {
            return FolderFindFiles(Mask, ValvoVexFolder, true);
        }

        /// <summary>Search folders where the network user has File Download rights for files with names matching the given pattern.</summary>
        /// <param name="Mask">Search pattern for the files to find. Users "*" as wildcard, OR "?".</param>
        /// <param name="ValvoVexFolder">Optional folder to restrict which folders to search for files against.</param>
        /// <param name="NewOnly">If true, restrict files to ones the network user has not yet downloaded.</param>
        /// <returns>List&lt;<see cref="ValvoVexFileInfo"/>&gt;; may be empty, but not null.</returns>
        private List<ValvoVexFileInfo> FolderFindFiles(String Mask, String ValvoVexFolder, Boolean NewOnly)
        {
            // Null means the request failed; a successful search with no matches returns an empty
            // list.
            List<ValvoVexFileInfo> files = null;
            // The flag is sent as "1" or "0" in the third slot; an empty folder means no folder
            // restriction.
            if (commservice.DoTransactionRequest("folderfindfiles", new RequestParams(Mask, ValvoVexFolder, NewOnly ? "1" : "0")))
            {
                files = new List<ValvoVexFileInfo>();
                ValvoVexFileInfo fileinfo;
                foreach (XmlElement fileNode in commservice.Response.Payload.SelectNodes("Result"))
                {
                    fileinfo = new ValvoVexFileInfo(fileNode);
                    // Result nodes that did not parse into usable file data are skipped rather
                    // than failing the list.
                    if (fileinfo.DataInitialized)
                    {
                        files.Add(fileinfo);
                    }
                }
            }
            return files;
        }

        /// <summary>
        /// Returns a detailed description of a ValvoVex folder.
        /// </summary>
        /// <param name="ValvoVexFolder">Path and name of the folder to view details for.</param>
        /// <returns>Folder object containing access to methods and properties of the folder.</returns>
        public ValvoVexFolderInfo FolderGetDetails(String ValvoVexFolder)
        {
            if (commservice.DoTransactionRequest("folderviewsettings", new RequestParams(ValvoVexFolder)))
            {
                ValvoVexFolderInfo info = new ValvoVexFolderInfo(Utils.XML.getChildNode(commservice.Response.Payload, "Folder"));
                // An empty or malformed Folder element yields null, the same as a failed request.
                if (info.DataInitialized)
                {
                    return info;
                }
            }
            return null;
        }

        /// <summary>
        /// Gets the user's home folder information.
        /// </summary>
        /// <param name="Username">Username of the user to get home folder information about.</param>
        /// <returns>Folder representing the user's root folder, or null.</returns>
        public ValvoVexFolderInfo FolderGetHome(String Username)
        {
            if (commservice.DoTransactionRequest("foldergethome", new RequestParams(Username)))
            {
                ValvoVexFolderInfo info = new ValvoVexFolderInfo(Utils.XML.getChildNode(commservice.Response.Payload, "Folder"));
                if (info.DataInitialized)
                {
                    return info;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns a list of files in the indicated folder.  Fails if the given folder
        /// does not exist, or if the user does not have permission to this folder.
        /// </summary>
        /// <param name="ValvoVexFolder">The path to the folder on the remote ValvoVex Transfer node to list.</param>
        /// <returns>A List of ValvoVexFileInfo objects or null.</returns>
        public List<ValvoVexFileInfo> FolderListFiles(String ValvoVexFolder)
        {
            return FolderListFilesWithMask(ValvoVexFolder, string.Empty);
        }

        /// <summary>
        /// Returns a list of files matching the indicated file name mask (see below) that
        /// are in the indicated folder.  Fails if the given folder does not exist, or if the
        /// user does not have permission to this folder.
        /// </summary>
        /// <param name="ValvoVexFolder">The path to the folder on the remote ValvoVex Transfer node to list.</param>
        /// <param name="Mask">The mask to use to filter the result set.  Supports * and ? as wildcards.</param>
        /// <returns>A List of ValvoVexFileInfo objects or null.</returns>
        public List<ValvoVexFileInfo> FolderListFilesWithMask(String ValvoVexFolder, String Mask)
        {
            // Null means the request failed; an empty list means the folder has no matching files.
            List<ValvoVexFileInfo> files = null;
            if (commservice.DoTransactionRequest("folderlistfilesin", new RequestParams(ValvoVexFolder, Mask)))
            {
                files = new List<ValvoVexFileInfo>();
                ValvoVexFileInfo fileinfo;
                foreach (XmlElement fileNode in commservice.Response.Payload.SelectNodes("File"))
                {
                    fileinfo = new ValvoVexFileInfo(fileNode);
                    if (fileinfo.DataInitialized)
                    {
                        files.Add(fileinfo);
                    }
                }
            }
            return files;
        }

        /// <summary>
        /// Returns a list of all sub-folders within the indicated folder.  Fails if the given folder
        /// does not exist, or if the user does not have permission to this folder.
        /// </summary>
        /// <param name="ValvoVexFolder">The path to the folder on the remote ValvoVex Transfer node to list sub-folders for.</param>
        /// <returns>A List of Folder objects or null.</returns>
        public List<ValvoVexFolderInfo> FolderListFolders(String ValvoVexFolder)
        {
            List<ValvoVexFolderInfo> folders = null;
            if (commservice.DoTransactionRequest("folderlistsubfolders", new RequestParams(ValvoVexFolder)))
            {
                folders = new List<ValvoVexFolderInfo>();
                ValvoVexFolderInfo folderinfo;
                // Only folders under the SubFolders element are read, not the Folder node
                // describing the listed folder itself.
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("SubFolders/Folder"))
                {
                    folderinfo = new ValvoVexFolderInfo(node);
                    if (folderinfo.DataInitialized)
                    {
                        folders.Add(folderinfo);
                    }
                }
            }
            return folders;
        }

        /// <summary>
        /// Gets a list of all folders within the current organization.  Requires administrator-level access to execute.
        /// </summary>
        /// <param name="OrgID">[optional] The organization to retrieve folders from. (Admins only!)</param>
        /// <returns>A list of ValvoVexFolderInfo objects for all folders within the optional organization.</returns>
        public List<ValvoVexFolderInfo> FolderListFoldersAll(String OrgID)
        {
            List<ValvoVexFolderInfo> folders = null;
            // OrgID goes into slot 5; an empty value leaves the organization choice to the server.
            RequestParams rp = new RequestParams().setArg(5, OrgID);
            if (commservice.DoTransactionRequest("folderlist", rp))
            {
                folders = new List<ValvoVexFolderInfo>();
                ValvoVexFolderInfo folderinfo;
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("Folder"))
                {
                    folderinfo = new ValvoVexFolderInfo(node);
                    if (folderinfo.DataInitialized)
                    {
                        folders.Add(folderinfo);
                    }
                }
            }
            return folders;
        }

        /// <summary>
        /// Gets a list of all folders within the current organization.  Requires administrator-level access to execute.
        /// </summary>
        /// <returns>A list of ValvoVexFolderInfo objects for all folders.</returns>
        public List<ValvoVexFolderInfo> FolderListFoldersAll()
        {
            return FolderListFoldersAll("");
        }

        /// <summary>
        /// Rename the specified folder (name only). This can also move a folder to a new parent folder defined in NewName.
        /// </summary>
        /// <param name="ValvoVexFolder">Path to the folder to rename.</param>
        /// <param name="NewName">New name for the folder, or new full path if moving the folder to a new parent</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool FolderRename(String ValvoVexFolder, String NewName)
        {
            return commservice.DoTransactionRequest("folderrename", new RequestParams(ValvoVexFolder, NewName));
        }

        /// <summary>
        /// Creates the mailbox specified by the provided path.  Attempts to create all parent
        /// mailboxes is they do not exist as part of the request.
        /// </summary>
        /// <param name="ValvoVexMailbox">Path to the mailbox to create.</param>
        /// <returns>The ID of the new mailbox on success; returns 0 otherwise.</returns>
        public String MessageBoxAdd(String ValvoVexMailbox)
        {
            if (commservice.DoTransactionRequest("mailboxaddbypath", new RequestParams(ValvoVexMailbox)))
            {
                return Utils.XML.getNodeValue(commservice.Response.Payload);
            }
            return "0";
        }

        /// <summary>
        /// Deletes the specified mailbox path and all sub-mailboxes within it.
        /// </summary>
        /// <param name="ValvoVexMailbox">Path of the mailbox to delete.</param>
        /// <returns>True if the mailbox deletion succeeds, false otherwise.</returns>
        public bool MessageBoxDelete(String ValvoVexMailbox)
        {
            return commservice.DoTransactionRequest("mailboxdelete", new RequestParams(ValvoVexMailbox));
        }

        /// <summary>
        /// Gets a list of all mailboxes within the current organization.
        /// </summary>
        /// <returns>A list of ValvoVexFolderInfo objects for all mailboxes.</returns>
        public List<ValvoVexFolderInfo> MessageBoxListMessageBoxesAll()
        {
            List<ValvoVexFolderInfo> mailboxes = null;
            if (commservice.DoTransactionRequest("mailboxlistall", RequestParams.None))
            {
                mailboxes = new List<ValvoVexFolderInfo>();
                ValvoVexFolderInfo mailboxinfo;
                XmlNodeList nodes = commservice.Response.Payload.SelectNodes("Mailbox");
                foreach (XmlElement node in nodes)
                {
                    // Mailboxes are parsed into the same folder info type as folders.
                    mailboxinfo = new ValvoVexFolderInfo(node);
                    if (mailboxinfo.DataInitialized)
                    {
                        mailboxes.Add(mailboxinfo);
                    }
                }
            }
            return mailboxes;
        }

        /// <summary>
        /// Returns a list of messages in the indicated mailbox.  Fails if the given mailbox
        /// does not exist, or if the user does not have permission to this mailbox.
        /// </summary>
        /// <param name="ValvoVexMailbox">The path to the mailbox on the remote ValvoVex Transfer node to list.</param>
        /// <returns>A List of ValvoVexMessageInfo objects or null.</returns>
        public List<ValvoVexMessageInfo> MessageBoxListMessages(String ValvoVexMailbox)
        {
            List<ValvoVexMessageInfo> messages = null;
            if (commservice.DoTransactionRequest("msglist", new RequestParams(ValvoVexMailbox)))
            {
                messages = new List<ValvoVexMessageInfo>();
                ValvoVexMessageInfo messageinfo;
                // Only messages under the Messages element are read.
                XmlNodeList messageNodes = commservice.Response.Payload.SelectNodes("Messages/Message");
                foreach (XmlElement messageNode in messageNodes)
                {
                    // Each message is built with the session's username, which it uses to
                    // interpret its own sender and recipients.
                    messageinfo = new ValvoVexMessageInfo(commservice.Username, messageNode);
                    if (messageinfo.DataInitialized)
                    {
                        messages.Add(messageinfo);
                    }
                }
            }
            return messages;
        }

        /// <summary>
        /// Lists messages in the logged in user's Inbox. Fails if the given mailbox
        /// does not exist, or if the user does not have permission to this mailbox.
        /// </summary>
        /// <returns>A List of ValvoVexMessageInfo objects or null.</returns>
        public List<ValvoVexMessageInfo> MessageBoxListMessagesNew()
        {
            // An empty mailbox path lists the signed-on user's inbox.
            return MessageBoxListMessages(string.Empty);
        }

        /// <summary>
        /// Attempt to rename the specific mailbox in the current folder.  Only the leafname is updated.
        /// Fails if a mailbox with that name already exists in this folder.
        /// </summary>
        /// <param name="ValvoVexMailbox">Path to the mailbox to rename.</param>
        /// <param name="NewName">New name for the mailbox.</param>
        /// <returns>True if the mailbox is renamed, false otherwise.</returns>
        public bool MessageBoxRename(String ValvoVexMailbox, String NewName)
        {
            return commservice.DoTransactionRequest("mailboxrename", new RequestParams(ValvoVexMailbox, NewName));
        }

        /// <summary>
        /// Create an empty message object configured to send to the given recipient email address.  No call is made to
        /// the remote ValvoVex Transfer node at this time - you must call the MessageSend method to do that.
        /// </summary>
        /// <param name="Recipient">The remote user's email address.</param>
        /// <param name="Subject">The subject line to use for the message.</param>
        /// <param name="Body">The message body to use.</param>
        /// <returns>Message object containing access to the methods and properties of the message.</returns>
        public ValvoVexMessageInfo MessageComposeNew(String Recipient, String Subject, String Body)
        {
            // Built locally with the session username as sender; nothing is sent until MessageSend
            // is called.
            return new ValvoVexMessageInfo(commservice.Username, Recipient, Subject, Body);
        }

        /// <summary>
        /// Create an empty message object configured to send to the given recipient email address.  No call is made to
        /// the remote ValvoVex Transfer node at this time - you must call the MessageSend method to do that.
        /// </summary>
        /// <param name="Recipient">The remote user's email address.</param>
        /// <param name="Subject">The subject line to use for the message.</param>
        /// <returns>Message object containing access to the methods and properties of the message.</returns>
        public ValvoVexMessageInfo MessageComposeNew(String Recipient, String Subject)
        {
            return MessageComposeNew(Recipient, Subject, string.Empty);
        }

        /// <summary>
        /// Create an empty message object configured to send to the given recipient email address.  No call is made to
        /// the remote ValvoVex Transfer node at this time - you must call the MessageSend method to do that.
        /// </summary>
        /// <param name="Recipient">The remote user's email address.</param>
        /// <returns>Message object containing access to the methods and properties of the message.</returns>
        public ValvoVexMessageInfo MessageComposeNew(String Recipient)
        {
            return MessageComposeNew(Recipient, string.Empty, string.Empty);
        }

        /// <summary>
        /// Create an empty message object configured.  No call is made to
        /// the remote ValvoVex Transfer node at this time - you must call the MessageSend method to do that.
        /// </summary>
        /// <returns>Message object containing access to the methods and properties of the message.</returns>
        public ValvoVexMessageInfo MessageComposeNew()
        {
            return MessageComposeNew(string.Empty, string.Empty, string.Empty);
        }

        /// <summary>
        /// Delete a message given the message ID, if the message is in a folder that the user owns.
        /// </summary>
        /// <param name="MessageID">The ID of the message to delete.</param>
        /// <returns>Whether the delete operation succeeded.</returns>
        public bool MessageDelete(String MessageID)
        {
            return commservice.DoTransactionRequest("msgdelete", new RequestParams(MessageID));
        }

        /// <summary>
        /// Move a message from one mailbox to another, if the user owns both mailboxes.
        /// </summary>
        /// <param name="MessageID">The ID of the message to move.</param>
        /// <param name="ValvoVexMailbox">Path to the mailbox to move the message to.</param>
        /// <returns>Whether the move operation succeeded.</returns>
        public bool MessageMove(String MessageID, String ValvoVexMailbox)
        {
            // The mailbox is resolved with the folder lookup, so mailboxes and folders share one
            // ID namespace here.
            String theMailboxID = folderPathToID(ValvoVexMailbox);
            if (theMailboxID != string.Empty)
            {
                return commservice.DoTransactionRequest("msgmove", new RequestParams(MessageID, theMailboxID));
            }
            return false;
        }

        /// <summary>
        /// Read a specific message from the connected network user's inbox by the message's ID value.
        /// </summary>
        /// <param name="MessageID">The ID of the message to read.</param>
        /// <returns>A ValvoVexMessageInfo object, or null.</returns>
        public ValvoVexMessageInfo MessageRead(String MessageID)
        {
            if (commservice.DoTransactionRequest("msgread", new RequestParams(MessageID)))
            {
                // The payload's Message element becomes the result; uninitialized data yields
                // null.
                ValvoVexMessageInfo message = new ValvoVexMessageInfo(commservice.Username, Utils.XML.getChildNode(commservice.Response.Payload, "Message"));
                if (message.DataInitialized)
                {
                    return message;
                }
            }
            return null;
        }

        /// <summary>
        /// Deliver a message with file attachments to one or more recipients.
        /// </summary>
        /// <param name="Message">The message to send.</param>
        /// <returns><c>true</c> if the delivery succeeds, and <c>false</c> if not.</returns>
        public bool MessageSend(ValvoVexMessageInfo Message)
        {
            StringBuilder theRecipsToUse = new StringBuilder();
            StringBuilder theFilesToSend = new StringBuilder();
            String theRecipValue;
            String theFileID;
            bool theUploadsOK = true;

            /*Make sure each recipient is sent to properly per what type it is.*/
            if (Message.Recipients != null && Message.Recipients.Count > 0)
            {
                foreach (String recipkey in Message.Recipients.Keys)
                {
                    theRecipValue = "";

                    /*Read the key value parts to understand what type of item this is.*/
                    String[] recipparts = recipkey.Split(":".ToCharArray(), 2);
                    // Recipient keys without a colon are skipped silently and are not sent.
                    if (recipparts.Length == 2)
                    {
                        /*Reformat value to send to ValvoVex based on what component key was extracted.*/
                        String recippart0 = recipparts[0].ToLower();
                        String recippart1 = recipparts[1].ToLower();
                        theRecipValue = recippart0 + ":";
                        // A second part that already begins with "group:" passes through as is;
                        // anything else gets "user:" inserted. For example, "cc:jdoe" becomes
                        // "cc:user:jdoe" and "To:Group:Sales" becomes "to:group:sales".
                        if (recippart1.StartsWith("group:"))
                        {
                            theRecipValue = theRecipValue + recippart1;
                        }
                        else
                        {
                            theRecipValue = theRecipValue + "user:" + recippart1;
                        }
                        /*Add the recip the existing list of recips to use on folder copy call.*/
                        Utils.Text.DelimitAppend(theRecipsToUse, theRecipValue, ",");
                    }
                }
            }

            if (Message.Attachments != null && Message.Attachments.Count > 0)
            {
                foreach (String filekey in Message.Attachments.Keys)
                {
                    theFileID = "";
                    object val = Message.Attachments[filekey];

                    // Only an exact Byte[] value is uploaded as data, with the key used as the
                    // remote file name. Any other value is ignored, and its key is read as a local
                    // file path instead.
                    if (val.GetType() == typeof(Byte[]))
                    {
                        /*Upload the data buffer attachment to the message attachments folder.*/
                        theFileID = FileUploadFromBuffer((Byte[])val, filekey, "0", string.Empty);
                        // An attachment whose upload returns "0" is left out of the ID list; the
                        // upload flag checked below is what stops the post.
                        if (theFileID != "0")
                        {
                            Utils.Text.DelimitAppend(theFilesToSend, theFileID, ",");
                        }
                        else
                        {
                            theUploadsOK = false;
                        }
                    }
                    else
                    {
                        /*Upload the local file attachment to the message attachments folder.*/
                        FileInfo theFileInfo = new FileInfo(filekey);
                        // The key is read as a local path; the uploaded file
                        // keeps its local leaf name.
                        theFileID = FileUploadAs(filekey, theFileInfo.Name, "0", string.Empty);
                        if (theFileID != "0")
                        {
                            Utils.Text.DelimitAppend(theFilesToSend, theFileID, ",");
                        }
                        else
                        {
                            theUploadsOK = false;
                        }
                    }
                }
            }

            /*Only proceed if the upload of attachments all work out.*/
            if (theUploadsOK)
            {
                /*Make the transaction call to post the message.*/
                RequestParams rp = new RequestParams()
                    .setArg(1, Message.Subject)
                    .setArg(2, theRecipsToUse.ToString())
                    .setArg(4, Message.Body)
                    .setArg(5, Message.ExpirationHours)
                    .setArg(8, Message.NoReplyAll.Equals(1) ? "1" : "0")
                    .setArg(9, theFilesToSend.ToString())
                    .setArg(11, Message.DeliveryReceipts.Equals(1) ? "1" : "0")
                    .setArg(12, Message.MaxAttachDownloads);
                if (commservice.DoTransactionRequest("msgpost", rp))
                {
                    // The caller's message object is refilled in place from the server's copy.
                    // Success also requires that this refill produced initialized data.
                    Message.PopulateFromNode(commservice.Username, Utils.XML.getChildNode(commservice.Response.Payload, "Message"));
                    if (Message.DataInitialized)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Add a new ValvoVex user account and its associated mailboxes and root folder.
        /// </summary>
        /// <param name="Username">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">[optional] New user's email address (if different from username).</param>
        /// <param name="Permission">The permission level for the new user (user, admin, sysadmin).</param>
        /// <param name="Notes">[optional] Any notes to store with the user for future reference.</param>
        /// <param name="ForceChangePassword">[optional] Force this user to change their password at next login.</param>
        /// <param name="OrgID">[optional] ID of the organization to add the new user to (admin only).</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserAdd(String Username, String Password, String RealName, String Email, UserPermission Permission, String Notes, Boolean ForceChangePassword, String OrgID)
        {
            // Arguments are positional in the order the useradd request expects. The password goes
            // into two consecutive slots, and OrgID sits between them and RealName.
            RequestParams rp = new RequestParams()
                .setArg(Username)
                .setArg(Password)
                .setArg(Password)
                .setArg(OrgID)
                .setArg(RealName)
                .setArg(Email)
                .setArg((Int32)Permission)
                .setArg(Notes)
                .setArg(ForceChangePassword ? "1" : string.Empty);
            return commservice.DoTransactionRequest("useradd", rp);
        }

        /// <summary>
        /// Add a new ValvoVex user account and its associated mailboxes and root folder.
        /// </summary>
        /// <param name="Username">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">[optional] New user's email address (if different from username).</param>
        /// <param name="Permission">The permission level for the new user (user, admin, sysadmin).</param>
        /// <param name="Notes">[optional] Any notes to store with the user for future reference.</param>
        /// <param name="ForceChangePassword">[optional] Force this user to change their password at next login.</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserAdd(String Username, String Password, String RealName, String Email, UserPermission Permission, String Notes, Boolean ForceChangePassword)
        {
            // The shorter overloads use the organization cached at signon; before signon this is
            // the empty string.
            return UserAdd(Username, Password, RealName, Email, Permission, Notes, ForceChangePassword, m_OrgID);
        }

        /// <summary>
        /// Add a new ValvoVex user account and its associated mailboxes and root folder.
        /// </summary>
        /// <param name="Username">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">[optional] New user's email address (if different from username).</param>
        /// <param name="Permission">The permission level for the new user (user, admin, sysadmin).</param>
        /// <param name="Notes">[optional] Any notes to store with the user for future reference.</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserAdd(String Username, String Password, String RealName, String Email, UserPermission Permission, String Notes)
        {
            return UserAdd(Username, Password, RealName, Email, Permission, Notes, false, m_OrgID);
        }

        /// <summary>
        /// Add a new ValvoVex user account and its associated mailboxes and root folder.
        /// </summary>
        /// <param name="Username">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">[optional] New user's email address (if different from username).</param>
        /// <param name="Permission">The permission level for the new user (user, admin, sysadmin).</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserAdd(String Username, String Password, String RealName, String Email, UserPermission Permission)
        {
            return UserAdd(Username, Password, RealName, Email, Permission, string.Empty, false, m_OrgID);
        }

        /// <summary>
        /// Add a temporary user account, using parameters similar to the UserAdd method.
        /// Expiration time is based on Organization settings (3 days default).
        /// </summary>
        /// <param name="Email">Temporary user's email address (will serve as their login ID as well).</param>
        /// <param name="Password">Temporary user's password.</param>
        /// <param name="RealName">[optional] New user's real full name.</param>
        /// <param name="ForceChangePassword">[optional] Force this user to change their password at next login.</param>
        /// <returns><c>true</c> if the temp user add succeeds, and <c>false</c> if not.</returns>
        public bool UserAddTemporary(String Email, String Password, String RealName, bool ForceChangePassword)
        {
            // Slots are numbered explicitly, so the gaps (4, 6, 7 and 8) stay unset. The password
            // fills slots 2 and 3.
            RequestParams rp = new RequestParams()
                .setArg(1, Email)
                .setArg(2, Password)
                .setArg(3, Password)
                .setArg(5, string.IsNullOrEmpty(RealName) ? Email : RealName)
                .setArg(9, ForceChangePassword ? "1" : string.Empty);
            return commservice.DoTransactionRequest("useraddtemporary", rp);
        }

        /// <summary>
        /// Add a temporary user account, using parameters similar to the UserAdd method.
        /// Expiration time is based on Organization settings (3 days default).
        /// </summary>
        /// <param name="Email">Temporary user's email address (will serve as their login ID as well).</param>
        /// <param name="Password">Temporary user's password.</param>
        /// <param name="RealName">[optional] New user's real full name.</param>
        /// <returns><c>true</c> if the temp user add succeeds, and <c>false</c> if not.</returns>
        public bool UserAddTemporary(String Email, String Password, String RealName)
        {
            return UserAddTemporary(Email, Password, RealName, false);
        }

        /// <summary>
        /// Add a group as a member of the connected network user's address book.
        /// </summary>
        /// <param name="Owner">The local username that owns the address book to add the entry to.</param>
        /// <param name="GroupName">The name of the group to add to the address book.</param>
        /// <param name="AllowExpansion">Whether users of this list are allowed to use the address book list.</param>
        /// <returns><c>true</c> if adding succeeds, and <c>false</c> if not.</returns>
        public bool UserAddressBookAddGroup(String Owner, String GroupName, bool AllowExpansion)
        {
            List<ValvoVexUserGroupInfo> grouplist = UserGroupListAll();
            if (grouplist != null)
            {
                // The group is matched by an exact, case-sensitive name among the groups visible
                // to the session user, and the first match wins. An entry whose Name is null
                // throws here.
                ValvoVexUserGroupInfo group = grouplist.Find(delegate (ValvoVexUserGroupInfo g) { return g.Name.Equals(GroupName); });
                if (group != null)
                {
                    // Group entries are referenced as "group:" plus the group ID, whereas user
                    // entries use "user:" plus the login name.
                    return commservice.DoTransactionRequest("useraddaddrbookentry", new RequestParams(Owner, "group:" + group.ID, AllowExpansion ? "1" : "0"));
                }
                // A missing group is reported through the shared response. If the group list
                // itself could not be fetched, the error from that request stays in place instead.
                commservice.Response.ErrorCode = CALDEZOErrors.INVALID_PARAMETER;
                commservice.Response.ErrorDescription = string.Format("Unable to locate group '{0}' in list of accessible groups.", GroupName);
            }
            return false;
        }

        /// <summary>
        /// Add a group as a member of the connected network user's address book.
        /// </summary>
        /// <param name="Owner">The local username that owns the address book to add the entry to.</param>
        /// <param name="GroupName">The name of the group to add to the address book.</param>
        /// <returns><c>true</c> if adding succeeds, and <c>false</c> if not.</returns>
        public bool UserAddressBookAddGroup(String Owner, String GroupName)
        {
            return UserAddressBookAddGroup(Owner, GroupName, true);
        }

        /// <summary>
        /// Add a user as a member of the connected network user's address book.
        /// </summary>
        /// <param name="Owner">The local username that owns the address book to add the entry to.</param>
        /// <param name="Username">The name of the user to add to the address book.</param>
        /// <returns><c>true</c> if adding succeeds, and <c>false</c> if not.</returns>
        public bool UserAddressBookAddUser(String Owner, String Username)
        {
            return commservice.DoTransactionRequest("useraddaddrbookentry", new RequestParams(Owner, "user:" + Username));
        }

        /// <summary>
        /// Remove a group from the connected network user's address book.
        /// </summary>
        /// <param name="Owner">The local username that owns the address book to remove the entry from.</param>
        /// <param name="GroupName">The name of the group (or list) to remove from the address book.</param>
        /// <returns><c>true</c> if removing succeeds, and <c>false</c> if not.</returns>
        public bool UserAddressBookDeleteGroup(String Owner, String GroupName)
        {
            List<ValvoVexUserGroupInfo> grouplist = UserGroupListAll();
            if (grouplist != null)
            {
                ValvoVexUserGroupInfo group = grouplist.Find(delegate (ValvoVexUserGroupInfo g) { return g.Name.Equals(GroupName); });
                if (group != null)
                {
                    // Deletion takes the bare group ID plus a separate "group" type argument, not
                    // the "group:" prefix used when adding.
                    return commservice.DoTransactionRequest("userdeleteaddrbookentry", new RequestParams(Owner, group.ID, "group"));
                }
                commservice.Response.ErrorCode = CALDEZOErrors.INVALID_PARAMETER;
                commservice.Response.ErrorDescription = string.Format("Unable to locate group '{0}' in list of accessible groups.", GroupName);
            }
            return false;
        }

        /// <summary>
        /// Remove a user from the connected network user's address book.
        /// </summary>
        /// <param name="Owner">The local username that owns the address book to remove the entry from.</param>
        /// <param name="Username">The name of the user to remove from the address book.</param>
        /// <returns><c>true</c> if removing succeeds, and <c>false</c> if not.</returns>
        public bool UserAddressBookDeleteUser(String Owner, String Username)
        {
            return commservice.DoTransactionRequest("userdeleteaddrbookentry", new RequestParams(Owner, Username, "user"));
        }

        private void addAddressBookUserResult(XmlElement userEntry, Dictionary<String, String> results)
        {
            String username = Utils.XML.getChildNodeValue(userEntry, "Username");
            String realname = Utils.XML.getChildNodeValue(userEntry, "RealName");
            // Entries missing either field are dropped rather than stored with empty values.
            if (!string.IsNullOrEmpty(username) && !string.IsNullOrEmpty(realname))
            {
                // Dictionary.Add throws if the same username appears twice in one response.
                results.Add(username, realname);
            }
        }

        private void addAddressBookGroupResult(XmlElement groupEntry, Dictionary<String, String> results)
        {
            String name = Utils.XML.getChildNodeValue(groupEntry, "Name");
            String id = Utils.XML.getChildNodeValue(groupEntry, "ID");
            if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(id))
            {
                // The "GROUP:" prefix keeps group keys apart from usernames in the shared
                // dictionary; for a group entry the value is the ID, not a display name.
                results.Add("GROUP:" + name, id);
            }
        }

        /// <summary>
        /// Lists the address book entries for the given user.
        /// </summary>
        /// <param name="Username">Login name to get address list for.</param>
        /// <returns>A Dictionary of (username, realname) or (GROUP:group, groupId).</returns>
        public Dictionary<String, String> UserAddressBookList(String Username)
        {
            Dictionary<String, String> results = null;
            if (commservice.DoTransactionRequest("useraddressbooklist", new RequestParams(Username)))
            {
                results = new Dictionary<String, String>();
                foreach (XmlElement userEntry in commservice.Response.Payload.SelectNodes("AddressBook/User"))
                {
                    addAddressBookUserResult(userEntry, results);
                }

                // Users are added before groups; a group named like a user cannot collide, because
                // of its prefix.
                foreach (XmlElement groupEntry in commservice.Response.Payload.SelectNodes("AddressBook/Group"))
                {
                    addAddressBookGroupResult(groupEntry, results);
                }
            }
            return results;
        }

        /// <summary>
        /// Looks up a user or group based on the supplied value, which can be
        /// a remote user's login name, the user's email address, or the group's name.
        /// </summary>
        /// <param name="Value">The value of the lookup criteria.</param>
        /// <param name="Type">The type of lookup to perform.</param>
        /// <returns>A Dictionary of (username, realname) or (GROUP:group, groupId).</returns>
        public Dictionary<String, String> UserAddressBookLookup(String Value, AddressBookLookupType Type)
        {
            Dictionary<String, String> results = null;
            // The lookup type goes as the enum value itself in the second slot.
            if (commservice.DoTransactionRequest("useraddressbooklookup", new RequestParams(Value, Type)))
            {
                XmlNodeList nodelist = commservice.Response.Payload.SelectNodes("Results/*");
                // When the lookup finds nothing, null is returned rather than an empty dictionary,
                // so null here means both failure and no match.
                if (nodelist.Count > 0)
                {
                    results = new Dictionary<String, String>();
                    foreach (XmlElement userEntry in commservice.Response.Payload.SelectNodes("Results/User"))
                    {
                        addAddressBookUserResult(userEntry, results);
                    }

                    foreach (XmlElement groupEntry in commservice.Response.Payload.SelectNodes("Results/Group"))
                    {
                        addAddressBookGroupResult(groupEntry, results);
                    }
                }
            }
            return results;
        }

        /// <summary>
        /// Change the specified user's password.
        /// </summary>
        /// <param name="Username">The user to change the password of.</param>
        /// <param name="NewPassword">The new password to apply to the user.</param>
        /// <returns>True if change succeeds, false if not.</returns>
        public bool UserChangePassword(String Username, String NewPassword)
        {
            // The second slot is deliberately empty and the new password fills the third and
            // fourth; the order must match the userchangepassword request.
            RequestParams rp = new RequestParams()
                .setArg(Username)
                .setArg(string.Empty)
                .setArg(NewPassword)
                .setArg(NewPassword);
            if (commservice.DoTransactionRequest("userchangepassword", rp))
            {
                // When users change their own password, the stored password is updated so later
                // requests in this session still authenticate. The comparison is case-sensitive
                // and throws if no username is set.
                if (commservice.Username.Equals(Username))
                {
                    commservice.Password = NewPassword;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Attempt to change the named user setting to the provided value.
        /// </summary>
        /// <param name="Username">The user to change the setting of.</param>
        /// <param name="SettingName">The name of the setting to attempt to change (see parameters and values list in userlist).</param>
        /// <param name="NewValue">The new value for the named setting.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserChangeSetting(String Username, String SettingName, String NewValue)
        {
            return commservice.DoTransactionRequest("userchangesetting", new RequestParams(Username, SettingName, NewValue));
        }

        /// <summary>
        /// Change the state of a user account to active, inactive, or deleted.
        /// </summary>
        /// <param name="Username">The login name of the user to change the state of.</param>
        /// <param name="Status">The new status type ("active", "inactive", or "deleted").</param>
        /// <param name="StatusNote">The optional status note to save with the user account data.</param>
        /// <returns><c>true</c> if the operation succeeds, and <c>false</c> if not.</returns>
        public bool UserChangeStatus(String Username, String Status, String StatusNote)
        {
            return commservice.DoTransactionRequest("userchangesecurity", new RequestParams(Username, Status, StatusNote));
        }

        /// <summary>
        /// Change the state of a user account to active, inactive, or deleted.
        /// </summary>
        /// <param name="Username">The login name of the user to change the state of.</param>
        /// <param name="Status">The new status type ("active", "inactive", or "deleted").</param>
        /// <returns><c>true</c> if the operation succeeds, and <c>false</c> if not.</returns>
        public bool UserChangeStatus(String Username, String Status)
        {
            return UserChangeStatus(Username, Status, string.Empty);
        }

        /// <summary>
        /// Clone an existing ValvoVex user account/profile and setup its associated mailboxes and root folder.
        /// </summary>
        /// <param name="OrigUsername">Original user's login name.</param>
        /// <param name="NewUsername">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">New user's email address (if different from username).</param>
        /// <param name="Notes">[optional] Any notes to store with the user for future reference.</param>
        /// <param name="ForceChangePassword">[optional] Force this user to change their password at next login.</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserClone(String OrigUsername, String NewUsername, String Password, String RealName, String Email, String Notes, bool ForceChangePassword)
        {
            // Clone arguments are positional. RealName comes before the doubled password, and the
            // sixth slot is always sent empty.
            RequestParams rp = new RequestParams()
                .setArg(OrigUsername)
                .setArg(NewUsername)
                .setArg(RealName)
                .setArg(Password)
                .setArg(Password)
                .setArg(string.Empty)
                .setArg(ForceChangePassword ? "1" : string.Empty)
                .setArg(Email)
                .setArg(Notes);
            return commservice.DoTransactionRequest("useraddclone", rp);
        }

        /// <summary>
        /// Clone an existing ValvoVex user account/profile and setup its associated mailboxes and root folder.
        /// </summary>
        /// <param name="OrigUsername">Original user's login name.</param>
        /// <param name="NewUsername">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">New user's email address (if different from username).</param>
        /// <param name="Notes">[optional] Any notes to store with the user for future reference.</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserClone(String OrigUsername, String NewUsername, String Password, String RealName, String Email, String Notes)
        {
            return UserClone(OrigUsername, NewUsername, Password, RealName, Email, Notes, false);
        }

        /// <summary>
        /// Clone an existing ValvoVex user account/profile and setup its associated mailboxes and root folder.
        /// </summary>
        /// <param name="OrigUsername">Original user's login name.</param>
        /// <param name="NewUsername">New user's login name.</param>
        /// <param name="Password">New user's password.</param>
        /// <param name="RealName">New user's real full name.</param>
        /// <param name="Email">New user's email address (if different from username).</param>
        /// <returns><c>true</c> if the add succeeds, and <c>false</c> if not.</returns>
        public bool UserClone(String OrigUsername, String NewUsername, String Password, String RealName, String Email)
        {
            return UserClone(OrigUsername, NewUsername, Password, RealName, Email, string.Empty, false);
        }

        /// <summary>
        /// Delete a user account in ValvoVex.  The username will be freed for re-use. Current user must be an admin level or higher.
        /// </summary>
        /// <param name="Username">Username of the user account to delete.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserDelete(String Username)
        {
            return commservice.DoTransactionRequest("userdelete", new RequestParams(Username));
        }

        /// <summary>
        /// Returns a detailed description of a ValvoVex user.
        /// </summary>
        /// <param name="Username">The login name of the user to view details for.</param>
        /// <returns>User object containing access to methods and properties of the user.</returns>
        public ValvoVexUserInfo UserGetDetails(String Username)
        {
            // A reply without a usable User element yields null, the same as a failed request.
            if (commservice.DoTransactionRequest("usergetdetails", new RequestParams(Username)))
            {
                ValvoVexUserInfo info = new ValvoVexUserInfo(Utils.XML.getChildNode(commservice.Response.Payload, "User"));
                if (info.DataInitialized)
                {
                    return info;
                }
            }
            return null;
        }

        /// <summary>
        /// Gets a list of users within a particular organization.  Requires administrator-level access to execute.
        /// </summary>
        /// <param name="OrgID">[optional] The organization to retrieve users from.</param>
        /// <returns>A list of ValvoVexUserInfo objects for all users within the optional organization.</returns>
        public List<ValvoVexUserInfo> UserList(String OrgID)
        {
            // The count is reset before the request: it stays 0 if the request fails, becomes -1
            // if the reply's UserCount cannot be parsed, and otherwise holds the server's figure,
            // which may differ from the number of entries returned.
            m_UserListCount = 0;
            List<ValvoVexUserInfo> users = null;
            RequestParams rp = new RequestParams().setArg(5, OrgID);
            if (commservice.DoTransactionRequest("userlist", rp))
            {
                // TryParse sets the count to 0 on failure, so the explicit -1 is needed to mark an
                // unparsable count.
                if (!Int32.TryParse(Utils.XML.getChildNodeValue(commservice.Response.Payload, "UserCount"), out m_UserListCount))
                {
                    m_UserListCount = -1;
                }
                users = new List<ValvoVexUserInfo>();
                ValvoVexUserInfo userinfo;
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("User"))
                {
                    userinfo = new ValvoVexUserInfo(node);
                    if (userinfo.DataInitialized)
                    {
                        users.Add(userinfo);
                    }
                }
            }
            return users;
        }

        /// <summary>
        /// Gets a list of users within the current organization.  Requires administrator-level access to execute.
        /// </summary>
        /// <returns>A list of ValvoVexUserInfo objects for all users within the optional organization.</returns>
        public List<ValvoVexUserInfo> UserList()
        {
            return UserList(string.Empty);
        }

        /// <summary>
        /// Gets advanced lists of users within a particular organization.  Requires administrator-level access to execute as well.
        /// </summary>
        /// <param name="Page">The 1-based view page to retrieve entries from (for pagination).</param>
        /// <param name="EntriesPerPage">The number of entries to display per search return page.</param>
        /// <param name="PermissionFilter">Filter results to users with a particular ValvoVex permission level.</param>
        /// <param name="StatusFilter">Filter results to users with a particular status (active, inactive, etc.).</param>
        /// <param name="GroupFilter">Filter results to users that are members of a particular group.</param>
        /// <param name="SearchStringFilter">Filter the user search to particular field set(s).</param>
        /// <param name="SearchString">The search string (aka. wildcard expression) to filter the results of the user search by.</param>
        /// <param name="OrgID">[optional] The organization to retrieve users from (admin users only!).</param>
        /// <returns>A list of ValvoVexUserInfo objects for all users within the optional organization.</returns>
        public List<ValvoVexUserInfo> UserListAdvanced(
            Int32 Page,
            Int32 EntriesPerPage,
            UserPermissionFilter PermissionFilter,
            UserStatusFilter StatusFilter,
            String GroupFilter,
            UserSearchStringFilter SearchStringFilter,
            String SearchString,
            String OrgID)
        {
            // The same count rules apply as in UserList: 0 on failure, -1 if unparsable.
            m_UserListCount = 0;
            List<ValvoVexUserInfo> users = null;
            // Only an exact empty string skips the name-to-ID lookup. A name that cannot be
            // resolved also becomes "", which removes the group filter instead of failing the
            // call.
            string theGroupFilter = GroupFilter == "" ? "" : groupNameToID(GroupFilter);
            // Enum values are sent as their integer codes, in the positional order the
            // userlistadvanced request takes.
            RequestParams rp = new RequestParams()
                .setArg(Page)
                .setArg(EntriesPerPage)
                .setArg((Int32)PermissionFilter)
                .setArg((Int32)StatusFilter)
                .setArg(theGroupFilter)
                .setArg((Int32)SearchStringFilter)
                .setArg(SearchString)
                .setArg(OrgID);
            if (commservice.DoTransactionRequest("userlistadvanced", rp))
            {
                if (!Int32.TryParse(Utils.XML.getChildNodeValue(commservice.Response.Payload, "UserCount"), out m_UserListCount))
                {
                    m_UserListCount = -1;
                }
                users = new List<ValvoVexUserInfo>();
                ValvoVexUserInfo userinfo;
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("User"))
                {
                    userinfo = new ValvoVexUserInfo(node);
                    if (userinfo.DataInitialized)
                    {
                        users.Add(userinfo);
                    }
                }
            }
            return users;
        }

        /// <summary>
        /// Gets advanced lists of users within the current organization.  Requires administrator-level access to execute as well.
        /// </summary>
        /// <param name="Page">The 1-based view page to retrieve entries from (for pagination).</param>
        /// <param name="EntriesPerPage">The number of entries to display per search return page.</param>
        /// <param name="PermissionFilter">Filter results to users with a particular ValvoVex permission level.</param>
        /// <param name="StatusFilter">Filter results to users with a particular status (active, inactive, etc.).</param>
        /// <param name="GroupFilter">Filter results to users that are members of a particular group.</param>
        /// <param name="SearchStringFilter">Filter the user search to particular field set(s).</param>
        /// <param name="SearchString">The search string (aka. wildcard expression) to filter the results of the user search by.</param>
        /// <returns>A list of ValvoVexUserInfo objects for all users within the optional organization.</returns>
        public List<ValvoVexUserInfo> UserListAdvanced(
            Int32 Page,
            Int32 EntriesPerPage,
            UserPermissionFilter PermissionFilter,
            UserStatusFilter StatusFilter,
            String GroupFilter,
            UserSearchStringFilter SearchStringFilter,
            String SearchString)
        {
            return UserListAdvanced(
                Page, EntriesPerPage, PermissionFilter, StatusFilter,
                GroupFilter, SearchStringFilter, SearchString, string.Empty);
        }

        /// <summary>
        /// Gets advanced lists of users within a particular organization.  Requires administrator-level access to execute as well.
        /// </summary>
        /// <param name="Page">The 1-based view page to retrieve entries from (for pagination).</param>
        /// <param name="EntriesPerPage">The number of entries to display per search return page.</param>
        /// <returns>A list of ValvoVexUserInfo objects for all users within the optional organization.</returns>
        public List<ValvoVexUserInfo> UserListAdvanced(Int32 Page, Int32 EntriesPerPage)
        {
            return UserListAdvanced(
                Page, EntriesPerPage, UserPermissionFilter.AllUsers, UserStatusFilter.AllUsers,
                string.Empty, UserSearchStringFilter.AllUsers, string.Empty, string.Empty);
        }

        /// <summary>
        /// Ask the requested user's account to generate a random password which it returns.
        /// The network user must be in group admin on this user account and the account's
        /// security policy must allow that admin user to do so.
        /// </summary>
        /// <param name="Username">The user to make a random password for.</param>
        /// <returns>A random string password to use, or empty string if fails.</returns>
        public String UserMakeRandomPassword(String Username)
        {
            if (commservice.DoTransactionRequest("makerandompassword", new RequestParams(Username)))
            {
                // The reply's node value is the generated password; failure gives "", never null.
                return Utils.XML.getNodeValue(commservice.Response.Payload);
            }
            return string.Empty;
        }

        /// <summary>
        /// Import an X.509 SSL cert from string data in buffer into the user account specified.
        /// </summary>
        /// <param name="Username">The account to import the cert into.</param>
        /// <param name="Buffer">The X.509 SSL cert buffer to import into the account.</param>
        /// <returns>True if import succeeds, false otherwise.</returns>
        public bool UserSslCertImportFromBuffer(String Username, String Buffer)
        {
            return commservice.DoTransactionRequest("usercertimport", new RequestParams(Username, Buffer));
        }

        /// <summary>
        /// Import an X.509 SSL cert from a specified file into the user account indicated.
        /// </summary>
        /// <param name="Username">The account to import the cert into.</param>
        /// <param name="Filepath">The X.509 SSL cert file (server readable path) to import into the account.</param>
        /// <returns>True if import succeeds, false otherwise.</returns>
        public bool UserSslCertImportFromFile(String Username, String Filepath)
        {
            // The certificate is read locally and sent as text; a missing file or read error is
            // reported through the shared response.
            FileInfo theFile = new FileInfo(Filepath);
            if (theFile.Exists)
            {
                try
                {
                    using (StreamReader r = theFile.OpenText())
                    {
                        string s = r.ReadToEnd();
                        // The reader is closed before the result is returned, because the return
                        // happens inside the using block.
                        return UserSslCertImportFromBuffer(Username, s);
                    }
                }
                catch (Exception e)
                {
                    // Read errors never reach the caller as exceptions; only StatusCode and
                    // StatusDescription show them.
                    commservice.Response.ErrorCode = CALDEZOErrors.INTERNAL;
                    commservice.Response.ErrorDescription = "Exception caught while trying to read file: " + e.Message;
                }
            }
            else
            {
                commservice.Response.ErrorCode = CALDEZOErrors.INVALID_PARAMETER;
                commservice.Response.ErrorDescription = string.Format("Unable to locate local file '{0}'", Filepath);
            }
            return false;
        }

        /// <summary>
        /// Import an public SSH key from the string data provided into the user account specified.
        /// </summary>
        /// <param name="Username">The account to import the SSH key into.</param>
        /// <param name="Buffer">The SSH key buffer to import into the account.</param>
        /// <returns>True if import succeeds, false otherwise.</returns>
        public bool UserSshKeyImportFromBuffer(String Username, String Buffer)
        {
            return commservice.DoTransactionRequest("userkeyimport", new RequestParams(Username, Buffer));
        }

        /// <summary>
        /// Import an public SSH key from a specified file into the user account indicated.
        /// </summary>
        /// <param name="Username">The account to import the SSH key into.</param>
        /// <param name="Filepath">The SSH key file (server readable path) to import into the account.</param>
        /// <returns>True if import succeeds, false otherwise.</returns>
        public bool UserSshKeyImportFromFile(String Username, String Filepath)
        {
            // Same flow as the certificate import: the key text is read locally and sent as a
            // buffer.
            FileInfo theFile = new FileInfo(Filepath);
            if (theFile.Exists)
            {
                try
                {
                    using (StreamReader r = theFile.OpenText())
                    {
                        string s = r.ReadToEnd();
                        return UserSshKeyImportFromBuffer(Username, s);
                    }
                }
                catch (Exception e)
                {
                    commservice.Response.ErrorCode = CALDEZOErrors.INTERNAL;
                    commservice.Response.ErrorDescription = "Exception caught while trying to read file: " + e.Message;
                }
            }
            else
            {
                commservice.Response.ErrorCode = CALDEZOErrors.INVALID_PARAMETER;
                commservice.Response.ErrorDescription = string.Format("Unable to locate local file '{0}'", Filepath);
            }
            return false;
        }

        /// <summary>
        /// Add a cert or key record to a user's account
        /// </summary>
        /// <param name="Username">Username to add the record to</param>
        /// <param name="DataType">Type of data record to add (SSL/KEY)</param>
        /// <param name="Data">Value to add, if uploading from server</param>
        /// <returns>true if successful, false otherwise</returns>
        public bool UserCertKeyAdd(String Username, ValvoVexCertKeyInfo.CertKeyDataType DataType, String Data)
        {
            // The data type goes as the decimal string of its integer value, not as the enum name.
            RequestParams rp = new RequestParams(Username, ((Int32)DataType).ToString(), Data);
            return commservice.DoTransactionRequest("usercertkeyadd", rp);
        }

        /// <summary>
        /// List all of the certs and keys listed for the specified user
        /// </summary>
        /// <param name="Username">Username to list certs and keys for</param>
        /// <returns>a populated List of ValvoVexCertKeyInfo objects if successful, NULL otherwise</returns>
        public List<ValvoVexCertKeyInfo> UserCertKeyList(String Username)
        {
            List<ValvoVexCertKeyInfo> certkeys = null;
            if (commservice.DoTransactionRequest("usercertkeylist", new RequestParams(Username)))
            {
                certkeys = new List<ValvoVexCertKeyInfo>();
                ValvoVexCertKeyInfo nextckey;
                // Only Cert elements inside UserCerts are read.
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("UserCerts/Cert"))
                {
                    nextckey = new ValvoVexCertKeyInfo(node);
                    if (nextckey.DataInitialized)
                    {
                        certkeys.Add(nextckey);
                    }
                }
            }
            return certkeys;
        }

        /// <summary>
        /// Remove, or disable, the value of the certkey in a user's account
        /// </summary>
        /// <param name="Username">Username to remove cert or key from</param>
        /// <param name="CertKeyID">ID of cert or key to remove</param>
        /// <returns>true if successful, false otherwise</returns>
        public bool UserCertKeyRemove(String Username, String CertKeyID)
        {
            return commservice.DoTransactionRequest("usercertkeyremove", new RequestParams(Username, CertKeyID));
        }

        /// <summary>
        /// Creates a new group with the provided name within the current organization.
        /// </summary>
        /// <param name="GroupName">Name for the new group.</param>
        /// <param name="Description">[optional] Description to set for the new group.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAdd(String GroupName, String Description)
        {
            return commservice.DoTransactionRequest("usergroupadd", new RequestParams(GroupName, Description));
        }

        /// <summary>
        /// Creates a new group with the provided name within the current organization.
        /// </summary>
        /// <param name="GroupName">Name for the new group.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAdd(String GroupName)
        {
            return UserGroupAdd(GroupName, string.Empty);
        }

        /// <summary>
        /// Add a group to the address book of a group that the network user is in group administrator level for.
        /// </summary>
        /// <param name="OwnerGroupName">Name of the group that contains address book to add entry to.</param>
        /// <param name="GroupName">Name of the group to add to address book.</param>
        /// <param name="AllowExpansion">Should users of this list be able to use the list as an address book list?</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAddressBookAddGroup(String OwnerGroupName, String GroupName, Boolean AllowExpansion)
        {
            List<ValvoVexUserGroupInfo> grouplist = UserGroupListAll();
            if (grouplist != null)
            {
                ValvoVexUserGroupInfo group = grouplist.Find(delegate (ValvoVexUserGroupInfo g) { return g.Name.Equals(GroupName); });
                if (group != null)
                {
                    // The group is looked up by exact name among visible groups and sent as
                    // "group:" plus its ID; AllowExpansion is sent as "1" or "0".
                    return commservice.DoTransactionRequest("usergroupaddaddrbookentry", new RequestParams(OwnerGroupName, "group:" + group.ID, AllowExpansion ? "1" : "0"));
                }
                commservice.Response.ErrorCode = CALDEZOErrors.INVALID_PARAMETER;
                commservice.Response.ErrorDescription = "Unable to locate group '" + GroupName + "' in list of accessible groups.";
            }
            return false;
        }

        /// <summary>
        /// Add a group to the address book of a group that the network user is in group administrator level for.
        /// </summary>
        /// <param name="OwnerGroupName">Name of the group that contains address book to add entry to.</param>
        /// <param name="GroupName">Name of the group to add to address book.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAddressBookAddGroup(String OwnerGroupName, String GroupName)
        {
            return UserGroupAddressBookAddGroup(OwnerGroupName, GroupName, true);
        }


        /// <summary>
        /// Add a user to the address book of a group that the network user is in group administrator level for.
        /// </summary>
        /// <param name="OwnerGroupName">Name of the group that contains address book to add entry to.</param>
        /// <param name="Username">Username of the user to add to address book.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAddressBookAddUser(String OwnerGroupName, String Username)
        {
            return commservice.DoTransactionRequest("usergroupaddaddrbookentry", new RequestParams(OwnerGroupName, "user:" + Username));
        }

        /// <summary>
        /// Remove a group from the address book of a group that the network user is in group administrator level for.
        /// </summary>
        /// <param name="OwnerGroupName">Name of the group that contains address book to remove from.</param>
        /// <param name="GroupName">Name of the group to remove from the address book.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAddressBookDeleteGroup(String OwnerGroupName, String GroupName)
        {
            List<ValvoVexUserGroupInfo> grouplist = UserGroupListAll();
            if (grouplist != null)
            {
                ValvoVexUserGroupInfo group = grouplist.Find(delegate (ValvoVexUserGroupInfo g) { return g.Name.Equals(GroupName); });
                if (group != null)
                {
                    // The bare group ID is sent with a separate "group" type, mirroring
                    // UserAddressBookDeleteGroup.
                    return commservice.DoTransactionRequest("usergroupdeleteaddrbookentry", new RequestParams(OwnerGroupName, group.ID, "group"));
                }
                commservice.Response.ErrorCode = CALDEZOErrors.INVALID_PARAMETER;
                commservice.Response.ErrorDescription = "Unable to locate group '" + GroupName + "' in list of accessible groups.";
            }
            return false;
        }

        /// <summary>
        /// Remove a user from the address book of a group that the network user is in group administrator level for.
        /// </summary>
        /// <param name="OwnerGroupName">Name of the group that contains address book to remove from.</param>
        /// <param name="Username">Username of the user to remove from the address book.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupAddressBookDeleteUser(String OwnerGroupName, String Username)
        {
            return commservice.DoTransactionRequest("usergroupdeleteaddrbookentry", new RequestParams(OwnerGroupName, Username, "user"));
        }

        /// <summary>
        /// Attempt to toggle a named group setting on the indicated group to the new desired setting.
        /// </summary>
        /// <param name="GroupName">Name of the group to toggle the setting for.</param>
        /// <param name="SettingName">Name of the setting to toggle (see possible settings by calling UserGroupGetDetails method).</param>
        /// <param name="NewValue">New value to toggle the setting to.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupChangeSetting(String GroupName, String SettingName, String NewValue)
        {
            return commservice.DoTransactionRequest("usergroupchangesetting", new RequestParams(GroupName, SettingName, NewValue));
        }

        /// <summary>
        /// Toggle a user as an admin for a group.
        /// </summary>
        /// <param name="GroupName">Name of the group to toggle user as an admin for.</param>
        /// <param name="Username">Username of the user to toggle as an admin for the group.</param>
        /// <param name="Relationship">The relationship type to toggle against this user/group pair.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupChangeMembership(String GroupName, String Username, UserGroupMemberRelationship Relationship)
        {
            // The relationship goes as its integer code, 1 or 2.
            return commservice.DoTransactionRequest("usergroupchangemembership", new RequestParams(GroupName, Username, (Int32)Relationship));
        }

        /// <summary>
        /// Deletes the named group within the current organization.  Current user must be an administrator or above.
        /// </summary>
        /// <param name="GroupName">Name of the group to delete.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupDelete(String GroupName)
        {
            return commservice.DoTransactionRequest("usergroupdelete", new RequestParams(GroupName));
        }

        /// <summary>
        /// Returns a detailed description of a ValvoVex user group.
        /// </summary>
        /// <param name="GroupName">The name of the group to view details for.</param>
        /// <returns>Group object containing access to methods and properties of the user.</returns>
        public ValvoVexUserGroupInfo UserGroupGetDetails(String GroupName)
        {
            if (commservice.DoTransactionRequest("usergroupgetdetails", new RequestParams(GroupName)))
            {
                // An uninitialized group element yields null.
                ValvoVexUserGroupInfo info = new ValvoVexUserGroupInfo(Utils.XML.getChildNode(commservice.Response.Payload, "Group"));
                if (info.DataInitialized)
                {
                    return info;
                }
            }
            return null;
        }

        /// <summary>
        /// Assigns the named user to the named group within the current organization.
        /// </summary>
        /// <param name="Username">The user to add to the group.</param>
        /// <param name="GroupName">The group to add the user to.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupJoin(String Username, String GroupName)
        {
            String theGroupID = groupNameToID(GroupName);
            if (!string.IsNullOrEmpty(theGroupID))
            {
                // Group ID first, then username; this order is the reverse of this method's own
                // parameters.
                return commservice.DoTransactionRequest("usergroupmemberadd", new RequestParams(theGroupID, Username));
            }
            return false;
        }

        /// <summary>
        /// Removes the named user to the named group within the current organization.
        /// </summary>
        /// <param name="Username">The user to remove from the group.</param>
        /// <param name="GroupName">The group to remove the user from.</param>
        /// <returns>True if successful, false otherwise.</returns>
        public bool UserGroupLeave(String Username, String GroupName)
        {
            String theGroupID = groupNameToID(GroupName);
            if (!string.IsNullOrEmpty(theGroupID))
            {
                return commservice.DoTransactionRequest("usergroupmemberdelete", new RequestParams(theGroupID, Username));
            }
            return false;
        }

        /// <summary>
        /// List the groups that a user is a member of (does not require groupadmin rights).
        /// </summary>
        /// <param name="Username">The user to list the group memberships of.</param>
        /// <returns>A List of Group objects, or null.</returns>
        public List<ValvoVexUserGroupInfo> UserGroupList(String Username)
        {
            List<ValvoVexUserGroupInfo> groups = null;
            if (commservice.DoTransactionRequest("userlistmembergroups", new RequestParams(Username)))
            {
                groups = new List<ValvoVexUserGroupInfo>();
                ValvoVexUserGroupInfo groupinfo;
                // "//Group" searches the whole response document, not just direct children, so
                // Group elements nested at any depth are included.
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("//Group"))
                {
                    groupinfo = new ValvoVexUserGroupInfo(node);
                    if (groupinfo.DataInitialized)
                    {
                        groups.Add(groupinfo);
                    }
                }
            }
            return groups;
        }

        /// <summary>
        /// Gets a list of all groups within a particular organization.
        /// </summary>
        /// <param name="OrgID">The organization to retrieve groups from.</param>
        /// <returns>A list of ValvoVexUserGroupInfo objects for all groups within the optional organization.</returns>
        public List<ValvoVexUserGroupInfo> UserGroupListAll(String OrgID)
        {
            List<ValvoVexUserGroupInfo> groups = null;
            // OrgID goes into slot 5; the parameterless overload sends "".
            RequestParams rp = new RequestParams().setArg(5, OrgID);
            if (commservice.DoTransactionRequest("usergrouplist", rp))
            {
                groups = new List<ValvoVexUserGroupInfo>();
                ValvoVexUserGroupInfo groupinfo;
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("Group"))
                {
                    groupinfo = new ValvoVexUserGroupInfo(node);
                    if (groupinfo.DataInitialized)
                    {
                        groups.Add(groupinfo);
                    }
                }
            }
            return groups;
        }

        /// <summary>
        /// Gets a list of all groups within the current organization.
        /// </summary>
        /// <returns>A list of ValvoVexUserGroupInfo objects for all groups within the optional organization.</returns>
        public List<ValvoVexUserGroupInfo> UserGroupListAll()
        {
            return UserGroupListAll(string.Empty);
        }

        /// <summary>
        /// Lists all the groups the specified user does not belong to yet, that the network user
        /// has rights to add the specified user to.
        /// </summary>
        /// <param name="Username">The user to make the evaluation for.</param>
        /// <returns>A List of Group objects, or null.</returns>
        public List<ValvoVexUserGroupInfo> UserGroupListNot(String Username)
        {
            List<ValvoVexUserGroupInfo> groups = null;
            if (commservice.DoTransactionRequest("userlistnotmembergroups", new RequestParams(Username)))
            {
                groups = new List<ValvoVexUserGroupInfo>();
                ValvoVexUserGroupInfo groupinfo;
                foreach (XmlElement node in commservice.Response.Payload.SelectNodes("Group"))
                {
                    groupinfo = new ValvoVexUserGroupInfo(node);
                    if (groupinfo.DataInitialized)
                    {
                        groups.Add(groupinfo);
                    }
                }
            }
            return groups;
        }

        /// <summary>
        /// Lists the user members of a particular group.
        /// </summary>
        /// <param name="GroupName">The name of the group to retrieve members of.</param>
        /// <returns>A list of ValvoVexUserInfo objects for all the users who are members of the group.</returns>
        public List<ValvoVexUserInfo> UserGroupListMembers(String GroupName)
        {
            List<ValvoVexUserInfo> users = null;
            // An unknown group returns null without a member-list request.
            String theGroupID = groupNameToID(GroupName);
            if (!string.IsNullOrEmpty(theGroupID))
            {
                if (commservice.DoTransactionRequest("usergroupmemberlist", new RequestParams(theGroupID)))
                {
                    users = new List<ValvoVexUserInfo>();
                    ValvoVexUserInfo userinfo;
                    // GroupMember elements are parsed as user info.
                    foreach (XmlElement ue in commservice.Response.Payload.SelectNodes("GroupMember"))
                    {
                        userinfo = new ValvoVexUserInfo(ue);
                        if (userinfo.DataInitialized)
                        {
                            users.Add(userinfo);
                        }
                    }
                }
            }
            return users;
        }

        /// <summary>
        /// Lists the user members of a particular group.
        /// </summary>
        /// <param name="GroupName">The name of the group to retrieve members of.</param>
        /// <returns>A list of ValvoVexUserInfo objects for all the users who are members of the group.</returns>
        public List<ValvoVexUserInfo> UserGroupMemberList(String GroupName)
        {
            // Alias that forwards unchanged to UserGroupListMembers.
            return UserGroupListMembers(GroupName);
        }

        /// <summary>
        /// Run a report on the remote system, save it, and then download it to the local path indicated.
        /// </summary>
        /// <param name="ReportName">The name of the report to run (see reports list for values).</param>
        /// <param name="LocalPath">The local path to store the report file to.</param>
        /// <returns>True if the operation succeeds, false otherwise.</returns>
        public bool ReportRun(String ReportName, String LocalPath)
        {
            if (commservice.DoTransactionRequest("reportrun", new RequestParams(ReportName)))
            {
                // The report content comes from the response of the request just made, so nothing
                // may issue another request between the two calls.
                return ReportWriteContentsToPath(LocalPath);
            }
            return false;
        }

        /// <summary>
        /// Run a report on the remote system, save it, and then download it to the local path indicated.
        /// </summary>
        /// <param name="Fields">The fields to select for output in the report (comma-separated list or wildcard).</param>
        /// <param name="Tables">The tables to include in the report's query (comma-separated list).</param>
        /// <param name="Criteria">Criteria to restrict which records to output (WHERE clause).</param>
        /// <param name="Groupings">How to group records (GROUP BY clause).</param>
        /// <param name="Order">Ordering of output (ORDER BY clause).</param>
        /// <param name="Limit">Limit on number of records to return (useful for problem debugging, eg. "", "10", "100", "10,50", etc).</param>
        /// <param name="OutputFormat">The output format to save the report as (HTML, CSV, XML).</param>
        /// <param name="LocalPath">The local path to store the report file to.</param>
        /// <returns>True if the operation succeeds, false otherwise.</returns>
        public bool ReportRunCustom(String Fields, String Tables, String Criteria, String Groupings, String Order, String Limit, ReportOutputFormat OutputFormat, String LocalPath)
        {
            RequestParams rp = new RequestParams()
                .setArg(Fields)
                .setArg(Tables)
                .setArg(Criteria)
                .setArg(Groupings)
                .setArg(Order)
                .setArg(Limit)
                .setArg(OutputFormat);
            if (commservice.DoTransactionRequest("reportruncustom", rp))
            {
                return ReportWriteContentsToPath(LocalPath);
            }
            return false;
        }

        /// <summary>
        /// Write the cdata node of the last response payload content out to a local file.
        /// </summary>
        /// <param name="LocalPath">The local path to write the contents to.</param>
        /// <returns>True if the file could be written out ok, false otherwise.</returns>
        private Boolean ReportWriteContentsToPath(String LocalPath)
        {
            // Only a payload whose first node is CDATA is written out; any other reply makes the
            // report call return false even though the server request succeeded.
            if (commservice.Response.Payload.FirstChild.NodeType == XmlNodeType.CDATA)
            {
                string cdatacontents = commservice.Response.Payload.FirstChild.InnerText;
                // Empty report content returns false, and no local file is created or truncated.
                if (cdatacontents != "")
                {
                    try
                    {
                        FileInfo theFile = new FileInfo(LocalPath);
                        // FileInfo.Create replaces any existing file at LocalPath. The text is
                        // written with StreamWriter's default UTF-8 encoding.
                        StreamWriter w = new StreamWriter(theFile.Create());
                        w.Write(cdatacontents);
                        w.Close();
                        return true;
                    }
                    catch (Exception e)
                    {
                        // Write failures are stored on the shared response, so StatusCode shows
                        // them even though the server request itself succeeded.
                        commservice.Response.ErrorCode = CALDEZOErrors.INTERNAL;
                        commservice.Response.ErrorDescription = "Error writing report contents to file '" + LocalPath + "': " + e.Message;
                    }
                }
            }
            return false;
        }
        #endregion

        #region public properties

        /// <summary>The host or domain at the given port to connect to, as in http://example.com.</summary>
        public string Host
        {
            // Connection settings are read and written straight through on the communication
            // service; this client keeps no copy.
            get { return commservice.Host; }
            set { commservice.Host = value; }
        }

        /// <summary>The port number to connect on, as in 80.</summary>
        public Int32 Port
        {
            get { return commservice.Port; }
            set { commservice.Port = value; }
        }

        /// <summary>The custom script path to get to the api.p on the host, as in script.php/api.p.</summary>
        public string ScriptPath
        {
            get { return commservice.ScriptPath; }
            set { commservice.ScriptPath = value; }
        }

        /// <summary>Toggles using HTTPS/SSL protocol for the connection, so that all traffic is encrypted.</summary>
        public bool Secure
        {
            get { return commservice.Secure; }
            set { commservice.Secure = value; }
        }

        /// <summary>Toggles whether to ignore ssl certificate errors when using Secure connections. Works around use of self-signed certs.</summary>
        public bool IgnoreCertProbs
        {
            get { return commservice.IgnoreCertProbs; }
            set { commservice.IgnoreCertProbs = value; }
        }

        /// <summary>Host name of a proxy server to connect via.</summary>
        public string ProxyHost
        {
            get { return commservice.ProxyHost; }
            set { commservice.ProxyHost = value; }
        }

        /// <summary>The port a proxy server is listening on, as in 80.</summary>
        public Int32 ProxyPort
        {
            get { return commservice.ProxyPort; }
            set { commservice.ProxyPort = value; }
        }

        /// <summary>Authentication username for a proxy server.</summary>
        public string ProxyUsername
        {
            get { return commservice.ProxyUsername; }
            set { commservice.ProxyUsername = value; }
        }

        /// <summary>Authentication password for a proxy server.</summary>
        public string ProxyPassword
        {
            get { return commservice.ProxyPassword; }
            set { commservice.ProxyPassword = value; }
        }
        #endregion

        /// <summary>Authenticated ValvoVex user username, as logged in.</summary>
        public string Username { get { return commservice.Username; } }

        /// <summary>Real name of authenticated ValvoVex user as provided by server, revertes to empty string if unavailable.</summary>
        public string UserRealName { get { return m_RealName; } }

        /// <summary>OrgID for authenticated ValvoVex user as provided by server, reverts to empty string if unavailable.</summary>
        public string OrgID { get { return m_OrgID; } }

        /// <summary>Organization name of authenticated ValvoVex user as provided by server, reverts to empty string if unavailable.</summary>
        public string OrgName { get { return m_OrgName; } }

        /// <summary>Root folder path for authenticated ValvoVex user as provided by server, revertes to empty string if unavailable.</summary>
        public string HomeFolderPath { get { return m_HomeFolderPath; } }

        /// <summary>Root folder ID for authenticated ValvoVex user as provided by server, revertes to empty string if unavailable.</summary>
        public string HomeFolderID { get { return m_HomeFolderID; } }

        /// <summary>Welcome message for authenticated ValvoVex user, as provided by server. May be empty or null.</summary>
        public string WelcomeMessage { get { return m_WelcomeMsg; } }

        /// <summary>Last err/status code.</summary>
        public Int32 StatusCode { get { return commservice.Response.ErrorCode; } }

        /// <summary>Last err/status description (client).</summary>
        public string StatusDescription { get { return commservice.Response.ErrorDescription; } }

        /// <summary>
        /// Count reported by the last UserList or UserListAdvanced call: -1 before any call or if
        /// unparsable, 0 after a failed call.
        /// </summary>
        public Int32 UserListCount { get { return m_UserListCount; } }

        /// <summary>Session ID for the active, authenticated, ValvoVex user session.</summary>
        public String SessionID { get { return commservice.SessionID; } }

        /// <summary>Current user's CSRF token for the active, authenticated, ValvoVex user session. Used against cross-site request forgery, XSRF.</summary>
        public String CsrfToken { get { return m_CsrfToken; } }

        public event EventHandler<BytesTransferredEventArgs> FileUploadBytesTransferredEvent;

        public event EventHandler<BytesTransferredEventArgs> FileDownloadBytesTransferredEvent;

        /// <summary>
        /// Performs the filepathtoid transaction request given a ValvoVex path.
        /// </summary>
        /// <param name="ValvoVexPath">Path and name of the file to get the ID for.</param>
        /// <returns>The file ID of the given path.</returns>
        private String filePathToID(String ValvoVexPath)
        {
            // An ID is taken only when the reply's first child is a text node; a successful
            // request with an empty or element payload yields "". Callers treat "" as "not found".
            if (commservice.DoTransactionRequest("filepathtoid", new RequestParams(ValvoVexPath))
                && commservice.Response.Payload.HasChildNodes
                && commservice.Response.Payload.FirstChild.NodeType == XmlNodeType.Text)
            {
                return commservice.Response.Payload.FirstChild.InnerText;
            }
            return string.Empty;
        }

        /// <summary>
        /// Performs the folderpathtoid transaction request given a ValvoVex path.
        /// </summary>
        /// <param name="ValvoVexFolder">Path and name of the folder to get the ID for.</param>
        /// <returns>The folder ID of the given path.</returns>
        private String folderPathToID(String ValvoVexFolder)
        {
            // Same rule as filePathToID: only a leading text node counts as an ID.
            if (commservice.DoTransactionRequest("folderpathtoid", new RequestParams(ValvoVexFolder))
                && commservice.Response.Payload.HasChildNodes
                && commservice.Response.Payload.FirstChild.NodeType == XmlNodeType.Text)
            {
                return commservice.Response.Payload.FirstChild.InnerText;
            }
            return string.Empty;
        }

        /// <summary>
        /// Performs a usergroupnametoid transaction request given a group name value.  This wraps up
        /// the process needed to adhere to the security model of this command and return an ID value
        /// but only to admin-level users.
        /// </summary>
        /// <param name="GroupName">Group name to resolve to a group ID.</param>
        /// <returns>The group ID associated to the given group name.</returns>
        private String groupNameToID(String GroupName)
        {
            // Same rule as filePathToID. Callers treat "" as a failed lookup and usually stop
            // without sending their own request.
            if (commservice.DoTransactionRequest("usergroupnametoid", new RequestParams(GroupName))
                && commservice.Response.Payload.HasChildNodes
                && commservice.Response.Payload.FirstChild.NodeType == XmlNodeType.Text)
            {
                return commservice.Response.Payload.FirstChild.InnerText;
            }
            return string.Empty;
        }
    }
}

/*
 * Wraps one session-less SIL globals object so a batch import can use its engine, database
 * wrapper, logger, crypto and utility objects. The constructor initializes the globals without any
 * web request and acts as automation in org 0; ActInOrg switches that org. AddFile opens a local
 * file and starts an upload record in the target folder. It then streams the file through the
 * crypto encrypt-to-file calls in 4096-byte chunks, closes the upload, optionally sets the upload
 * stamp, and returns the new file id. Dispose cleans up the globals' variables.
 */
using System;
using System.Web;
using System.Web.SessionState;
using Priveren.Common.Util;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace Priveren.DMZ.Import
{
    public class DMZLogic : IDisposable
    {
        /// <summary>
        /// Set once in the constructor; every property below reads from it.
        /// </summary>
        ValvoVex.DMZ.ClassLib.SILGlobals m_dmz = null;

        /// <summary>
        /// Chunk buffer shared by all AddFile calls on this instance; its size matches the read
        /// count in the copy loop.
        /// </summary>
        byte[] m_buffer = new byte[4096];

        public ValvoVex.DMZ.ClassLib.SILEngine API { get { return m_dmz.objEngine; } }
        public ValvoVex.DMZ.ClassLib.SILDBWrap DB { get { return m_dmz.objWrap; } }
        public ValvoVex.DMZ.ClassLib.SILDebug Logger { get { return m_dmz.objDebug; } }
        public siLockCRYPTLib.siLockCryptAPI Crypto { get { return m_dmz.objCrypt; } }
        public ValvoVex.DMZ.ClassLib.SILUtility Util { get { return m_dmz.objUtility; } }

        public DMZLogic()
        {
            m_dmz = new ValvoVex.DMZ.ClassLib.SILGlobals();
            // Null request, response and session are passed by ref because this code runs outside
            // an HTTP request.
            HttpResponse response = null;
            HttpRequest request = null;
            HttpSessionState session = null;

            m_dmz.InitGlobals(ref request, ref response, ref session);
            m_dmz.InitVariables(false);

            // Throws when the database is not connected, so callers never receive an instance
            // without a database.
            if (!m_dmz.DBConnected())
            {
                throw new SimpleException("Unable to fully initialize Transfer libraries");
            }

        	m_dmz.objUser.ActAsAutomation(0);
        }

        public void ActInOrg(int orgid)
        {
            m_dmz.objUser.ActAsAutomation(orgid);
        }

        public SILFolder CreateFolderObj()
        {
            return new SILFolder();
        }

        public bool UserMessaging
        {
            // The getter reads the user's InstMessaging, but the setter writes the org's Messaging
            // flag, so a value set here need not read back the same.
            get { return m_dmz.objUser.InstMessaging == 1; }
            set { m_dmz.objUser.Org.Messaging = value ? 1 : 0; }
        }

        #region IDisposable Members

        public void Dispose()
        {
            m_dmz.CleanupVariables();
        }

        #endregion

        #region DMZ Encryption helpers

        public string DMZStyleXMLEncode( string value )
        {
            return SILUtility.XHTMLClean( value, false );
        }

        public string DMZStyleXMLEncode2( string value )
        {
            return SILUtility.XHTMLClean( value, true );
        }

        public string EscapeDatabaseValue(string value)
        {
            // Null is returned as is and never reaches the wrapper.
            if (value == null) { return value; }
            return m_dmz.objWrap.EscapeValue(value);
        }

        #endregion
        #region File Stuff

        public string AddFile( string hostid, int folderid, string path, DateTime? fdate )
        {
            // Only wraps the path; the FileInfo overload does the work.
            return AddFile( hostid, folderid, new System.IO.FileInfo( path ), fdate );
        }

        public string AddFile( string hostid, int folderid, System.IO.FileInfo finfo, DateTime? fdate )
        {
            Logger.Log( ValvoVex.DMZ.Core.LogLev.ENGINE_STATE, "TRACE: 1" );
            using ( System.IO.Stream fstream = finfo.OpenRead() )
            {
                string strDataFilepath = string.Empty, rfolderpath = string.Empty;
                string url = string.Empty, display = string.Empty;
                DataFilePath dfp = null;

                // These are ref arguments to FileStartOfUpload, which may overwrite them.
                string rorgid = "0", ruserid = "31";
                string rfid = string.Empty, rfilename = finfo.Name;
                long rfilesize = finfo.Length;
                SILFolder parent = CreateFolderObj();
                // Loads the target folder into parent, which the start-of-upload call takes by
                // ref.
                parent.RepopGivenFolder( m_dmz.objWrap, folderid, -1 );
                Logger.Log( ValvoVex.DMZ.Core.LogLev.ENGINE_STATE, "TRACE: 2");

                if ( API.fileUploadDownloadEngine.FileStartOfUpload( folderid, ref strDataFilepath, ref rfolderpath,
                    ref rorgid, ref ruserid, ref rfolderpath, rfilesize, ref rfilename,
                    ref url, ref rfid, ref display, ref dfp, ref parent ) != SILGlobals.SILERR_SUCCESS )
                {
                    Logger.Log( ValvoVex.DMZ.Core.LogLev.ENGINE_STATE, "TRACE: 3" );
                    throw new SimpleException("Unable to add file '{0}', encountered an error: {1}", rfilename, API.ErrorDescription);
                }
                Logger.Log( ValvoVex.DMZ.Core.LogLev.ENGINE_STATE, "TRACE: 4");

                // Status 0 means success here; display from the start-of-upload call is the second
                // argument. The loop stops at end of stream or the first nonzero status. A
                // 10,000-byte file reads 4096, 4096 and 1808 bytes, then 0, giving a total of
                // 10,000.
                int status = Crypto.EncryptToFileStart(hostid, display);
                int read = 0;
                long total = 0;

                while (status == 0)
                {
                    read = fstream.Read(m_buffer, 0, 4096);
                    if (read == 0)
                        break;

                    status = Crypto.EncryptToFileContinueArray(m_buffer, read);
                    // A long total holds sizes of files over about 2 GB.
                    total += read;
                }

                if (status == 0)
                {
                    // Finish runs only when every chunk was accepted.
                    status = Crypto.EncryptToFileFinish();
                }
                else
                {
                    // On a failed chunk the new file record is deleted and rfid becomes "0".
                    // Status stays nonzero, so control reaches the final throw.
                    API.fileEngine.FileDelete(rfid, false, true);
                    rfid = "0";
                }

                if (status == 0)
                {
                    strDataFilepath = string.Empty;
                    // The byte count from the loop is reported as the file size.
                    if (API.fileUploadDownloadEngine.FileEndUploadGood(rfid, folderid, total, "",
                        strDataFilepath, rfilename, "", false, 0.0, "", "", "", "", false, false)
                        != SILGlobals.SILERR_SUCCESS)
                    {
                        throw new SimpleException("Unable to import file '{0}', encountered an error: {1}", rfilename, API.ErrorDescription);
                    }

                    if ( fdate.HasValue && fdate.HasValue )
                    {
                        // fdate is non-null here, so the DateTime.Now fallback is not used.
                        string q = string.Format( "UPDATE files SET UploadStamp = '{0}' WHERE ID = '{1}'", fdate ?? DateTime.Now, EscapeDatabaseValue( rfid ) );
                        if ( !m_dmz.objWrap.DoUpdateQuery( q, null ) )
                            throw new SimpleException( "Unable to set stamp for file '{0}', error: {1}", rfilename, API.ErrorDescription );
                    }

                    return rfid;
                }

                // Reached when a chunk or the finish call failed, so the crypto error string is
                // reported instead of the engine's.
                throw new SimpleException( "Unable to import file '{0}', encountered an error: {1}", rfilename, Crypto.ErrorString );
            }
        }

        #endregion
    }
}

/*
 * Opens an ODBC connection using a connection string stored encrypted in a registry value under
 * HKEY_LOCAL_MACHINE. The string is decrypted with the scheme that matches the installed WS_FTP
 * version and rewritten to name the 64-bit PostgreSQL Unicode driver. The opened connection
 * becomes the base class's m_wsconn for all IpsConnection helpers.
 */
using Priveren.Common.Util;
using Priveren.WSFTP.Export.WrapperAPI;
using Microsoft.Win32;
using System;
using System.Data.Odbc;

namespace Priveren.Common.Database
{
    public class WSFTPConnection : IpsConnection
    {
        public override void Connect()
        {
            String encryptedConnStr = "";
            using (RegistryKey paramkey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\WOW6432Node\Priveren\Common\iFtpSvc\Server Access Method"))
            {
                encryptedConnStr = (String)paramkey.GetValue("ParamValue_1");
            }
            if (!String.IsNullOrEmpty(encryptedConnStr))
            {
                string decryptedConnStr = "";
                // Version 7 and later decrypt with CRYPTO_DBCONN, and version 6 with the default
                // type. Below 6 the string stays empty and the decrypt-failure exception is
                // thrown.
                if (WSFTPVersionAssistant.IsAtLeastVer70)
                {
                    decryptedConnStr = CryptoUtils.DecryptString(encryptedConnStr, CryptoType.CRYPTO_DBCONN);
                }
                else if (WSFTPVersionAssistant.IsAtLeastVer60)
                {
                    decryptedConnStr = CryptoUtils.DecryptString(encryptedConnStr);
                }
                if (!String.IsNullOrEmpty(decryptedConnStr))
                {
                    // Rewrites the driver name in the connection string so the 64-bit ODBC driver
                    // is used.
                    decryptedConnStr = decryptedConnStr.Replace("PostgreSQL Unicode", "PostgreSQL Unicode(x64)");
                    m_wsconn = new OdbcConnection(decryptedConnStr);
                    m_wsconn.Open();
                }
                else
                {
                    throw new SimpleException("Failed to decrypt WS_FTP database connection string.");
                }
            }
            else
            {
                // A missing or empty registry value ends here.
                throw new SimpleException("Failed to read WS_FTP database connection string.");
            }
        }
    }
}

using System;
using System.Security.Cryptography.X509Certificates;
using Windows.Services.Iis.Metabase;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace InstCert
{
    public class CManipCert
    {
        /// <summary>
        /// The store used when the parameterless constructor is called.
        /// </summary>
        private const StoreLocation X509_DEFAULT_STORE_LOCATION = StoreLocation.LocalMachine;
        private const StoreName X509_DEFAULT_STORE_NAME = StoreName.My;

        private const OpenFlags X509_OPEN_FLAGS = OpenFlags.MaxAllowed | OpenFlags.OpenExistingOnly;
        private const X509KeyStorageFlags X509_KEY_STORAGE_FLAGS = X509KeyStorageFlags.PersistKeySet | X509KeyStorageFlags.Exportable;
        /// <summary>
        /// Metabase property ids for the SSL certificate hash and its store name.
        /// </summary>
        private const int SSL_CERT_HASH_ID = 5506;
        private const int SSL_STORE_NAME_ID = 5511;

        private StoreLocation m_StoreLocation;
        private StoreName m_StoreName;
        private string m_ErrorString;

        // properties
        public StoreLocation StoreLocation
        {
            get { return m_StoreLocation; }
            set { m_StoreLocation = value; }
        }

        public StoreName StoreName
        {
            get { return m_StoreName; }
            set { m_StoreName = value; }
        }

        public string ErrorString
        {
            get { return m_ErrorString; }
            set { m_ErrorString = value; }
        }

        /// <summary>
        /// Defaults to the LocalMachine personal ("My") store.
        /// </summary>
        public CManipCert()
        {
            m_StoreLocation = X509_DEFAULT_STORE_LOCATION;
            m_StoreName = X509_DEFAULT_STORE_NAME;
            m_ErrorString = "";
            m_StoreLocation = X509_DEFAULT_STORE_LOCATION;
            m_StoreName = X509_DEFAULT_STORE_NAME;
        }

        public CManipCert(StoreLocation StoreLocation, StoreName StoreName)
        {
            m_StoreLocation = X509_DEFAULT_STORE_LOCATION;
            m_StoreName = X509_DEFAULT_STORE_NAME;
            m_ErrorString = "";
            m_StoreLocation = StoreLocation;
            m_StoreName = StoreName;
        }

        private void ShowMsg(string MyText)
        {
            Console.WriteLine(MyText);
        }

        /// <summary>
        /// Sites are addressed under W3SVC by their numeric id.
        /// </summary>
        private string MakeMetaDataPath(string WebsiteNum)
        {
            return "/W3SVC/" + WebsiteNum;
        }

        /// <summary>
        /// A null value means no certificate hash is set for that site.
        /// </summary>
        private bool WebsiteHasCert(string WebsiteNum)
        {
            var sReturn = MakeMetaDataPath(WebsiteNum);

            return (byte[])new MSAdminBaseClass().GetMetabaseData(SSL_CERT_HASH_ID, sReturn) != null;
        }

        /// <summary>
        /// Expects byte pairs divided by one separator character and reverses their order while
        /// dropping the separators. For example "01 23 45" gives "452301". An odd leading fragment
        /// of one character is taken whole.
        /// </summary>
        private string ConvertSerial(string dunSerial)
        {
            // Convert the Serial# into iSAPI-ready Serial#:
            // View Cert.SerialNumber gives us pairs of byte, reversed byte-byte order
            // We have to show it as pairs, but correctly in WebSite...
            var sReturn = "";
            while (Strings.Len(dunSerial) > 0)
            {
                sReturn += Strings.Right(dunSerial, 2);
                // At three characters or fewer only the last pair remained, so the loop ends.
                if (Strings.Len(dunSerial) > 3)
                {
                    dunSerial = Strings.Left(dunSerial, Strings.Len(dunSerial) - 3);
                }
                else
                {
                    dunSerial = "";
                }
            }

            return sReturn;
        }

        /// <summary>
        /// Adds a PFX file to the configured store. Any failure, including a missing store because
        /// of OpenExistingOnly, is kept in ErrorString and gives false.
        /// </summary>
        public bool ImportCert(string PFXFilename, string Password = "")
        {
            var bReturn = false; // init

            // using statement will auto dispose the variable after the block
            using (X509Store store = new X509Store(m_StoreName, m_StoreLocation))
            {
                try
                {
                    store.Open(OpenFlags.MaxAllowed | OpenFlags.OpenExistingOnly);
                    // PersistKeySet keeps the private key in the store after this object is
                    // released, and Exportable lets it be exported later.
                    store.Add(new X509Certificate2(PFXFilename, Password, X509KeyStorageFlags.PersistKeySet | X509KeyStorageFlags.Exportable));
                    bReturn = true;
                }
                catch (Exception ex)
                {
                    ErrorString = ex.Message;
                }
                finally
                {
                    store.Close();
                }
            }

            return bReturn;
        }

        /// <summary>
        /// Finds the certificate by issuer and then by serial, and writes its thumbprint and the
        /// store name to the site's metabase node. Returns false with ErrorString set when no match
        /// is found or the store cannot be opened.
        /// </summary>
        public bool InstallCert(string WebsiteNum, string IssuerName, string SerialNumber)
        {
            var bReturn = false;
            var thumbprintBytes = default(byte[]);
            // This will hold the thumbprint as a Byte array, which is the form set in the metabase.
            // using statement will auto dispose the variable after the block
            using (X509Store store = new X509Store(m_StoreName, m_StoreLocation))
            {
                try
                {
                    // try access for all the certificates existing
                    store.Open(OpenFlags.MaxAllowed | OpenFlags.OpenExistingOnly);
                    X509Certificate2Collection foundCollection = default;
                    var Path = MakeMetaDataPath(WebsiteNum);
                    ShowMsg("Serial=" + SerialNumber);
                    // The metabase-style serial is turned into the form that
                    // X509Certificate2.SerialNumber reports, so the two can be compared as plain
                    // strings.
                    var ConvSerial = ConvertSerial(SerialNumber); // need to get in right format
                    ShowMsg("Converted Serial=" + ConvSerial);
                    var searchCollection = store.Certificates;
                    var ValidOnly = false;
                    // Passing false for validOnly also matches expired or untrusted certificates,
                    // so a test certificate can still be found.
                    foundCollection = searchCollection.Find(X509FindType.FindByIssuerName, IssuerName, ValidOnly);
                    if (foundCollection.Count < 1)
                    {
                        ErrorString = "No Certificate matches the Issuer: " + IssuerName;
                        return false;
                    }

                    // Now that we have our COllection, enumerate it and make sure that we find a certificate identical to the serial
                    // number that we are looking for, that way if we have a cert with the same Subject name, we wont accidently
                    // use the wrong one.
                    X509Certificate2 foundCert = null;
                    var ThumbPrint = "";
                    var bGoodCert = false;
                    var foundEnumerator = foundCollection.GetEnumerator();
                    while (foundEnumerator.MoveNext())
                    {
                        foundCert = foundEnumerator.Current;
                        ShowMsg("SerialNumber=" + foundCert.SerialNumber);
                        ShowMsg("IssuerName=" + foundCert.IssuerName.Name);
                        // The issuer alone can match several certificates, so the serial is what
                        // picks one.
                        if (foundCert.SerialNumber == ConvSerial)
                        {
                            ShowMsg("Found the Matching Certificate");

                            // Now that we have that certificate, we must extract its thumbprint, which is by far the most annoying part.
                            // This converts it to my Byte() type that will be set in the metabase
                            ThumbPrint = foundCert.Thumbprint;
                            var lenThumb = ThumbPrint.Length;
                            // Thumbprint is hex text, two characters per byte, so 40 characters
                            // give round(20 - 1) + 1 = 20 bytes.
                            thumbprintBytes = new byte[(int)(Math.Round(lenThumb / 2d - 1d) + 1)];
                            var MaxThumb = lenThumb - 2;
                            var i = 0;
                            // i steps over even offsets 0, 2, ... 38 and each pair lands at index
                            // i / 2.
                            while (i <= MaxThumb)
                            {
                                thumbprintBytes[(int)Math.Round(i / 2d)] = Convert.ToByte(ThumbPrint.Substring(i, 2), 16);
                                i += 2;
                            }

                            bGoodCert = true;
                            break;
                        }
                    }

                    if (!bGoodCert)
                    {
                        ErrorString = "No Certificate matches the Serial: " + SerialNumber;
                        return false;
                    }

                    // We well found our certificate thumbprint, so now store it in the metabase.
                    ShowMsg("Storing the Certificate in website " + WebsiteNum);
                    var msAdmin = new MSAdminBaseClass();
                    ShowMsg("Setting SSLCertHashID");
                    // Each metabase write is tried twice with a 2 second pause before and after
                    // the retry. A second failure of the hash write gives false with ErrorString
                    // set; a second failure of the store name write is only printed.
                    try
                    {
                        msAdmin.SetMetabaseData(SSL_CERT_HASH_ID, Path, thumbprintBytes);
                    }
                    catch (Exception ex)
                    {
                        ShowMsg("MSAdminBaseClass exception: " + ex.Message);
                        System.Threading.Thread.Sleep(2000);
                        ShowMsg("Retry Setting SSLCertHashID");
                        try
                        {
                            msAdmin.SetMetabaseData(SSL_CERT_HASH_ID, Path, thumbprintBytes);
                        }
                        catch (Exception ex2)
                        {
                            ShowMsg("MSAdminBaseClass 2nd exception: " + ex2.Message);
                            System.Threading.Thread.Sleep(2000);
                            ErrorString = "Unable to set the certificate hash for website " + WebsiteNum + ": " + ex2.Message;
                            return false;
                        }
                    }

                    // Also set the SSL_STORE_NAME, may not be necessary... that's questionable
                    ShowMsg("Setting SSLStoreNameID");
                    try
                    {
                        // The store name is written as the name of the StoreName held by this
                        // instance ("My" unless set otherwise); the metabase takes it as a string.
                        msAdmin.SetMetabaseData(SSL_STORE_NAME_ID, Path, m_StoreName.ToString());
                    }
                    catch (Exception ex)
                    {
                        ShowMsg("MSAdminBaseClass exception: " + ex.Message);
                        System.Threading.Thread.Sleep(2000);
                        ShowMsg("Retry Setting SSLStoreNameID");
                        try
                        {
                            msAdmin.SetMetabaseData(SSL_STORE_NAME_ID, Path, m_StoreName.ToString());
                        }
                        catch (Exception ex2)
                        {
                            ShowMsg("MSAdminBaseClass 2nd exception: " + ex2.Message);
                            System.Threading.Thread.Sleep(2000);
                        }
                    }

                    bReturn = true;
                }
                catch (Exception ex)
                {
                    ErrorString = ex.Message + " " + ex.StackTrace;
                }
                finally
                {
                    store.Close();
                }
            }

            return bReturn;
        }
    }

    internal sealed class Module1
    {
        // Parse the command line
        private static string[] objArgs;
        private static string ActionName;
        private static string WebsiteNum;
        private static string CertIssuer;
        private static string CertSerial;
        private static string RootDir;

        [STAThread]
        public static void Main()
        {
            Console.WriteLine("Begin InstCert");
            ParseCmdLine();
            var CC = new CManipCert();
            // The comparison is case-sensitive, so only "Create" imports the bundled certificate.
            // Any other action goes straight to installing.
            if (Operators.CompareString(ActionName, "Create", false) == 0)
            {
                Console.WriteLine("Importing test certificate");
                // The PFX is read relative to the current working directory.
                if (!CC.ImportCert("cert1.pfx", "<pfx-password>"))
                {
                    Console.Error.WriteLine("Error: Unable to import certificate:\r\n" + CC.ErrorString);
                    return;
                }
            }

            Console.WriteLine("Installing Certificate");
            if (!CC.InstallCert(WebsiteNum, CertIssuer, CertSerial))
            {
                Console.Error.WriteLine("Error: Unable to install certificate:\r\n" + CC.ErrorString);
                return;
            }

            Console.WriteLine("End InstCert");
        }

        /// <summary>
        /// Expects five arguments after the program path at index 0. If fewer are given, the
        /// exception is swallowed and the later fields stay null.
        /// </summary>
        public static void ParseCmdLine()
        {
            // Parse the command line:
            // InstCert.exe create website# 'cert issuer' 'cert serial' dir
            try
            {
                objArgs = Environment.GetCommandLineArgs();
                ActionName = objArgs[1];
                WebsiteNum = objArgs[2];
                CertIssuer = objArgs[3];
                CertSerial = objArgs[4];
                RootDir = objArgs[5];
                Console.WriteLine(Environment.CommandLine);
            }
            catch (Exception ex)  // Catch the error, if any...
            {
            }
        }
    }
}

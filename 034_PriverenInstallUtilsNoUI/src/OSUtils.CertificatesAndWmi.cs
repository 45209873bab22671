/*
 * Installer helpers that search Windows certificate stores, create and register a self-signed
 * machine certificate, save a remote server's TLS certificate to files, and dump a WMI class's
 * instances to a text file. Every public method passes its string inputs through
 * Helper_FixInstallShieldString first, reports progress and errors in strErrorMsg, and signals its
 * outcome mainly through a numeric return code. OSCertificateGenerateSelfSignedMachineCert calls
 * OSCertificateExists to honor its use-existing option. OSCertificateGetSSLCertFromServer relies
 * on Callback_SaveSSLAuthCert writing files named by cstrCertFilename and cstrPfxFilename relative
 * to the process working directory, which is why it switches that directory for the length of the
 * call.
 */
using System;
using System.IO;
using System.Collections;
using System.Security.Cryptography;
using System.Threading;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using Security.Cryptography;
using Security.Cryptography.X509Certificates;


namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /// <summary>
        /// Searches certificate stores for certificates whose subject or thumbprint matches, and
        /// returns 1 if at least one is found. It returns 0 if none are found and every store was
        /// read without error, and 2 if none are found after any error or when neither subject nor
        /// hash is given. An empty location or store name widens the search to every StoreLocation
        /// or StoreName enum value. strErrorMsg collects one line per failure and ends with the
        /// match count; strCertInfo holds Helper_PrintCertificateInfo output for the last match
        /// visited.
        /// </summary>
        public int OSCertificateExists(string strLocation,
            string strStore,
            long lIncludeArchived,
            string strCertSubject,
            string strCertHash,
            long lIncludeCertExtensionsInfo,
            ref string strCertInfo,
            ref string strErrorMsg)
        {
            bool bIncludeCertExtensionsInfo = false;
            // iCertCount counts matches across all searched stores; iNumErrors counts store and
            // certificate failures, and these decide between 0 and 2 when nothing matched.
            int iCertCount = 0;
            int iNumErrors = 0;
            // The empty checks below apply to the result of Helper_FixInstallShieldString, not to
            // the raw arguments.
            string strFixedLocation = Helper_FixInstallShieldString(strLocation);
            string strFixedStore = Helper_FixInstallShieldString(strStore);
            string strFixedSubject = Helper_FixInstallShieldString(strCertSubject);
            string strFixedHash = Helper_FixInstallShieldString(strCertHash);
            string strHashEntry = "";

            // With both criteria empty no certificate could ever match, because each test below is
            // skipped for an empty criterion; returning 2 here reports that as an input error
            // instead of a plain 'not found'.
            if (String.IsNullOrEmpty(strFixedSubject) && String.IsNullOrEmpty(strFixedHash))
            {
                strErrorMsg = "Cannot check if certificate exists - certificate name or hash must be specified.";
                return 2;
            }

            // Only the exact value 1 turns on extension details; any other number, including 2,
            // leaves them off.
            if (lIncludeCertExtensionsInfo == 1)
                bIncludeCertExtensionsInfo = true;

            // The outputs are reset only after the input check, so the early return above leaves
            // strCertInfo as the caller passed it.
            strCertInfo = "";
            strErrorMsg = "";

            try
            {
                // Enum.GetValues yields both StoreLocation values, CurrentUser and LocalMachine;
                // an empty location keeps both, otherwise only the one whose name equals
                // strFixedLocation ignoring case, e.g. 'localmachine' selects LocalMachine.
                StoreLocation[] arrStoreLocations = (StoreLocation[])Enum.GetValues(typeof(StoreLocation));
                foreach (StoreLocation tempLocation in arrStoreLocations)
                {
                    if ((String.IsNullOrEmpty(strFixedLocation) == true)
                        || (String.Compare(tempLocation.ToString(), strFixedLocation, true) == 0))
                    {
                        // The same name filter runs over every StoreName value, so an empty store
                        // name with an empty location opens each named store in both locations.
                        StoreName[] arrStoreNames = (StoreName[])Enum.GetValues(typeof(StoreName));
                        foreach (StoreName tempStoreName in arrStoreNames)
                        {
                            if ((String.IsNullOrEmpty(strFixedStore) == true)
                                || (String.Compare(tempStoreName.ToString(), strFixedStore, true) == 0))
                            {
                                X509Store tempStore = null;
                                try
                                {
                                    tempStore = new X509Store(tempStoreName, tempLocation);
                                    if (tempStore == null)
                                    {
                                        strErrorMsg += "Failed to create a certificate-store object (store name: '" + tempStoreName.ToString() + "', location: '" + tempLocation.ToString() + "')\r\n";
                                        iNumErrors++;
                                        continue;
                                    }
                                }
                                catch (Exception exCreateStore)
                                {
                                    // A failure here counts as an error and skips only this store;
                                    // the loop moves on to the next store name.
                                    strErrorMsg += "Failed to create a certificate-store object (store name: '" + tempStoreName.ToString() + "', location: '" + tempLocation.ToString() + "'): " + exCreateStore.ToString() + "\r\n";
                                    iNumErrors++;
                                    continue;
                                }

                                try
                                {
                                    // OpenExistingOnly makes Open throw for a store that does not
                                    // exist instead of creating it, which lands in the catch below
                                    // and counts as an error. Only the value 1 adds archived
                                    // certificates to the enumeration.
                                    if (lIncludeArchived == 1)
                                        tempStore.Open(OpenFlags.OpenExistingOnly | OpenFlags.IncludeArchived);
                                    else
                                        tempStore.Open(OpenFlags.OpenExistingOnly);

                                    foreach (X509Certificate2 tempCert in tempStore.Certificates)
                                    {
                                        try
                                        {
                                            bool bIsMatch = false;
                                            // Subject matching compares the whole distinguished
                                            // name ignoring case, e.g. 'cn=server01' matches a
                                            // subject of 'CN=server01', but a bare 'server01' does
                                            // not.
                                            if (String.IsNullOrEmpty(strFixedSubject) == false)
                                            {
                                                if (String.Compare(strFixedSubject, tempCert.Subject, true) == 0)
                                                {
                                                    bIsMatch = true;
                                                }
                                            }

                                            // The hash test is independent of the subject test, so
                                            // a certificate passing either one counts.
                                            // GetCertHashString returns the SHA-1 thumbprint as
                                            // hex, and the case-insensitive compare accepts it in
                                            // upper or lower case.
                                            if (String.IsNullOrEmpty(strFixedHash) == false)
                                            {
                                                if (String.Compare(strFixedHash, tempCert.GetCertHashString(), true) == 0)
                                                {
                                                    bIsMatch = true;
                                                }
                                            }

                                            if (bIsMatch == true)
                                            {
                                                iCertCount++;
                                                // Each match overwrites strCertInfo, so with several
                                                // matches only the last one visited is returned,
                                                // while iCertCount counts them all.
                                                strCertInfo = Helper_PrintCertificateInfo(tempLocation.ToString(), tempStoreName.ToString(), tempCert, bIncludeCertExtensionsInfo, ref strHashEntry);
                                            }
                                        }
                                        catch (Exception exGetCertInfo)
                                        {
                                            // A failure on one certificate is logged and counted,
                                            // and the loop continues with the next certificate in
                                            // the same store.
                                            strErrorMsg += "Failed to get certificate info (store: '" + tempStore.Name + "', location: '" + tempStore.Location + "'): " + exGetCertInfo.ToString() + "\r\n";
                                            iNumErrors++;
                                        }
                                    }

                                    // Close is reached only when enumeration completes; if Open or
                                    // the enumeration throws, the catch below logs the store and
                                    // counts one error.
                                    tempStore.Close();
                                }
                                catch (Exception exenumCert)
                                {
                                    strErrorMsg += "Failed to open certificate store '" + tempStore.Name + "' (location: '" + tempStore.Location + "'): " + exenumCert.ToString() + "\r\n";
                                    iNumErrors++;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Anything escaping the per-store handlers ends the whole search but still falls
                // through to the count summary below.
                strErrorMsg += "Exception occurred while searching for certificate: " + ex.ToString();
                iNumErrors++;
            }

            // Errors only change the result when nothing matched: two stores failing to open while
            // one certificate is found elsewhere gives 1, while the same failures with no match
            // give 2.
            if (iCertCount == 0)
            {
                strErrorMsg += "Found 0 certificates.";
                if (iNumErrors > 0)
                {
                    return 2;
                }
                else
                {
                    return 0;
                }
            }
            else if (iCertCount == 1)
                strErrorMsg += "Found 1 certificate.";
            else
                strErrorMsg += "Found " + iCertCount + " certificates.";

            // One or more matches both return 1; the count text appended above lets the caller
            // tell them apart.
            return 1;
        }

        /// <summary>
        /// Produces a self-signed certificate for the subject using a CNG key, then installs it in
        /// LocalMachine My and, as best effort, in the TrustedPeople store of LocalMachine and
        /// CurrentUser. It returns 0 for success or when an existing certificate is reused, and 1
        /// for invalid input. Provider or generation exceptions give 2. Failures opening a key,
        /// finding a usable key algorithm, creating a key, building the subject name and generating
        /// the certificate give 3 to 7 in that order, and 8 means the My store could not be
        /// updated. strErrorMsg receives a step-by-step log.
        /// </summary>
        public int OSCertificateGenerateSelfSignedMachineCert(long lUseExisting,
                                                              string strKeyName,
                                                              string strKeyStorageProvider,
                                                              string strSignatureAlgorithm,
                                                              string strCertSubject,
                                                              long lNumYears,
                                                              ref string strCertInfo,
                                                              ref string strErrorMsg)
        {
            const string strSoftwareProvider = "Microsoft Software Key Storage Provider";
            bool bUseExisting = false;
            string strFixedKeyName = Helper_FixInstallShieldString(strKeyName);
            string strFixedKeyStorageProvider = Helper_FixInstallShieldString(strKeyStorageProvider);
            string strFixedSignatureAlg = Helper_FixInstallShieldString(strSignatureAlgorithm);
            string strFixedSubject = Helper_FixInstallShieldString(strCertSubject);
            string strHashEntry = "";
            X509Certificate2 tempSelfSignedCert = null;
            strErrorMsg = "";

            // An empty key name becomes null, which selects an ephemeral CNG key further down
            // instead of a named machine key.
            if (String.IsNullOrEmpty(strFixedKeyName))
                strFixedKeyName = null;

            if (String.IsNullOrEmpty(strFixedSubject))
            {
                strErrorMsg = "Certificate subject is not specified.";
                return 1;
            }

            // The name must be one of eight exact, case-sensitive spellings. The same strings
            // later pick the X509CertificateSignatureAlgorithm value and, by their 'Rsa' prefix,
            // the key algorithm family.
            if ((strFixedSignatureAlg != "ECDsaSha1") && (strFixedSignatureAlg != "ECDsaSha256")
                && (strFixedSignatureAlg != "ECDsaSha384") && (strFixedSignatureAlg != "ECDsaSha512")
                && (strFixedSignatureAlg != "RsaSha1") && (strFixedSignatureAlg != "RsaSha256")
                && (strFixedSignatureAlg != "RsaSha384") && (strFixedSignatureAlg != "RsaSha512"))
            {
                strErrorMsg = "Unsupported signature algorithm. Must be one of the following (case sensitive): 'ECDsaSha1', 'ECDsaSha256', 'ECDsaSha384', 'ECDsaSha512', 'RsaSha1', 'RsaSha256', 'RsaSha384', 'RsaSha512'";
                return 1;
            }

            if (lUseExisting == 1)
                bUseExisting = true;

            // Validity is clamped into 1..100 years, e.g. 0 becomes 1 and 250 becomes 100, which
            // also keeps the later cast to int in range.
            if (lNumYears < 1)
                lNumYears = 1;
            else if (lNumYears > 100)
                lNumYears = 100;

            // A subject without a leading 'CN=' gets one, e.g. 'myhost' becomes 'CN=myhost'.
            if (strFixedSubject.StartsWith("CN=") == false)
                strFixedSubject = "CN=" + strFixedSubject;

            // These lines begin the log returned in strErrorMsg; later steps append to it rather
            // than replace it.
            strErrorMsg += "Subject: " + strFixedSubject + "\r\n";
            strErrorMsg += "Use existing cert if found: " + bUseExisting.ToString() + "\r\n";

            if (strFixedKeyName == null)
                strErrorMsg += "Key name: not specified\r\n";
            else
                strErrorMsg += "Key name: '" + strFixedKeyName + "'\r\n";

            strErrorMsg += "Key storage provider: '" + strFixedKeyStorageProvider + "'\r\n";
            strErrorMsg += "Signature algorithm: '" + strFixedSignatureAlg + "'\r\n";
            strErrorMsg += "Number of years valid: " + lNumYears + "\r\n";
            // The certificate is created for, searched in and reported from the local machine's
            // personal (My) store.
            StoreLocation strcLocation = StoreLocation.LocalMachine;
            StoreName strcStoreName = StoreName.My;

            if (bUseExisting == true)
            {
                // Searches only LocalMachine My, archived entries included, by subject with
                // extension details. A return of 1 means at least one match, so nothing is
                // generated and strCertInfo already holds the match's details. OSCertificateExists
                // resets strErrorMsg itself, so from here on it carries that search's log.
                if (OSCertificateExists(strcLocation.ToString(), strcStoreName.ToString(), 1, strFixedSubject, "", 1, ref strCertInfo, ref strErrorMsg) == 1)
                {
                    strErrorMsg += "Certificate with subject '" + strFixedSubject + "' already exists. " + strErrorMsg + "\r\n";
                    return 0;
                }
            }
    
            try
            {
                CngProvider tempCngProvider = null;
                try
                {
                    // The provider name is resolved to a CngProvider: empty means the software
                    // provider, the aliases 'SoftwareKSP' and 'SmartCardKSP' map to the built-in
                    // providers, and any other text is used as a provider name.
                    if (String.IsNullOrEmpty(strFixedKeyStorageProvider))
                    {
                        strFixedKeyStorageProvider = strSoftwareProvider;
                        tempCngProvider = new CngProvider(strFixedKeyStorageProvider);
                    }
                    else if (strFixedKeyStorageProvider == "SoftwareKSP")
                    {
                        strFixedKeyStorageProvider = "Microsoft Software Key Storage Provider";
                        tempCngProvider = CngProvider.MicrosoftSoftwareKeyStorageProvider;
                    }
                    else if (strFixedKeyStorageProvider == "SmartCardKSP")
                    {
                        strFixedKeyStorageProvider = "Microsoft Smart Card Key Storage Provider";
                        tempCngProvider = CngProvider.MicrosoftSmartCardKeyStorageProvider;
                    }
                    else
                    {
                        tempCngProvider = new CngProvider(strFixedKeyStorageProvider);
                    }

                    if (tempCngProvider == null)
                    {
                        strErrorMsg += "Failed to initialize Key Storage Provider (KSP) object from KSP name '" + strFixedKeyStorageProvider + "'.";
                        return 2;
                    }
                }
                catch (Exception exGetKSP)
                {
                    // A provider that cannot be constructed ends the call with code 2 before any
                    // key or certificate work.
                    strErrorMsg += "Exception occurred while initializing Key Storage Provider object: " + exGetKSP.ToString();
                    return 2;
                }

                CngKey tempKey = null;
                bool bKeyExists = false;
                // Without a name the key is ephemeral, so no existence check is needed and a new
                // key is created below.
                if (strFixedKeyName == null)
                {
                    strErrorMsg += "Using ephemeral key...\r\n";
                }
                else
                {
                    strErrorMsg += "Using persisted key (key storage provider: '" + strFixedKeyStorageProvider + "')...\r\n";
                    try
                    {
                        if (String.IsNullOrEmpty(strFixedKeyStorageProvider))
                        {
                            bKeyExists = CngKey.Exists(strFixedKeyName);
                        }
                        else
                        {
                            // The lookup targets machine-wide keys of the chosen provider,
                            // matching the MachineKey option used when a key is created.
                            bKeyExists = CngKey.Exists(strFixedKeyName, tempCngProvider, CngKeyOpenOptions.MachineKey);
                        }

                        if (bKeyExists)
                        {
                            strErrorMsg += "Found existing key '" + strFixedKeyName + "'.\r\n";
                        }
                        else
                        {
                            strErrorMsg += "Key '" + strFixedKeyName + "' was not found. Will create a new key.\r\n";
                        }
                    }
                    catch (Exception exKeyExists)
                    {
                        // A failed lookup is treated as a missing key, so the code goes on to
                        // create one under that name.
                        strErrorMsg += "Exception occurred while checking if the key exists: " + exKeyExists.ToString();
                        strErrorMsg += "\r\nAssuming the key does not exist.";
                        bKeyExists = false;
                    }
                }

                // open existing key
                if (bKeyExists)
                {
                    // An existing persisted key is reused as it is; the algorithm selection below
                    // runs only when a new key is made.
                    if (String.IsNullOrEmpty(strFixedKeyStorageProvider) == true)
                    {
                        tempKey = CngKey.Open(strFixedKeyName);
                    }
                    else
                    {
                        tempKey = CngKey.Open(strFixedKeyName, tempCngProvider, CngKeyOpenOptions.MachineKey);
                    }

                    if (tempKey == null)
                    {
                        strErrorMsg += "\r\nFailed to open encryption key '" + strFixedKeyName + "': unknown error.";
                        return 3;
                    }
                }
                else
                {
                    // create new key
                    strErrorMsg += "\r\nAvailable KSP signature algorithms: ";
                    CngAlgorithm availableAlg = null;
                    try
                    {
                        System.Collections.Generic.IEnumerable<CngAlgorithm> availableSupportedAlgs;

                        // GetSupportedAlgorithms lists what the provider offers; the first loop
                        // only logs the names and the second picks one.
                        availableSupportedAlgs = tempCngProvider.GetSupportedAlgorithms();

                        foreach (CngAlgorithm supportedAlg in availableSupportedAlgs)
                            strErrorMsg += "'" + supportedAlg + "', ";

                        foreach (CngAlgorithm supportedAlg in availableSupportedAlgs)
                        {
                            // An Rsa* request takes the first algorithm named 'RSA' in any case;
                            // any other request takes the first whose name starts with 'ECDSA_P'.
                            // With ECDSA_P256, ECDSA_P384 and ECDSA_P521 listed in that order,
                            // 'ECDsaSha512' still gets ECDSA_P256, so the curve follows
                            // enumeration order, not the hash size.
                            if (strFixedSignatureAlg.StartsWith("Rsa")
                                ? (String.Compare(supportedAlg.Algorithm, "RSA", true) != 0)
                                : (supportedAlg.Algorithm.StartsWith("ECDSA_P", StringComparison.OrdinalIgnoreCase) == false))
                                continue;
                            availableAlg = supportedAlg;
                            break;
                        }

                        // No suitable algorithm, or an exception while listing them, ends the call
                        // with 4 before any key exists.
                        if (availableAlg == null)
                        {
                            strErrorMsg += "\r\nCould not determine encryption algorithms supported on local machine.";
                            return 4;
                        }
                    }
                    catch (Exception exGetAlgs)
                    {
                        strErrorMsg += "\r\nException occurred while attempting to determine available algorithms: " + exGetAlgs.ToString();
                        return 4;
                    }
                    strErrorMsg += "\r\nPicked available KSP signature algorithm: '" + availableAlg + "'\r\n";

                    // With these settings the key lives in the machine key store, can be exported
                    // even in plaintext, allows every usage and never prompts with UI.
                    CngKeyCreationParameters ptempKeyCreationParams = new CngKeyCreationParameters();
                    ptempKeyCreationParams.ExportPolicy = (CngExportPolicies.AllowExport | CngExportPolicies.AllowPlaintextExport);
                    ptempKeyCreationParams.KeyCreationOptions = CngKeyCreationOptions.MachineKey;
                    ptempKeyCreationParams.Provider = tempCngProvider;
                    ptempKeyCreationParams.KeyUsage = CngKeyUsages.AllUsages;
                    ptempKeyCreationParams.UIPolicy = new CngUIPolicy(CngUIProtectionLevels.None);

                    try
                    {
                        // A null strFixedKeyName passed to CngKey.Create produces an ephemeral key
                        // that is not stored in the provider under any name.
                        if (strFixedKeyName == null)
                            strErrorMsg += "\r\nCreating ephemeral key...";
                        else
                            strErrorMsg += "\r\nCreating persisted key...";

                        if (String.IsNullOrEmpty(strFixedKeyStorageProvider))
                        {
                            tempKey = CngKey.Create(availableAlg, strFixedKeyName);
                        }
                        else
                        {
                            tempKey = CngKey.Create(availableAlg, strFixedKeyName, ptempKeyCreationParams);
                        }

                        if (tempKey == null)
                        {
                            strErrorMsg += "\r\nFailed to create encryption key for certificate: unknown error.";
                            return 5;
                        }
                    }
                    catch (Exception exCreatePK)
                    {
                        strErrorMsg += "\r\nException occurred while attempting to create encryption key: " + exCreatePK.ToString();
                        return 5;
                    }
                }

                // test key here.
                if (strFixedKeyName != null)
                {
                    // This check only adds a diagnostic line; its result does not change control
                    // flow, and a failure is logged without stopping generation.
                    try
                    {
                        bKeyExists = CngKey.Exists(strFixedKeyName, tempCngProvider, CngKeyOpenOptions.MachineKey);
                        strErrorMsg += "\r\nKey '" + strFixedKeyName + "' exists: " + bKeyExists.ToString();
                    }
                    catch
                    {
                        strErrorMsg += "\r\nError: could not determine if key '" + strFixedKeyName + "' exists.";
                    }
                }

                // The subject string is parsed as an X.500 name; malformed text throws and is
                // reported by the outer catch with code 2.
                X500DistinguishedName tempDN = new X500DistinguishedName(strFixedSubject, X500DistinguishedNameFlags.None);
                if (tempDN == null)
                {
                    strErrorMsg += "\r\nFailed to create distinguished name for certificate: unknown error.";
                    return 6;
                }

                // The subject DN is set both through the constructor and through SubjectName, and
                // the signature algorithm is mapped from the validated name, so exactly one branch
                // below applies.
                X509CertificateCreationParameters tempCertCreationParams = new X509CertificateCreationParameters(tempDN);
                tempCertCreationParams.SubjectName = tempDN;
                tempCertCreationParams.TakeOwnershipOfKey = false; // ownership remains with caller.
                if (strFixedSignatureAlg == "ECDsaSha1")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.ECDsaSha1;
                else if (strFixedSignatureAlg == "ECDsaSha256")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.ECDsaSha256;
                else if (strFixedSignatureAlg == "ECDsaSha384")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.ECDsaSha384;
                else if (strFixedSignatureAlg == "ECDsaSha512")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.ECDsaSha512;
                else if (strFixedSignatureAlg == "RsaSha1")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.RsaSha1;
                else if (strFixedSignatureAlg == "RsaSha256")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.RsaSha256;
                else if (strFixedSignatureAlg == "RsaSha384")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.RsaSha384;
                else if (strFixedSignatureAlg == "RsaSha512")
                    tempCertCreationParams.SignatureAlgorithm = X509CertificateSignatureAlgorithm.RsaSha512;

                // Validity starts at the current local time and ends the same clock time lNumYears
                // calendar years later, e.g. 5 gives a five-year window from now.
                tempCertCreationParams.StartTime = DateTime.Now;
                tempCertCreationParams.EndTime = DateTime.Now.AddYears((int)lNumYears);
                tempCertCreationParams.CertificateCreationOptions = X509CertificateCreationOptions.None;

                strErrorMsg += "\r\nGenerating self-signed certificate (Subject = '" + strFixedSubject + "')...";
                // Creates and signs the certificate with tempKey using the parameters above.
                tempSelfSignedCert = tempKey.CreateSelfSignedCertificate(tempCertCreationParams);
                if (tempSelfSignedCert == null)
                {
                    strErrorMsg += "\r\nFailed to generate self-signed certificate: unknown error.";
                    return 7;
                }
                strErrorMsg += "\r\nSuccessfully generated self-signed certificate.";

                // A second existence check after generation logs whether the named key is present
                // in the provider.
                if (strFixedKeyName != null)
                {
                    try
                    {
                        bKeyExists = CngKey.Exists(strFixedKeyName, tempCngProvider, CngKeyOpenOptions.MachineKey);
                        strErrorMsg += "\r\nKey '" + strFixedKeyName + "' exists: " + bKeyExists.ToString();
                    }
                    catch
                    {
                        strErrorMsg += "\r\nError: could not determine if key '" + strFixedKeyName + "' exists.";
                    }
                }
            }
            catch (CryptographicException cryptoExc)
            {
                // Cryptographic failures get extra detail: the Data collection, the base exception
                // and any inner exceptions are appended to the log.
                strErrorMsg += "\r\nCryptographic exception occurred while generating self-signed certificate:" + cryptoExc.ToString();
                if (cryptoExc.Data != null)
                    strErrorMsg += "\r\nexc.Data.ToString(): " + cryptoExc.Data.ToString();
                if (cryptoExc.GetBaseException() != null)
                {
                    strErrorMsg += "\r\nexc.GetBaseException().ToString(): " + cryptoExc.GetBaseException().ToString();
                    if (cryptoExc.GetBaseException().InnerException != null)
                        strErrorMsg += "\r\nexc.GetBaseException().InnerException.ToString(): " + cryptoExc.GetBaseException().InnerException.ToString();
                }
                if (cryptoExc.InnerException != null)
                    strErrorMsg += "\r\nexc.InnerException.ToString(): " + cryptoExc.InnerException.ToString();

                return 2;
            }
            catch (Exception exGenCert)
            {
                // Any other exception from provider setup through certificate generation also
                // returns 2; no certificate has been stored at this point.
                strErrorMsg += "\r\nException occurred while generating self-signed certificate: " + exGenCert.ToString();
                return 2;
            }

            // Add cert to both machine store and user-global store.
            try
            {
                // LocalMachine My is the only mandatory store: failure here returns 8, and any
                // persisted key created above stays in place.
                X509Store tempStore = new X509Store(strcStoreName, strcLocation);
                tempStore.Open(OpenFlags.ReadWrite);
                tempStore.Add(tempSelfSignedCert);
                tempStore.Close();
            }
            catch (Exception exMachineStore)
            {
                strErrorMsg += "\r\nException occurred while attempting to add the generated certificate to '" + strcStoreName + "' store: " + exMachineStore.ToString();
                return 8;
            }

            //Trusted People - Certificates
            try
            {
                // The TrustedPeople copies are best effort: a failure is logged but the call still
                // returns 0.
                X509Store tempStore = new X509Store(StoreName.TrustedPeople, StoreLocation.LocalMachine);
                tempStore.Open(OpenFlags.ReadWrite);
                tempStore.Add(tempSelfSignedCert);
                tempStore.Close();
            }
            catch (Exception exMachineStore2)
            {
                strErrorMsg += "\r\nException occurred while attempting to add the generated certificate to '" + StoreName.TrustedPeople + "' store: " + exMachineStore2.ToString();
            }

            try
            {
                // CurrentUser is the account running this code, so this copy goes only into that
                // account's TrustedPeople store.
                X509Store tempStore = new X509Store(StoreName.TrustedPeople, StoreLocation.CurrentUser);
                tempStore.Open(OpenFlags.ReadWrite);
                tempStore.Add(tempSelfSignedCert);
                tempStore.Close();
            }
            catch (Exception exMachineStore3)
            {
                strErrorMsg += "\r\nException occurred while attempting to add the generated certificate to '" + StoreName.TrustedPeople + "' store: " + exMachineStore3.ToString();
            }

            // strCertInfo describes the new certificate, including extension details, reported as
            // located in LocalMachine My.
            strCertInfo = Helper_PrintCertificateInfo(strcLocation.ToString(), strcStoreName.ToString(), tempSelfSignedCert, true, ref strHashEntry);
            strErrorMsg += "\r\nFinished generating self-signed certificate. The new certificate has been added to '" + strcStoreName.ToString() + "' store at '" + strcLocation.ToString() + "' location.";
            return 0;
        }

        /// <summary>
        /// Serves as the RemoteCertificateValidationCallback for the first two handshake attempts:
        /// it exports the server's certificate as DER (Cert) and as PFX and writes them to
        /// cstrCertFilename and cstrPfxFilename. Relative names resolve against the process working
        /// directory. Returning true accepts the certificate and lets the handshake go on. It
        /// returns false when no certificate is presented or when export or writing throws, which
        /// makes AuthenticateAsClient fail.
        /// </summary>
        private bool Callback_SaveSSLAuthCert(object oSender, X509Certificate cSSLCertificate, X509Chain cCertChain,
                                              System.Net.Security.SslPolicyErrors peSSLPolicyErrors)
        {
            if (cSSLCertificate == null)
                return false;

            try
            {
                byte[] cCertFileBytes = cSSLCertificate.Export(X509ContentType.Cert);
                byte[] cPfxFileBytes = cSSLCertificate.Export(X509ContentType.Pfx);
                File.WriteAllBytes(cstrCertFilename, cCertFileBytes);
                File.WriteAllBytes(cstrPfxFilename, cPfxFileBytes);
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Connects to strServer on lPort and tries up to three TLS handshakes so that
        /// Callback_SaveSSLAuthCert can save the server's certificate into strCertDir. It returns 0
        /// when at least one saved file is found, 1 for invalid input and 2 when the working
        /// directory cannot be changed. It returns 3 for an exception outside the handshakes, such
        /// as a failed connection, 4 when a handshake succeeded but no file exists, and 5 when
        /// every attempt failed and no file exists.
        /// </summary>
        public int OSCertificateGetSSLCertFromServer(string strServer,
                                                      long lPort,
                                                      string strCertDir,
                                                      ref string strErrorMsg)
        {
            bool bServerAuthenticated = false;
            bool bShouldRevertWorkingDirectory = false;
            int iReturnCode = 0;
            string strFixedServer = Helper_FixInstallShieldString(strServer);
            string strFixedCertDir = Helper_FixInstallShieldString(strCertDir);
            string strOriginalWorkingDir = "";

            if (String.IsNullOrEmpty(strFixedServer))
            {
                strErrorMsg = "Server name is not specified.";
                return 1;
            }

            // Ports are limited to 1..65535, so the later casts to int cannot overflow.
            if ((lPort < 1) || (lPort > 65535))
            {
                strErrorMsg = "Invalid port.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedCertDir))
            {
                strErrorMsg = "Target folder for certificate files must be specified.";
                return 1;
            }

            bShouldRevertWorkingDirectory = false;
            try
            {
                // The process working directory is switched to strCertDir because the callback
                // writes relative file names. The switch is process-wide and is undone at the end
                // only if it happened; a case-insensitive match with the current directory skips
                // it.
                strOriginalWorkingDir = System.IO.Directory.GetCurrentDirectory();
                if (String.Compare(strFixedCertDir, strOriginalWorkingDir, true) != 0)
                {
                    System.IO.Directory.SetCurrentDirectory(strFixedCertDir);
                    bShouldRevertWorkingDirectory = true;
                }
            }
            catch (Exception exSetWorkingDir)
            {
                strErrorMsg = "Failed to set current working directory. Exception occurred: " + exSetWorkingDir.ToString();
                return 2;
            }

            // Cleared only after the setup checks, whose failures set strErrorMsg outright.
            strErrorMsg = "";

            // Handshake with initial tls version
            try
            {
                bServerAuthenticated = false;
                // Adds SSL 3.0 and TLS 1.0 to 1.2 to the process-wide ServicePointManager setting,
                // keeping whatever was enabled before; nothing here restores the previous value.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol
                | System.Net.SecurityProtocolType.Ssl3
                | System.Net.SecurityProtocolType.Tls
                | System.Net.SecurityProtocolType.Tls11
                | System.Net.SecurityProtocolType.Tls12;

                // Each attempt opens a new connection, since a failed handshake leaves its
                // SslStream unusable; the using blocks dispose the stream before the client.
                using (TcpClient tcpClient = new TcpClient(strFixedServer, (int)lPort))
                {
                    using (System.Net.Security.SslStream sslStream = new System.Net.Security.SslStream(tcpClient.GetStream(),
                                                                                                        false,
                                                                                                        Callback_SaveSSLAuthCert,
                                                                                                        null))
                    {
                        try
                        {
                            strErrorMsg += "Attempting SSL authentication (default security protocol)...\r\n";
                            // The first attempt uses the framework's default protocol choice with
                            // the saving callback; an exception is logged and leads to the next
                            // attempt.
                            sslStream.AuthenticateAsClient(strFixedServer);
                            bServerAuthenticated = true;
                            strErrorMsg += "SSL authentication successful.\r\n";
                        }
                        catch (Exception exSSLAuth)
                        {
                            strErrorMsg += "SSL authentication failed: " + exSSLAuth.ToString() + "\r\n";
                        }
                    }
                    tcpClient.Close();
                }

                // Handshake with others TLS version
                if (bServerAuthenticated == false)
                {
                    using (TcpClient tcpClient = new TcpClient(strFixedServer, (int)lPort))
                    {
                        using (System.Net.Security.SslStream sslStream = new System.Net.Security.SslStream(tcpClient.GetStream(),
                                                                                                            false,
                                                                                                            Callback_SaveSSLAuthCert,
                                                                                                            null))
                        {
                            try
                            {
                                strErrorMsg += "Attempting SSL authentication with security protocol types specified...\r\n";
                                // The second attempt names TLS 1.1, TLS 1.2 and
                                // SslProtocols.Default explicitly, with no client certificates and
                                // no revocation check.
                                SslProtocols sslProtocol = SslProtocols.Tls11 | SslProtocols.Tls12 | SslProtocols.Default;
                                sslStream.AuthenticateAsClient(strFixedServer,
                                                                 new X509CertificateCollection(),
                                                                 sslProtocol,
                                                                 false);
                                bServerAuthenticated = true;
                                strErrorMsg += "SSL authentication successful.\r\n";
                            }
                            catch (Exception exSSLAuth)
                            {
                                strErrorMsg += "SSL authentication failed: " + exSSLAuth.ToString() + "\r\n";
                            }
                        }
                        tcpClient.Close();
                    }
                }

                // Handshake without validate server certificate
                if (bServerAuthenticated == false)
                {
                    // The last attempt uses a callback that accepts the certificate without saving
                    // anything, so it can only set bServerAuthenticated. If the earlier attempts
                    // never wrote files, the result is 4 even when this handshake succeeds.
                    using (TcpClient tcpClient = new TcpClient(strFixedServer, (int)lPort))
                    {
                        using (System.Net.Security.SslStream sslStream = new System.Net.Security.SslStream(tcpClient.GetStream(),
                                                                                                            false,
                                                                                                            new System.Net.Security.RemoteCertificateValidationCallback(
                                                                                                                (object s, X509Certificate c, X509Chain h, System.Net.Security.SslPolicyErrors e)
                                                                                                                => { return true; }),
                                                                                                            null))
                        {
                            try
                            {
                                strErrorMsg += "Attempting SSL authentication without processing SSL certificate...\r\n";
                                SslProtocols sslProtocol = SslProtocols.Tls11 | SslProtocols.Tls12 | SslProtocols.Default;
                                sslStream.AuthenticateAsClient(strFixedServer,
                                                                 new X509CertificateCollection(),
                                                                 sslProtocol,
                                                                 false);
                                bServerAuthenticated = true;
                                strErrorMsg += "SSL authentication successful.\r\n";
                            }
                            catch (Exception exSSLAuth)
                            {
                                strErrorMsg += "SSL authentication failed: " + exSSLAuth.ToString() + "\r\n";
                            }
                        }
                        tcpClient.Close();
                    }
                }

                // Check result cert
                string strSslCertFile = System.IO.Path.Combine(strFixedCertDir, cstrCertFilename);
                // Both paths are built from strCertDir, the folder the callback wrote into as
                // working directory. Either file alone counts as success: the callback exports
                // both before writing, so a certificate-only result comes from the PFX write
                // failing after the certificate file was written.
                string strPfxFile = System.IO.Path.Combine(strFixedCertDir, cstrPfxFilename);
                if (File.Exists(strSslCertFile)
                    && File.Exists(strPfxFile))
                {
                    strErrorMsg += "Received SSL certificate from '" + strFixedServer + "'.";
                    iReturnCode = 0;
                }
                else if (File.Exists(strSslCertFile))
                {
                    strErrorMsg += "Received SSL certificate from '" + strFixedServer + "' (saved in .crt format only).";
                    iReturnCode = 0;
                }
                else if (File.Exists(strPfxFile))
                {
                    strErrorMsg += "Received SSL certificate from '" + strFixedServer + "' (saved in .pfx format only).";
                    iReturnCode = 0;
                }
                else if (bServerAuthenticated)
                {
                    // With no file on disk, a completed handshake (4) is told apart from total
                    // failure (5).
                    strErrorMsg += "Failed to retrieve SSL certificate.";
                    iReturnCode = 4;
                }
                else
                {
                    strErrorMsg += "Failed to retrieve SSL certificate. Authentication error.";
                    iReturnCode = 5;
                }
            }
            catch (Exception exCertInit)
            {
                // Connection failures from the TcpClient constructor land here with code 3, and
                // the working directory is still restored below.
                strErrorMsg += "\r\nException occurred: " + exCertInit.ToString();
                iReturnCode = 3;
            }

            // Restoration runs on every path after the directory switch; a failure is only logged
            // and does not change the return code.
            if (bShouldRevertWorkingDirectory == true)
            {
                try
                {
                    System.IO.Directory.SetCurrentDirectory(strOriginalWorkingDir);
                }
                catch (Exception exRestoreWorkingDir)
                {
                    strErrorMsg += "\r\nFailed to change current working directory back to '" + strOriginalWorkingDir + "'. Exception: " + exRestoreWorkingDir.ToString();
                }
            }

            return iReturnCode;
        }

        /// <summary>
        /// Writes every instance of a WMI class to a text file: a header with namespace and class,
        /// then each object's path and each property's name, value and CIM type. lRepository 2
        /// queries the 64-bit provider view; any other value uses the default view. It returns 0 on
        /// success, 1 for missing or invalid input and 2 if the file cannot be created. It returns
        /// 3 if connecting or querying throws, and then the error is also written into the file.
        /// </summary>
        public int OSWriteWMIClassInfo(long lRepository,
                                       string strNamespace,
                                       string strClass,
                                       string strOutputFile,
                                       ref string strErrorMsg)
        {
            bool bShouldUse64BitOnlyWMI = false;
            string strFixedNamespace = Helper_FixInstallShieldString(strNamespace);
            string strFixedClass = Helper_FixInstallShieldString(strClass);
            string strFixedOutputFile = Helper_FixInstallShieldString(strOutputFile);
            TextWriter twOutputFile = null;

            // Check if required namespace/class parameters were specified by user.
            if (String.IsNullOrEmpty(strFixedNamespace))
            {
                strErrorMsg = "The WMI namespace is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedClass))
            {
                strErrorMsg = "The WMI class is not specified.";
                return 1;
            }

            // The class name is pasted into the WQL text, so it must be word characters only:
            // 'Win32_Service' passes, while 'Win32_Service WHERE Name=1' fails on its spaces.
            if (!Regex.IsMatch(strFixedClass, @"^\w+$"))
            {
                strErrorMsg = "The WMI class name is not valid.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedOutputFile))
            {
                strErrorMsg = "The output file is not specified.";
                return 1;
            }

            // Set flags determining which WMI repository to use (32bit or 64bit view).
            if (lRepository == 1)           // 32-bit WMI repository
            {
                bShouldUse64BitOnlyWMI = false;
            }
            else if (lRepository == 2)      // 64-bit WMI repository
            {
                bShouldUse64BitOnlyWMI = true;
            }
            else                            // default: use 32-bit WMI repository
            {
                bShouldUse64BitOnlyWMI = false;
            }

            // Create output file and print header using specified WMI namespace
            // and class.
            try
            {
                // StreamWriter replaces any existing file at this path; the success path and the
                // query failure path both close it.
                twOutputFile = new StreamWriter(strFixedOutputFile);
            }
            catch (Exception exOpenOutput)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + exOpenOutput.ToString();
                return 2;
            }

            twOutputFile.WriteLine("WMI class info.");
            twOutputFile.WriteLine("Namespace: '" + strFixedNamespace + "'");
            twOutputFile.WriteLine("Class: '" + strFixedClass + "'");
            twOutputFile.WriteLine("------------------------------------------\r\n");

            try
            {
                // Get all instances of the specified class.
                System.Management.ConnectionOptions options = new System.Management.ConnectionOptions();
                // Sixty-second timeout for WMI operations made through this scope.
                options.Timeout = new TimeSpan(0, 0, 60);
                System.Management.ObjectQuery tempQuery = null;
                System.Management.ManagementObjectCollection tempCollection = null;

                // Check if we shoud use 64-bit view (64-bit-only repository).
                if (bShouldUse64BitOnlyWMI)
                {
                    // __ProviderArchitecture 64 with __RequiredArchitecture true asks WMI for the
                    // 64-bit provider view and makes that choice mandatory rather than a
                    // preference.
                    System.Management.ManagementNamedValueCollection mnvc = new System.Management.ManagementNamedValueCollection();
                    mnvc.Add("__ProviderArchitecture", 64);
                    mnvc.Add("__RequiredArchitecture", true);
                    options.Context = mnvc;
                }

                // strFixedNamespace is used directly as the scope path, e.g. root\cimv2 for the
                // local machine.
                System.Management.ManagementScope tempScope = new System.Management.ManagementScope(strFixedNamespace, options);
                tempQuery = new System.Management.ObjectQuery("SELECT * FROM " + strFixedClass);
                System.Management.ManagementObjectSearcher searcher = new System.Management.ManagementObjectSearcher(tempScope, tempQuery);
                tempCollection = searcher.Get();
                // The collection's Count decides between the empty message and the per-object
                // listing, and it is also printed in the listing header.
                if (tempCollection.Count == 0)
                {
                    // No instances of the specified class were found.
                    twOutputFile.WriteLine("No objects found.");
                }
                else
                {
                    // Found objects.  Write all instances of the class to output file.
                    twOutputFile.WriteLine("Objects (count: " + tempCollection.Count + "):");
                    foreach (System.Management.ManagementObject currObject in tempCollection)
                    {
                        // Write object path.
                        twOutputFile.WriteLine("Object path: '" + currObject.Path.ToString() + "'");

                        // Write all properties of object.
                        System.Management.PropertyDataCollection tempProperties = currObject.Properties;
                        if (tempProperties.Count == 0)
                            twOutputFile.WriteLine("No properties found.");
                        else
                        {
                            twOutputFile.WriteLine("Properties (count: " + tempProperties.Count + "):");
                            foreach (System.Management.PropertyData tempProperty in tempProperties)
                            {
                                string strPropertyValue = "";
                                // Values are formatted by type: null prints as 'null', and a
                                // string array as numbered items, e.g. {a, b} becomes
                                // (1)'a'|(2)'b'|. An empty array prints nothing after the '='.
                                // Anything else prints as its ToString text in quotes.
                                if (tempProperty.Value == null)
                                    strPropertyValue = "null";
                                else if (String.Compare(tempProperty.Value.ToString(), "System.String[]", true) == 0)
                                {
                                    // Array of strings.
                                    string[] arrStrings = (string[])(tempProperty.Value);
                                    int iIndex = 1;
                                    foreach (string currString in arrStrings)
                                    {
                                        strPropertyValue = strPropertyValue + "(" + iIndex + ")'" + currString + "'|";
                                        iIndex++;
                                    }
                                }
                                else
                                    strPropertyValue = "'" + tempProperty.Value.ToString() + "'";

                                // Each property line is tab-indented and ends with the CIM type
                                // name from PropertyData.Type.
                                twOutputFile.WriteLine("\t'" + tempProperty.Name + "'=" + strPropertyValue + " (type: '" + tempProperty.Type.ToString() + "')");
                            }
                        }
                    }
                    twOutputFile.WriteLine("");
                }
            }
            catch (Exception exCollect)
            {
                // On failure the exception text is both returned and appended after whatever
                // output was already written, and the file is closed before returning 3.
                strErrorMsg = "Exception occurred: " + exCollect.ToString();
                twOutputFile.WriteLine(strErrorMsg);
                twOutputFile.Close();
                return 3;
            }

            twOutputFile.Close();
            // On success strErrorMsg holds a confirmation with the output path rather than an
            // empty string.
            strErrorMsg = "WMI class info successfully written to '" + strFixedOutputFile + "'.";

            return 0;
        }
    }

}

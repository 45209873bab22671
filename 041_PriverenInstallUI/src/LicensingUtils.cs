/*
 * Requests licenses from remote licensing services during installation. One path asks for a plugin
 * evaluation license for an existing serial number; the other reads registration details from a
 * text file and asks for a new evaluation serial number and an optional UAP. Both public methods
 * first pass each string argument through the NUL-trimming helper. They then validate their inputs
 * and stop at the first problem, returning a numeric code and writing a message to the ref error
 * string. The plugin path sends a PluginRequest through an EvalPlugin object and turns the
 * server's error code into text with the lookup helper. The serial path parses key=value lines
 * into the registration struct, checks the required fields, and builds a request whose session
 * value comes from the SHA-1 helper. It then calls a WCF client over HTTPS.
 */
using Priveren.InstallUI.com.whatsupgold.licensing;
using Priveren.InstallUI.LicenseService;
using System;
using System.IO;
using System.Security.Cryptography;
using System.ServiceModel;
using System.Text;

namespace Priveren.InstallUI 
{
    /// <summary>
    /// Has no fields, only constants. Helper_GenerateHash is static, but the two public request
    /// methods are instance methods, so callers need an instance to use them.
    /// </summary>
    public class LicensingUtils
    {
        #region Constants

        /// <summary>
        /// Used with BasicHttpBinding in Transport security mode, so this address must be HTTPS.
        /// Only the evaluation serial number request uses it; the plugin request never references
        /// this constant.
        /// </summary>
        const string LICENSE_SERVICE_URL = "https://licensing.vendor.example/NMProductEvalService/LicenseRequest.svc";

        //SNs are still handled in the UI as 15 digit numbers
        const int SERIAL_NUMBER_LENGTH = 15;
        /// <summary>
        /// Length of the UAP suffix that may follow a serial number; it is used only to form the
        /// combined length below.
        /// </summary>
        const int UAP_LENGTH = 8;
        /// <summary>
        /// 15 + 8 = 23. An input of exactly 23 characters is taken as serial plus UAP and cut back
        /// to its first 15 characters; any length other than 15 or 23 is rejected with code 1.
        /// </summary>
        const int SERIAL_PLUS_UAP_LENGTH = SERIAL_NUMBER_LENGTH + UAP_LENGTH;

        //Request plugin license error codes
        const int PLUGIN_LIC_RESPONSE_ERROR_GENERIC_LICENSE_ERROR = 1000;
        /// <summary>
        /// These are the values the plugin service returns in PluginResponse.ErrorCode. The plugin
        /// request method passes them back unchanged as its own return value, and the message
        /// lookup maps each one to text.
        /// </summary>
        const int PLUGIN_LIC_RESPONSE_ERROR_GENERIC_SERVICE_ERROR = 2000;
        /// <summary>
        /// When the server reports this code, the plugin request method appends every value it sent
        /// to the error text, so the message shows what the server received.
        /// </summary>
        const int PLUGIN_LIC_RESPONSE_ERROR_MISSING_INPUT = 2001;
        const int PLUGIN_LIC_RESPONSE_ERROR_PRODUCT_NOT_FOUND = 2002;
        const int PLUGIN_LIC_RESPONSE_ERROR_PRODUCT_RELEASE_NOT_FOUND = 2003;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_NOT_ELIGIBLE = 3001;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_NOT_FOUND = 3002;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_DISABLED = 3003;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_NOT_WUG = 3004;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_OLD_VERSION = 3005;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_IS_EVAL = 3006;
        const int PLUGIN_LIC_RESPONSE_ERROR_LICENSE_RELEASE_NOT_FOUND = 3007;
        const int PLUGIN_LIC_RESPONSE_ERROR_BUILD_COMPATIBILITY = 3008;
        
        //Registration data input keys
        const string EVAL_REG_INFO_KEY_TRACKING_ID = "TrackingID";
        /// <summary>
        /// Keys of the registration data file. A key matches only at the very start of a line,
        /// ignoring case, and only when '=' follows it directly, so a line such as 'Email = x' with
        /// spaces is not recognized.
        /// </summary>
        const string EVAL_REG_INFO_KEY_OFFERING = "OfferingNumber";
        const string EVAL_REG_INFO_KEY_RRN = "RRN";
        const string EVAL_REG_INFO_KEY_PRODUCT_VERSION = "ProductVersion";
        const string EVAL_REG_INFO_KEY_FIRST_NAME = "FirstName";
        const string EVAL_REG_INFO_KEY_LAST_NAME = "LastName";
        const string EVAL_REG_INFO_KEY_EMAIL = "Email";
        const string EVAL_REG_INFO_KEY_PHONE = "PhoneNumber";
        const string EVAL_REG_INFO_KEY_COMPANY = "CompanyName";
        const string EVAL_REG_INFO_KEY_COUNTRY = "CountryCode";
        const string EVAL_REG_INFO_KEY_STATE_PROVINCE = "StateOrProvince";
        const string EVAL_REG_INFO_KEY_NUMBER_OF_DEVICES = "NumberOfDevices";
        const string EVAL_REG_INFO_KEY_RESELLER_TYPE = "ResellerType";

        #endregion

        #region Data Structures

        /// <summary>
        /// Collects the values parsed from the registration file before they are validated and
        /// copied into an EvaluationRequest. It exists only as a local in the serial number method.
        /// </summary>
        struct EvalLicenseRegistrationData
        {
            public string strTrackingID;
            public string strOfferingNumber;
            /// <summary>
            /// Parsed with Convert.ToInt32. It stays 0 when the key is missing or the value does
            /// not parse, and any value of 0 or below fails the required-RRN check.
            /// </summary>
            public int iRRN;
            public string strProductVersion;
            public string strFirstName;
            public string strLastName;
            public string strEmail;
            public string strPhone;
            public string strCompany;
            public string strCountry;
            public string strStateOrProvince;
            public string strNumberOfDevicesDesc;
            /// <summary>
            /// Optional, like the tracking ID and the state or province. It is copied into the
            /// request but never checked for emptiness.
            /// </summary>
            public string strResellerType;
        };

        #endregion

        #region Private methods

        //Extracts a meaningful string from an InstallShield string
        private string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            // Null, empty and a leading NUL all give an empty string, so callers can test the
            // result with string.IsNullOrEmpty alone.
            if (strInstallShieldString == null)
                return "";    
            
            if (strInstallShieldString.Length <= 0)        
                return "";    

            if (strInstallShieldString[0] == '\0')
                return "";        

            // Copies characters up to, but not including, the first NUL, so 'ABC\0\0x' becomes
            // 'ABC'. A string with no NUL is copied whole.
            StringBuilder strEANB = new StringBuilder();
            foreach (char cInstallShieldStringChar in strInstallShieldString)
            {
                if (cInstallShieldStringChar == '\0')
                    break;

                strEANB.AppendFormat("{0}", cInstallShieldStringChar);
            }
            String strProperString = strEANB.ToString();
            return strProperString;
        }

        //Creates a SHA1 hash from a collection of factors.
        public static string Helper_GenerateHash(string strSeperator, params string[] astrFactors)
        {
            // Joins the factors with the separator, hashes the UTF-8 bytes with SHA-1, and writes
            // the 20 digest bytes as 40 lowercase hex digits. For example, factors 'a' and 'b'
            // with '|' hash the text 'a|b', so factor order changes the result. Null elements join
            // as empty text. A null factor array makes string.Join throw, and any exception
            // returns an empty string instead of propagating.
            try
            {
                string strSource = string.Join(strSeperator, astrFactors);
                byte[] bytePluginSessionHash;
                using (SHA1 sha1PluginSessionHash = SHA1.Create())
                    bytePluginSessionHash = sha1PluginSessionHash.ComputeHash(Encoding.UTF8.GetBytes(strSource));

                StringBuilder stringbuild = new StringBuilder();
                for (int i = 0; i < bytePluginSessionHash.Length; i++)
                    stringbuild.Append(bytePluginSessionHash[i].ToString("x2"));

                return stringbuild.ToString();
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Maps a plugin service error code to a fixed English message. The checks are separate ifs
        /// over distinct constants, so at most one matches; any unlisted code, including 0, keeps
        /// 'Unknown error.'
        /// </summary>
        private string Licensing_PluginLicRequest_GetErrorMsgFromCode(int iErrorCode)
        {
            string strErrMsg = "Unknown error.";

            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_GENERIC_LICENSE_ERROR)
                strErrMsg = "Generic license error.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_GENERIC_SERVICE_ERROR)
                strErrMsg = "Generic service error.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_MISSING_INPUT)
                strErrMsg = "Missing input data.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_PRODUCT_NOT_FOUND)
                strErrMsg = "Product not found.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_PRODUCT_RELEASE_NOT_FOUND)
                strErrMsg = "Product release not found.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_NOT_ELIGIBLE)
                strErrMsg = "License not eligible.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_NOT_FOUND)
                strErrMsg = "License not found.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_DISABLED)
                strErrMsg = "License is disabled.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_NOT_WUG)
                strErrMsg = "Not a WhatsUp Gold license.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_OLD_VERSION)
                strErrMsg = "License version is old.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_IS_EVAL)
                strErrMsg = "An evaluation license.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_LICENSE_RELEASE_NOT_FOUND)
                strErrMsg = "License release not found.";
            if (iErrorCode == PLUGIN_LIC_RESPONSE_ERROR_BUILD_COMPATIBILITY)
                strErrMsg = "Build not compatible.";

            return strErrMsg;
        }

        #endregion

        #region Public methods

        //Returns 0 if operation was successful
        //Returns > 0 if operation failed
        public int Licensing_RequestPluginEvalLicense(string strSerialNumber, string strRRN, string strPluginName, string strBuildNumber, ref string strErrorMsg) 
        {
            // Return codes: 1 for any input validation failure, 2 when an exception escapes the
            // request, 3 when no response object comes back, and the server's ErrorCode when
            // Success is false; otherwise 0. strErrorMsg is written on every path, including
            // success. Null or NUL-led arguments become empty here and fail the emptiness checks
            // below.
            string strConvSerialNumber = Helper_FixInstallShieldString(strSerialNumber);
            string strConvRRN = Helper_FixInstallShieldString(strRRN);
            string strConvPluginName = Helper_FixInstallShieldString(strPluginName);
            string strConvBuildNumber = Helper_FixInstallShieldString(strBuildNumber);

            //#########################################################
            //Validate serial number (it can optionally include UAP)
            //#########################################################

            //If no serial number was provided, fail the request
            if (string.IsNullOrEmpty(strConvSerialNumber))
            {
                strErrorMsg = "Serial number is not specified.";
                return 1;
            }

            //If serial number is not in the right format, fail the request
            if ((strConvSerialNumber.Length != SERIAL_NUMBER_LENGTH) && (strConvSerialNumber.Length != SERIAL_PLUS_UAP_LENGTH))
            {
                strErrorMsg = "Invalid serial number.";
                return 1;
            }

            //If serial number & UAP was provided, extract SN
            if (strConvSerialNumber.Length == SERIAL_PLUS_UAP_LENGTH)
                strConvSerialNumber = strConvSerialNumber.Substring(0, SERIAL_NUMBER_LENGTH);

            //#########################################################
            //Validate RRN
            //#########################################################

            //If no RRN was provided.
            if (string.IsNullOrEmpty(strConvRRN))
            {
                strErrorMsg = "RRN is not specified.";
                return 1;
            }

            //If plugin name is empty
            if (string.IsNullOrEmpty(strConvPluginName))
            {
                strErrorMsg = "Plugin name is not specified.";
                return 1;
            }

            //If build number is empty
            if (string.IsNullOrEmpty(strConvBuildNumber))
            {
                strErrorMsg = "Build number is not specified.";
                return 1;
            }

            //Convert RRN to integer
            int intConvRRN;
            try
            {
                // Convert.ToInt32 throws on non-numeric text such as '12a' and on values outside
                // Int32 range such as '3000000000'; both are caught and return code 1. This
                // conversion runs only after all four emptiness checks, so an empty build number
                // is reported before a malformed RRN.
                intConvRRN = Convert.ToInt32(strConvRRN);
            }
            catch
            {
                strErrorMsg = "Invalid RRN (conversion error).";
                return 1;
            }

            //Convert build number to integer
            int intBuildNumber;
            try
            {
                // Follows the same rules as the RRN: a build number that is not a whole Int32 ends
                // the request with code 1 before any network call.
                intBuildNumber = Convert.ToInt32(strConvBuildNumber);
            }
            catch
            {
                strErrorMsg = "Invalid build number (conversion error).";
                return 1;
            }

            //#########################################################
            //Go for http connection
            //#########################################################
            try
            {
                // The validated values go into a single PluginRequest. By this point the serial
                // number has already been cut to 15 characters, so a UAP suffix is never sent.
                EvalPlugin objEvalPlugin = new EvalPlugin();
                PluginRequest objPluginRequest = new PluginRequest();
                objPluginRequest.SerialNumber = strConvSerialNumber;
                objPluginRequest.ReleaseNumber = intConvRRN;
                objPluginRequest.PluginName = strConvPluginName;
                objPluginRequest.BuildNumber = intBuildNumber;

                // Any exception from this call, or from building the request above, is caught
                // below and returned as code 2 with the full exception text.
                PluginResponse objPluginResponse = objEvalPlugin.RequestPlugin(objPluginRequest);

                if (objPluginResponse == null)
                { 
                    strErrorMsg = "Failed to get a response object.";
                    return 3;
                }

                // On success the message includes ErrorCode as a result code and execution falls
                // through to return 0; only the failure branch returns early.
                if (objPluginResponse.Success)
                    strErrorMsg = "Successfully requested a plugin evaluation license for '" + strConvSerialNumber + "'. Result code: " + objPluginResponse.ErrorCode;
                else
                {
                    strErrorMsg = "Request failed for '" + strConvSerialNumber + "'. Error: " + objPluginResponse.ErrorCode + " - " + Licensing_PluginLicRequest_GetErrorMsgFromCode(objPluginResponse.ErrorCode);
                    // The sent values are read back from the request object rather than the raw
                    // arguments, so the text shows exactly what was transmitted after trimming,
                    // truncation and conversion.
                    if (objPluginResponse.ErrorCode == PLUGIN_LIC_RESPONSE_ERROR_MISSING_INPUT)
                    {
                        strErrorMsg += "\r\nInput serial number: '" + objPluginRequest.SerialNumber + "'";
                        strErrorMsg += "\r\nInput RRN: '" + objPluginRequest.ReleaseNumber + "'";
                        strErrorMsg += "\r\nInput plugin name: '" + objPluginRequest.PluginName + "'";
                        strErrorMsg += "\r\nInput plugin build number: '" + objPluginRequest.BuildNumber + "'";
                    }
                    // The server's code becomes the return value, so callers see values such as
                    // 3002 rather than one fixed failure code.
                    return objPluginResponse.ErrorCode;
                }
            }
            catch (Exception eWUGPluginInstallerException)
            {
                strErrorMsg = "Exception occurred: " + eWUGPluginInstallerException.ToString();
                return 2;
            }

            // Reached only when the response reported Success.
            return 0;
        }

        #region Evaluation Serial Number Methods

        public int Licensing_RequestEvalSerialNumber(string strRegistrationDataFile, ref string strSerialNumber, ref string strUAP, ref string strErrorMsg)
        {
            // Return codes: 1 missing file name or file, 2 file cannot be opened, 3 error while
            // reading, 4 required field missing, 100 request build failure, 101 client setup
            // failure, 200 to 207 service call failures, 208 no response, 209 no serial number,
            // and 0 on success.
            string strConvDataFile = Helper_FixInstallShieldString(strRegistrationDataFile);

            if (string.IsNullOrEmpty(strConvDataFile))
            {
                strErrorMsg = "Registration data file is not specified.";
                return 1;
            }

            if (!File.Exists(strConvDataFile))
            {
                strErrorMsg = "Registration data file was not found.";
                return 1;
            }
                
            // The outputs are cleared only after the file checks pass, so an early return with
            // code 1 leaves the caller's serial and UAP values untouched. Every later path starts
            // from empty outputs.
            strSerialNumber = "";
            strUAP = "";

            //Parse the XML input file
            LicensingUtils.EvalLicenseRegistrationData stEvalRegInput;
            // Each field gets a default before parsing, so a missing key reads as empty text or 0
            // and every field is definitely assigned when read later.
            stEvalRegInput.strTrackingID = "";
            stEvalRegInput.strOfferingNumber = "";
            stEvalRegInput.iRRN = 0;
            stEvalRegInput.strProductVersion = "";
            stEvalRegInput.strFirstName = "";
            stEvalRegInput.strLastName = "";
            stEvalRegInput.strEmail = "";
            stEvalRegInput.strPhone = "";
            stEvalRegInput.strCompany = "";
            stEvalRegInput.strCountry = "";
            stEvalRegInput.strStateOrProvince = "";
            stEvalRegInput.strNumberOfDevicesDesc = "";
            stEvalRegInput.strResellerType = "";
            
            StreamReader srRegDataInputFile = null;

            try
            {
                // The reader detects the encoding from a byte order mark when one is present. If
                // opening fails, the method returns code 2 before any parsing.
                srRegDataInputFile = new StreamReader(strConvDataFile, true);
            }
            catch (Exception eDataInputFileReadOpen)
            {
                strErrorMsg = "Exception occurred while attempting to read the input file: " + eDataInputFileReadOpen.ToString();
                return 2;
            }

            try
            {
                while (!srRegDataInputFile.EndOfStream)
                {
                    string strInputLine = srRegDataInputFile.ReadLine();
                    // Lines with no '=', or with '=' as the first character, are skipped. So are
                    // lines whose '=' is the last character, which means an empty value never
                    // overwrites a field. The value is everything after the first '=', so
                    // 'Email=a=b' gives 'a=b'.
                    int iSepIdx = strInputLine.IndexOf('=');
                    if (iSepIdx <= 0)
                        continue;
                    if (strInputLine.Length == iSepIdx + 1)
                        continue;

                    // Each key is tested separately, so a key repeated later in the file
                    // overwrites the earlier value, and unknown keys are ignored. Lines are not
                    // trimmed: leading spaces stop a match and trailing spaces stay in the value.
                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_TRACKING_ID + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strTrackingID = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_OFFERING + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strOfferingNumber = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_RRN + "=", StringComparison.InvariantCultureIgnoreCase))
                    {
                        try
                        {
                            // A non-numeric RRN such as 'v5' is stored as 0, which the
                            // required-RRN check later rejects with code 4 instead of failing
                            // here.
                            stEvalRegInput.iRRN = Convert.ToInt32(strInputLine.Substring(iSepIdx + 1));
                        }
                        catch
                        {
                            stEvalRegInput.iRRN = 0;
                        }
                    }

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_PRODUCT_VERSION + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strProductVersion = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_FIRST_NAME + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strFirstName = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_LAST_NAME + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strLastName = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_EMAIL + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strEmail = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_PHONE + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strPhone = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_COMPANY + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strCompany = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_COUNTRY + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strCountry = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_STATE_PROVINCE + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strStateOrProvince = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_NUMBER_OF_DEVICES + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strNumberOfDevicesDesc = strInputLine.Substring(iSepIdx + 1);

                    if (strInputLine.StartsWith(EVAL_REG_INFO_KEY_RESELLER_TYPE + "=", StringComparison.InvariantCultureIgnoreCase))
                        stEvalRegInput.strResellerType = strInputLine.Substring(iSepIdx + 1);
                }
                
                // The reader is closed on the normal path and again in the catch below, so the
                // file is released before any return that follows parsing.
                srRegDataInputFile.Close();
            }
            catch (Exception eDataInputFileParse)
            {
                srRegDataInputFile.Close();

                strErrorMsg = "Exception occurred while reading the input file: " + eDataInputFileParse.ToString();
                // Code 3 covers failures while reading lines, which keeps them apart from code 2
                // for failing to open the file.
                return 3;
            }

            //Verify its contents
            if (string.IsNullOrEmpty(stEvalRegInput.strOfferingNumber))
            {
                // Required fields are checked in a fixed order, and only the first missing one is
                // reported, always with code 4. The tracking ID, state or province, and reseller
                // type may be empty.
                strErrorMsg = "Incomplete registration info - offering number is required.";
                return 4;
            }
            if (stEvalRegInput.iRRN <= 0)
            {
                strErrorMsg = "Incomplete registration info - RRN is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strProductVersion))
            {
                strErrorMsg = "Incomplete registration info - product version is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strFirstName))
            {
                strErrorMsg = "Incomplete registration info - first name is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strLastName))
            {
                strErrorMsg = "Incomplete registration info - last name is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strEmail))
            {
                strErrorMsg = "Incomplete registration info - email address is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strPhone))
            {
                strErrorMsg = "Incomplete registration info - phone number is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strCompany))
            {
                strErrorMsg = "Incomplete registration info - company name is required.";
                return 4;
            }
            if (string.IsNullOrEmpty(stEvalRegInput.strCountry))
            {
                strErrorMsg = "Incomplete registration info - country code is required.";
                return 4;
            }
            //State/Province not required
            if (string.IsNullOrEmpty(stEvalRegInput.strNumberOfDevicesDesc))
            {
                strErrorMsg = "Incomplete registration info - number of devices description is required.";
                return 4;
            }

            //Prepare request object
            EvaluationRequest objEvalLicenseRequest = null;
            try
            {
                objEvalLicenseRequest = new EvaluationRequest();
                // The session value is the SHA-1 hex of email and offering number joined by '|';
                // for example, email 'x@y' and offering '123' hash the text 'x@y|123'. If the
                // helper hits an exception, the session is empty rather than failing here.
                objEvalLicenseRequest.Session = Helper_GenerateHash("|", new string[] { stEvalRegInput.strEmail, stEvalRegInput.strOfferingNumber});
                objEvalLicenseRequest.TrackingId = stEvalRegInput.strTrackingID;
                objEvalLicenseRequest.OfferingNumber = stEvalRegInput.strOfferingNumber;
                objEvalLicenseRequest.ReleaseNumber = stEvalRegInput.iRRN;
                objEvalLicenseRequest.VersionString = stEvalRegInput.strProductVersion;
                objEvalLicenseRequest.FirstName = stEvalRegInput.strFirstName;
                objEvalLicenseRequest.LastName = stEvalRegInput.strLastName;
                objEvalLicenseRequest.Email = stEvalRegInput.strEmail;
                objEvalLicenseRequest.Phone = stEvalRegInput.strPhone;
                objEvalLicenseRequest.Company = stEvalRegInput.strCompany;        
                objEvalLicenseRequest.CountryCode = stEvalRegInput.strCountry;
                objEvalLicenseRequest.StateOrProvince = stEvalRegInput.strStateOrProvince;
                objEvalLicenseRequest.ResellerType = stEvalRegInput.strResellerType;
                objEvalLicenseRequest.NumberOfDevices = stEvalRegInput.strNumberOfDevicesDesc;
            }
            catch (Exception eInitRequest)
            {
                strErrorMsg = "Failed to initialize request object: " + eInitRequest.ToString();
                return 100;
            }

            //Do client-service http request
            LicenseRequestClient objEvalLicenseServiceClient = null;
            try
            {
                // Transport security mode sends the request over HTTPS. The contract is set
                // explicitly from ILicenseRequest, and the send timeout is raised to three minutes
                // before the first call. Setup errors return 101 without contacting the server.
                BasicHttpBinding httpBinding = new BasicHttpBinding(BasicHttpSecurityMode.Transport);
                EndpointAddress serverAddress = new EndpointAddress(LICENSE_SERVICE_URL);
                objEvalLicenseServiceClient = new LicenseRequestClient(httpBinding, serverAddress);
                objEvalLicenseServiceClient.Endpoint.Contract = System.ServiceModel.Description.ContractDescription.GetContract(typeof(ILicenseRequest));
                objEvalLicenseServiceClient.Endpoint.Binding.SendTimeout = TimeSpan.FromMinutes(3);
            }
            catch (Exception eInitClient)
            {
                strErrorMsg = "Failed to initialize request client: " + eInitClient.ToString();
                return 101;
            }
            EvaluationResponse objEvalLicenseResponse = null;
            try
            {
                // Close runs only after the call returns. Each catch below uses Abort instead,
                // which tears down a client that may be faulted, a state in which Close could
                // throw.
                objEvalLicenseResponse = objEvalLicenseServiceClient.GetEvalLicense(objEvalLicenseRequest);
                objEvalLicenseServiceClient.Close();
            }
            catch (FaultException eSoapError)
            {
                // FaultException derives from CommunicationException, so this handler must stay
                // above the CommunicationException handler or SOAP faults would be reported as
                // 205.
                if (objEvalLicenseServiceClient != null)
                    objEvalLicenseServiceClient.Abort();

                // A receiver fault gives 201. A sender fault is split by a case-sensitive
                // substring match on its message: 'Failed Export Compliance' gives 202, 'Invalid
                // Version' gives 203, and any other sender fault gives 204. A fault that is
                // neither receiver nor sender gives 200.
                if (eSoapError.Code.IsReceiverFault)
                {
                    strErrorMsg = "License registration server encountered an internal error: " + eSoapError.ToString();
                    return 201;
                }
                if (eSoapError.Code.IsSenderFault)
                {
                    if(eSoapError.Message.Contains("Failed Export Compliance"))
                    {
                        strErrorMsg = "Client fault - failed export compliance: " + eSoapError.ToString();
                        return 202;
                    }
                    else if(eSoapError.Message.Contains("Invalid Version"))
                    {
                        strErrorMsg = "Client fault - invalid product version: " + eSoapError.ToString();
                        return 203;
                    }
                    strErrorMsg = "Client fault - invalid product version: " + eSoapError.ToString();
                    return 204;
                }

                strErrorMsg = "Failed to register evaluation license: " + eSoapError.ToString();
                return 200;
            }
            catch (CommunicationException eServiceComError)
            {
                if (objEvalLicenseServiceClient != null)
                    objEvalLicenseServiceClient.Abort();

                // Communication failures that are not SOAP faults, such as an unreachable
                // endpoint, return 205.
                strErrorMsg = "Communication failure: " + eServiceComError.ToString();
                return 205;
            }
            catch (TimeoutException eTimeoutError)
            {
                if (objEvalLicenseServiceClient != null)
                    objEvalLicenseServiceClient.Abort();

                // TimeoutException is not a CommunicationException, so the three-minute send
                // timeout set above surfaces here as 206.
                strErrorMsg = "Communication failure (timeout): " + eTimeoutError.ToString();
                return 206;
            }
            catch (Exception eGeneralError)
            {
                if (objEvalLicenseServiceClient != null)
                    objEvalLicenseServiceClient.Abort();

                // Any other exception raised by the call or by Close returns 207.
                strErrorMsg = "Failed to register evaluation license: " + eGeneralError.ToString();
                return 207;
            }
            
            if (objEvalLicenseResponse == null)
            {
                // A call that completes but returns null gives 208, which is kept separate from a
                // response that lacks a serial number (209).
                strErrorMsg = "Failed to register evaluation license - the server did not return any data.";
                return 208;
            }

            //Verify response
            if (string.IsNullOrEmpty(objEvalLicenseResponse.SerialNumber))
            {
                strErrorMsg = "Registration successful but serial number was not returned by the server.";
                return 209;
            }
            
            // The serial number is returned on both the expired and the current branch, and the
            // method returns 0 in either case.
            strSerialNumber = objEvalLicenseResponse.SerialNumber;
            
            // For an expired license the UAP output stays empty even if the server sent one; only
            // a current license copies a non-empty UAP.
            if (objEvalLicenseResponse.IsExpired)
            {
                strErrorMsg = "Registration successful. License is expired.";
            }
            else
            {
                strErrorMsg = "Registration successful.";
                if(!string.IsNullOrEmpty(objEvalLicenseResponse.UAP))
                    strUAP = objEvalLicenseResponse.UAP;
            }

            return 0;
        }

        #endregion

        #endregion
    }
}

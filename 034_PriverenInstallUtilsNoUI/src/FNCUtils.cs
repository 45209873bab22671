using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml;

namespace Priveren.InstallUtilsNoUI
{
    public class FNCUtils
    {
        private const string FNC_AGENT_INSTALL_GUID = "1427BA23-628A-43FC-BA14-3EBF4A793049";

        private const int NOTIFICATION_PROP_SIZE_SMALL = 100;
        private const int NOTIFICATION_PROP_SIZE_MEDIUM = 1024;
        private const int NOTIFICATION_PROP_SIZE_LARGE = 4096;

        private const string NOTIFICATION_PROP_ADDITIONAL_INFO_URL = "AdditionalInfoURL";
        private const string NOTIFICATION_PROP_AUTH_INFO_URL = "AuthenticationInfoURL";
        private const string NOTIFICATION_PROP_AUTH_NOT_ENTITLED_MSG = "AuthenticationNotEntitledMsg";
        private const string NOTIFICATION_PROP_AUTH_QUESTION = "AuthenticationQuestion";
        private const string NOTIFICATION_PROP_AUTH_REQUIRED = "AuthenticationRequired";
        private const string NOTIFICATION_PROP_BASKET_PRIORITY = "BasketPriority";
        private const string NOTIFICATION_PROP_BASKETABLE = "Basketable";
        private const string NOTIFICATION_PROP_CALLOUT_URL = "CalloutURL";
        private const string NOTIFICATION_PROP_CATEGORY = "Category";
        private const string NOTIFICATION_PROP_CLIENT_ACTION = "ClientAction";
        private const string NOTIFICATION_PROP_COMMAND_LINE = "CommandLine";
        private const string NOTIFICATION_PROP_DBVERSION_ID = "DBVersionID";
        private const string NOTIFICATION_PROP_DESCRIPTION = "Description";
        private const string NOTIFICATION_PROP_DOWNLOAD_SIZE = "DownloadSize";
        private const string NOTIFICATION_PROP_DOWNLOAD_TYPE = "DownloadType";
        private const string NOTIFICATION_PROP_DOWNLOAD_URL = "DownloadURL";
        private const string NOTIFICATION_PROP_ELEVATION_REQUIRED = "ElevationRequired";
        private const string NOTIFICATION_PROP_EXPIRE_DATE = "ExpireDate";
        private const string NOTIFICATION_PROP_HIDDEN = "Hidden";
        private const string NOTIFICATION_PROP_ID = "ID";
        private const string NOTIFICATION_PROP_INSTALL_INSTRUCTIONS = "InstallInstructions";
        private const string NOTIFICATION_PROP_INSTALL_PACKAGE_TYPE = "InstallPackageType";
        private const string NOTIFICATION_PROP_LOCAL_FILENAME = "LocalFilename";
        private const string NOTIFICATION_PROP_NEW = "New";
        private const string NOTIFICATION_PROP_PRODUCT_CODE = "ProductCode";
        private const string NOTIFICATION_PROP_PRODUCT_DISPLAY_NAME = "ProductDisplayName";
        private const string NOTIFICATION_PROP_PRODUCT_NAME = "ProductName";
        private const string NOTIFICATION_PROP_PRODUCT_VERSION = "ProductVersion";
        private const string NOTIFICATION_PROP_SECONDARY_URL = "SecondaryURL";
        private const string NOTIFICATION_PROP_SECURITY_SIGNATURE = "SecuritySignature";
        private const string NOTIFICATION_PROP_SECURITY_TYPE = "SecurityType";
        private const string NOTIFICATION_PROP_SEVERITY = "Severity";
        private const string NOTIFICATION_PROP_START_DATE = "StartDate";
        private const string NOTIFICATION_PROP_TARGETDIR = "Targetdir";
        private const string NOTIFICATION_PROP_TITLE = "Title";
        private const string NOTIFICATION_PROP_TYPE = "Type";
        private const string NOTIFICATION_PROP_VAL_NEWLINE_REPLACE = "@*NEWLINE*@";

        private const int TELEMETRY_TRANSACTION_MAX_SIZE_GROUP = 100;
        private const int TELEMETRY_TRANSACTION_MAX_SIZE_ACTION = 100;
        private const int TELEMETRY_TRANSACTION_MAX_SIZE_DESCRIPTION = 256;

        private static readonly Stack<object> stackFNCObjectsToRelease = new Stack<object>();



        // Helper function for removing junk characters that InstallShield includes in the data it returns.
        private string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            // Strings from InstallScript can carry trailing data after a NUL character. Only the
            // text before the first NUL is kept. For example, "ABC\0xyz" becomes "ABC", and a
            // string that starts with NUL becomes "". Null input also returns "", so callers can
            // test the result with String.IsNullOrEmpty alone.
            if (strInstallShieldString == null)
            {
                return "";
            }

            if (String.IsNullOrEmpty(strInstallShieldString))
            {
                return "";
            }

            if (strInstallShieldString[0] == 0)
            {
                return "";
            }

            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // The copy stops at the first NUL. Everything after it is dropped, even if it is
            // printable.
            foreach (char c in strInstallShieldString)
            {
                if (c == 0)
                {
                    break;
                }

                sb.AppendFormat("{0}", c);
            }

            return sb.ToString();
        }



        // The Helper_AddPrefixToTokens function takes a list of tokens, prepends a specified prefix to each token in the list, and returns the same list, but with a prefix added to each token.
        // The token list must use a delimiter that must also be passed to this function as the second parameter.
        // Example, the first parameter is "This/Is/A/List/Of/Tokens"; the second parameter is '/'; the third parameter is "ns:"; the output is "ns:This/ns:Is/ns:A/ns:List/ns:Of/ns:Tokens".
        public static string Helper_AddPrefixToTokens(string strTokenString, char cSeparator, string strPrefix)
        {
            // An empty or null prefix returns the input unchanged. An empty or null token string
            // returns just the prefix.
            if (strPrefix == null)
            {
                return strTokenString;
            }

            if (String.IsNullOrEmpty(strPrefix))
            {
                return strTokenString;
            }

            if (strTokenString == null)
            {
                return strPrefix;
            }

            if (String.IsNullOrEmpty(strTokenString))
            {
                return strPrefix;
            }

            string strToken;

            string strReturnString = "";
            // RemoveEmptyEntries drops empty tokens, so a leading, trailing or doubled separator
            // is lost. For example, "/a//b/" with '/' and "ns:" gives "ns:a/ns:b". The XML import
            // relies on this: it adds a leading "/" and then prefixes the path with
            // "descendant::".
            string[] arrTokens = strTokenString.Split(new char[] { cSeparator }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string strTempToken in arrTokens)
            {
                if (strReturnString.Length > 0)
                {
                    strReturnString += cSeparator;
                }

                strToken = strPrefix + strTempToken;
                strReturnString += strToken;
            }

            return strReturnString;
        }



        // Helper to release objects
        private static void ReleaseFNCObjects()
        {
            try
            {
                // This stack is static and shared by every call and by the worker thread. Each
                // call releases every object pushed so far, not just its own. If one release
                // throws, the loop ends and the objects still on the stack wait for the next call.
                while (stackFNCObjectsToRelease.Count > 0)
                {
                    object oFNCObj = stackFNCObjectsToRelease.Pop();
                    if (oFNCObj != null)
                    {
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oFNCObj);
                    }
                }
            }
            catch
            {
            }
        }



        /* Helper_GetNotificationProperty - a helper function that gets an FNC notification property as a string.
         *
         *   Input:
         *     nNotification - a notification object for which to get the property.
         *
         *     npProperty - property to get.
         *
         *     iMaxLength - maximum allowed length of the property. If given property is longer than iMaxLength - the property returned will be trimmed to iMaxLength.
         *
         *     strNewLineReplace - if the property contains new line breaks, i.e. \r\n, \r, or \n, then those breaks will be replaced with strNewLineReplace, unless strNewLineReplace is null or empty.
         *
         *   Output:
         *     Will return a string containing the notification's property.
         *     If there are any problems - will return empty string.
         */
        private static System.String Helper_GetNotificationProperty(FNCClient11Lib.Notification nNotification,
                                                                    FNCClient11Lib.NotificationProperty npProperty,
                                                                    int iMaxLength,
                                                                    System.String strNewLineReplace)
        {
            // This value is 4095. It is used whenever the caller passes zero or a negative length.
            int iDefaultMaxLength = 4 * 1024 - 1;

            System.String strProperty = "";

            // Use the default maximum allowed length if the length specified is 0.
            if (iMaxLength <= 0)
            {
                iMaxLength = iDefaultMaxLength;
            }

            try
            {
                // Get the notification's property.
                strProperty = nNotification.GetProperty(npProperty);
                // A property that is null or only whitespace comes back as "". Callers never
                // receive null from this helper.
                if (String.IsNullOrWhiteSpace(strProperty))
                {
                    return "";
                }

                // Trim the notification's property if it's too long.
                if (strProperty.Length > iMaxLength)
                {
                    // Truncation happens before newline replacement. A value cut to iMaxLength can
                    // grow longer again once each line break is replaced by the longer marker.
                    strProperty = strProperty.Substring(0, iMaxLength);
                }

                // Replace new line breaks with the strNewLineReplace string if the strNewLineReplace isn't null or empty.
                if (!String.IsNullOrEmpty(strNewLineReplace))
                {
                    // "\r\n" must be replaced before "\r" and "\n". Otherwise a single CRLF pair
                    // would turn into two markers. With the marker "@*NEWLINE*@", "a\r\nb" becomes
                    // "a@*NEWLINE*@b".
                    strProperty = strProperty.Replace("\r\n", strNewLineReplace);
                    strProperty = strProperty.Replace("\r", strNewLineReplace);
                    strProperty = strProperty.Replace("\n", strNewLineReplace);
                }
            }
            catch (System.Exception e)
            {
                System.String strDummy = e.ToString();
                return "";
            }

            return strProperty;
        }



        /*
         *  Helper_GetNotificationsThread an asynchronous helper function that gets all available notifications for a given product.
         *    If there are any notifications - this function will save the notifications data to a file specified in the input.
         *    
         *   Inputs:
         *      oInput - all required input data for getting FNC notifications. It must be of class Helper_NotificationsThreadData.
         */
        private static void Helper_GetNotificationsThread(object oInput)
        {
            long lNumberOfFNCNotifications = 0;

            System.Int32 iInitialWaitForService = 0;
            System.Int32 iServiceWaitCountdown = 0;

            const System.Int32 iNotificationPropertyLengthSmall = 100;
            const System.Int32 iNotificationPropertyLengthMedium = 1 * 1024;
            const System.Int32 iNotificationPropertyLengthLarge = 4 * 1024;

            System.String strNotificationData = "";

            System.String strFNCNotificationServerURL = "";

            const System.String strNotificationValueNewLineReplacement = "@*NEWLINE*@";



            if (oInput == null)
            {
                return;
            }

            if (!(oInput is Helper_NotificationsThreadData))
            {
                return;
            }

            Helper_NotificationsThreadData threadData = (Helper_NotificationsThreadData)oInput;

            threadData.strResultMsg = "";

            if (String.IsNullOrEmpty(threadData.strProductGUID))
            {
                threadData.strResultMsg = "Product GUID is not specified.";
                threadData.lResult = 7;
                return;
            }
            // The product ID is wrapped in braces when it lacks a leading "{". For example,
            // "1234-ABCD" becomes "{1234-ABCD}". Only the first character is checked.
            if (!threadData.strProductGUID.StartsWith("{"))
            {
                threadData.strProductGUID = "{" + threadData.strProductGUID + "}";
            }
            System.String strProductId = threadData.strProductGUID;

            if (String.IsNullOrEmpty(threadData.strRegisteredVersion))
            {
                threadData.strResultMsg = "Product version is not specified.";
                threadData.lResult = 8;
                return;
            }
            System.String strVersion = threadData.strRegisteredVersion;

            if (String.IsNullOrEmpty(threadData.strOutputFile))
            {
                threadData.strResultMsg = "Output file is not specified.";
                threadData.lResult = 9;
                return;
            }
            System.String strOutputFile = threadData.strOutputFile;

            System.Diagnostics.Stopwatch swTimer = new System.Diagnostics.Stopwatch();

            FNCClient11Lib.USAgent oFNCAgent;
            FNCClient11Lib.NotificationCollection oNotifications;
            FNCClient11Lib.Notification oNotification;
            TextWriter tw;

            // Initialize FNC Agent object.
            try
            {
                // According to FNCClient11Lib #defs, the old FNC Agent class was BF3B8F5E-C63F-4985-880D-D32159A6A0F1;
                // the value in the FNCClient11 type library, i.e. {B906071E-9281-44B9-BBDB-98893081D222} is as found in the FNC's include files as FNCClient11::CLSID_FNCAgent, the new paths might have moved..
                oFNCAgent = (FNCClient11Lib.USAgent)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("B906071E-9281-44B9-BBDB-98893081D222")));
                if (oFNCAgent == null)
                {
                    threadData.strResultMsg = "Failed to create FNC Agent object.";
                    threadData.lResult = 10;
                    return;
                }
                // Each COM object goes on the shared release stack as soon as it exists. Every
                // exit path that calls ReleaseFNCObjects then frees it.
                stackFNCObjectsToRelease.Push(oFNCAgent);

                try
                {
                    // A failure to read the server URL is not fatal. The URL stays "" and is used
                    // only in later error messages.
                    strFNCNotificationServerURL = oFNCAgent.GetNotificationServerURL(strProductId);
                }
                catch (Exception eServerURL)
                {
                    threadData.strResultMsg = threadData.strResultMsg + "Could not get notification server URL: " + eServerURL.ToString();
                }

                // This waits up to 15 seconds in 3-second steps for the agent to connect: at most
                // 5 sleeps, checked before each one.
                iInitialWaitForService = 15;
                iServiceWaitCountdown = 3;
                while ((!oFNCAgent.IsConnectedToNotificationServer(strProductId)) && iInitialWaitForService > 0)
                {
                    Thread.Sleep(iServiceWaitCountdown * 1000);
                    iInitialWaitForService = iInitialWaitForService - iServiceWaitCountdown;
                }

                // The connection is checked once more after the last sleep, so a connection made
                // during the final wait still counts.
                if (iInitialWaitForService <= 0 && !oFNCAgent.IsConnectedToNotificationServer(strProductId))
                {
                    threadData.strResultMsg = threadData.strResultMsg + "Notification server is not available.";
                    threadData.lResult = 2;
                    ReleaseFNCObjects();
                    return;
                }

                swTimer.Start();
                oNotifications = oFNCAgent.GetNotificationCollection(strProductId);
                swTimer.Stop();

                // A null collection and an empty collection both count as "no new notifications"
                // (result 1).
                if (oNotifications == null)
                {
                    threadData.strResultMsg = threadData.strResultMsg + "No new notifications.";
                    threadData.lResult = 1;
                    ReleaseFNCObjects();
                    return;
                }
                stackFNCObjectsToRelease.Push(oNotifications);

                if (oNotifications.Count == 0)
                {
                    threadData.strResultMsg = threadData.strResultMsg + "No new notifications.";
                    threadData.lResult = 1;
                    ReleaseFNCObjects();
                    return;
                }

                // Elapsed time is whole seconds by integer division. For example, 2999 ms is
                // reported as "2".
                threadData.strResultMsg = threadData.strResultMsg + "Time to get notifications: " + (swTimer.ElapsedMilliseconds / 1000).ToString() + " seconds.\r\n";
            }
            catch (Exception eGetNotifications)
            {
                // With no exception Data, the error number is searched for in the exception text.
                // Code 13001 maps to result 3 (product not registered), 13003 to result 4 (version
                // not registered), and anything else to 11.
                if (eGetNotifications.Data == null || eGetNotifications.Data.Count == 0)
                {
                    if (eGetNotifications.ToString().IndexOf("13001") > 0)
                    {
                        threadData.strResultMsg = threadData.strResultMsg + "Product '" + strProductId + "' is not registered with FNC Server '" + strFNCNotificationServerURL + "'.";
                        threadData.lResult = 3;
                    }
                    else if (eGetNotifications.ToString().IndexOf("13003") > 0)
                    {
                        threadData.strResultMsg = threadData.strResultMsg + "Version '" + strVersion + "' of '" + strProductId + "' is not registered with FNC Server '" + strFNCNotificationServerURL + "'.";
                        threadData.lResult = 4;
                    }
                    else
                    {
                        threadData.strResultMsg = threadData.strResultMsg + "Exception occurred while attempting to get notifications: " + eGetNotifications.ToString();
                        threadData.lResult = 11;
                    }
                }
                else
                {
                    System.Collections.IDictionaryEnumerator enumDictionaryItems = eGetNotifications.Data.GetEnumerator();
                    if (enumDictionaryItems == null)
                    {
                        threadData.strResultMsg = threadData.strResultMsg + "Exception occurred while attempting to get notifications: " + eGetNotifications.ToString();
                        threadData.lResult = 11;
                        ReleaseFNCObjects();
                        return;
                    }

                    // Only an "ErrorNumber" entry (compared case-insensitively) with the value
                    // 13001 or 13003 is mapped to a specific result.
                    while (enumDictionaryItems.MoveNext())
                    {
                        if (String.Compare(enumDictionaryItems.Key.ToString(), "ErrorNumber", true) == 0)
                        {
                            if (String.Compare(enumDictionaryItems.Value.ToString(), "13001", true) == 0)
                            {
                                threadData.strResultMsg = threadData.strResultMsg + "Product '" + strProductId + "' is not registered with FNC Server '" + strFNCNotificationServerURL + "'.";
                                threadData.lResult = 3;
                                ReleaseFNCObjects();
                                return;
                            }
                            else if (String.Compare(enumDictionaryItems.Value.ToString(), "13003", true) == 0)
                            {
                                threadData.strResultMsg = threadData.strResultMsg + "Version '" + strVersion + "' of '" + strProductId + "' is not registered with FNC Server '" + strFNCNotificationServerURL + "'.";
                                threadData.lResult = 4;
                                ReleaseFNCObjects();
                                return;
                            }
                        }
                    }

                    // Result 12 is set only when nothing has been written to the message yet. An
                    // earlier message, such as the server URL failure, leaves lResult as it was
                    // before this point.
                    if (threadData.strResultMsg.Length == 0)
                    {
                        threadData.strResultMsg = threadData.strResultMsg + "Exception occurred while attempting to get notifications: " + eGetNotifications.ToString();
                        threadData.lResult = 12;
                    }
                }

                ReleaseFNCObjects();
                return;
            }

            // Write notification data to output file.
            swTimer.Reset();
            swTimer.Start();

            try
            {
                // Opening the output file overwrites any existing file. This early return does not
                // release the COM objects already on the stack.
                tw = new StreamWriter(strOutputFile);
            }
            catch (Exception eCreateOutputFile)
            {
                threadData.strResultMsg = threadData.strResultMsg + "Exception occurred while attempting to open output file for writing: " + eCreateOutputFile.ToString();
                threadData.lResult = 13;
                return;
            }

            try
            {
                // Traverse the notifications collection and build output data.
                lNumberOfFNCNotifications = 0;
                // The collection is indexed from 1 to Count inclusive.
                for (System.Int32 i = 1; i <= oNotifications.Count; i++)
                {
                    oNotification = (FNCClient11Lib.Notification)oNotifications[i];
                    if (oNotification == null)
                    {
                        threadData.strResultMsg = threadData.strResultMsg + "Failed to create a notification object.\r\n";
                        continue;
                    }
                    stackFNCObjectsToRelease.Push(oNotification);

                    // The section number counts only notifications actually read. Skipped null
                    // entries leave no gap, so sections run [1], [2], ... in order.
                    lNumberOfFNCNotifications = lNumberOfFNCNotifications + 1;

                    // The output is INI-like: a "[n]" header, one "Name=value" line per property,
                    // and a blank line after each notification.
                    tw.WriteLine("[" + lNumberOfFNCNotifications + "]");

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_ID, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ID=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_NEW, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("New=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_HIDDEN, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Hidden=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_CATEGORY, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Category=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_TYPE, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Type=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_SEVERITY, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Severity=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_START_DATE, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("StartDate=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_EXPIRE_DATE, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ExpireDate=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_SECURITY_SIGNATURE, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("SecuritySignature=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_SECURITY_TYPE, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("SecurityType=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_ELEVATION_REQUIRED, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ElevationRequired=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_TITLE, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Title=" + strNotificationData);

                    // Description and InstallInstructions may contain line breaks. These are
                    // replaced with the marker so that each value stays on one "Name=value" line.
                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_DESCRIPTION, iNotificationPropertyLengthLarge, strNotificationValueNewLineReplacement);
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Description=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_PRODUCT_NAME, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ProductName=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_PRODUCT_DISPLAY_NAME, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ProductDisplayName=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_PRODUCT_CODE, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ProductCode=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_PRODUCT_VERSION, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("ProductVersion=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_DOWNLOAD_URL, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("DownloadURL=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_DOWNLOAD_SIZE, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("DownloadSize=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_DOWNLOAD_TYPE, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("DownloadType=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_SECONDARY_URL, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("SecondaryURL=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_CALLOUT_URL, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("CalloutURL=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_ADDITIONAL_INFO_URL, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("AdditionalInfoURL=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_AUTHENTICATION_INFO_URL, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("AuthenticationInfoURL=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_AUTHENTICATION_NOT_ENTITLED_MSG, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("AuthenticationNotEntitledMsg=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_AUTHENTICATION_QUESTION, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("AuthenticationQuestion=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_AUTHENTICATION_REQUIRED, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("AuthenticationRequired=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_BASKET_PRIORITY, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("BasketPriority=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_BASKETABLE, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Basketable=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_COMMAND_LINE, iNotificationPropertyLengthLarge, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("CommandLine=" + strNotificationData);

                    // This value is read but not written to the file.
                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_CLIENT_ACTION, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_INSTALL_INSTRUCTIONS, iNotificationPropertyLengthLarge, strNotificationValueNewLineReplacement);
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("InstallInstructions=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_INSTALL_PACKAGE_TYPE, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("InstallPackageType=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_DBVERSION_ID, iNotificationPropertyLengthSmall, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("DBVersionID=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_LOCAL_FILENAME, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("LocalFilename=" + strNotificationData);

                    strNotificationData = Helper_GetNotificationProperty(oNotification, FNCClient11Lib.NotificationProperty.NP_TARGETDIR, iNotificationPropertyLengthMedium, "");
                    if (strNotificationData == null)
                    {
                        strNotificationData = "";
                    }
                    tw.WriteLine("Targetdir=" + strNotificationData);

                    tw.WriteLine("");
                }
            }
            catch (Exception eGetNotificationCollection)
            {
                // The writer is closed before the result is reported, so the partial file is not
                // left locked.
                tw.Close();
                threadData.strResultMsg = threadData.strResultMsg + "Exception occurred while writing notifications data to the output file: " + eGetNotificationCollection.ToString();
                threadData.lResult = 14;
                ReleaseFNCObjects();
                return;
            }

            tw.Close();

            swTimer.Stop();

            threadData.strResultMsg = threadData.strResultMsg + "Time to write notifications to output file: " + (swTimer.ElapsedMilliseconds / 1000).ToString() + " seconds.\r\n";

            threadData.strResultMsg = threadData.strResultMsg + "Number of notifications: " + lNumberOfFNCNotifications;
            threadData.lResult = 0;

            ReleaseFNCObjects();
            return;
        }



        // This is a helper class used for passing data to the thread which is reading available FNC notifications..
        private class Helper_NotificationsThreadData
        {
            /// <summary>
            /// Properties are set by the constructor and by the worker thread, then read by the
            /// caller after the thread ends or times out.
            /// </summary>
            public string strProductGUID { get; set; }
            public string strRegisteredVersion { get; set; }
            public string strOutputFile { get; set; }
            public long lResult { get; set; }
            public string strResultMsg { get; set; }

            public Helper_NotificationsThreadData(string strGUID, string strVersion, string strOutput)
            {
                this.strProductGUID = strGUID;
                this.strRegisteredVersion = strVersion;
                this.strOutputFile = strOutput;
                // The result is -1 until the worker sets one. The caller returns -1 if the worker
                // never reaches a result.
                this.lResult = -1;
                this.strResultMsg = "";
            }
        }



        /* --- Event handlers for handling notification download events ---*/

        private static bool bEvent_FNCNotificationDownloadStarted = false;
        private static bool bEvent_FNCNotificationDownloadFinished = false;
        private static bool bEvent_FNCNotificationDownloadSuccessful = false;
        private static bool bEvent_FNCNotificationDownloadCancelling = false;
        private static Int32 bEvent_FNCNotificationDownloadCancelCounter = 0;
        private static bool bEvent_FNCNotificationDownloadCancelled = false;
        private static bool bEvent_FNCNotificationDownloadFailed = false;
        private static long lEvent_FNCNotificationDownloadResult = -1;
        /// <summary>
        /// This is the path of a file whose existence, checked on each progress event, requests
        /// cancellation of the download.
        /// </summary>
        private static string lEvent_FNCFNCNotificationDownloadCancelFile = "";

        private static FNCClient11Lib.USAgent m_oFNCAgent = null;
        private static FNCClient11Lib.NotificationCollection m_oNotifications = null;
        private static FNCClient11Lib.Notification m_oNotification = null;

        private static void FNCNotificationEvent_DownloadBegin()
        {
            bEvent_FNCNotificationDownloadStarted = true;
        }

        private static void FNCNotificationEvent_ProgressChanged(Int32 iBytes, Int32 iPercent, string strTransferRate, string strTimeRemaining)
        {
            if (File.Exists(lEvent_FNCFNCNotificationDownloadCancelFile))
            {
                // The cancelling flag makes sure CancelUpdate is requested only once, however many
                // progress events follow.
                if (!bEvent_FNCNotificationDownloadCancelling)
                {
                    if (m_oNotification != null)
                    {
                        bEvent_FNCNotificationDownloadCancelCounter = bEvent_FNCNotificationDownloadCancelCounter + 1;
                        bEvent_FNCNotificationDownloadCancelling = true;
                        m_oNotification.CancelUpdate();
                    }
                }
            }
            return;
        }

        private static void FNCNotificationEvent_DownloadComplete(Int32 iRetCode)
        {
            bEvent_FNCNotificationDownloadFinished = true;
            lEvent_FNCNotificationDownloadResult = iRetCode;

            // Only one of the successful, cancelled and failed flags is true after completion. 0
            // means success, and 0x80004004 (the COM E_ABORT result) means the download was
            // cancelled.
            if (lEvent_FNCNotificationDownloadResult == 0)
            {
                bEvent_FNCNotificationDownloadSuccessful = true;
                bEvent_FNCNotificationDownloadCancelled = false;
                bEvent_FNCNotificationDownloadFailed = false;
            }
            else if (lEvent_FNCNotificationDownloadResult == 0x80004004L)
            {
                bEvent_FNCNotificationDownloadSuccessful = false;
                bEvent_FNCNotificationDownloadCancelled = true;
                bEvent_FNCNotificationDownloadFailed = false;
            }
            else
            {
                bEvent_FNCNotificationDownloadSuccessful = false;
                bEvent_FNCNotificationDownloadCancelled = false;
                bEvent_FNCNotificationDownloadFailed = true;
            }

            return;
        }



        // --- Functions that can be called from InstallScript ---

        // Description: Determines whether Notification Service is enabled for a given product.
        //              See FNC documentaiton for additional information.
        //
        // Inputs:
        //          strProductGUID - GUID of the product for which to determine if Notification Service is enabled.
        //
        //          strErrorMsg - any error messages are returned here.
        //
        // Outputs: 
        //          Returns 1 (true) on success - Notification Service is enabled.
        //          Returns 0 (false) on success - Notification Service is not enabled.
        //          Returns -1 (false) if there were problems with the input parameters or if there were any exceptions.
        //
        public Int32 FNCClient_IsServiceEnabled(string strProductGUID, ref string strErrorMsg)
        {
            System.Boolean bResult = false;
            System.String strProductID = "";

            strProductID = this.Helper_FixInstallShieldString(strProductGUID);

            // The result has three states: 1 means enabled, 0 means disabled, and -1 means bad
            // input or an exception.
            if (String.IsNullOrEmpty(strProductID))
            {
                strErrorMsg = "Product GUID is not specified.";
                return -1;
            }

            if (!strProductID.StartsWith("{"))
            {
                strProductID = "{" + strProductID + "}";
            }

            try
            {
                FNCClient11Lib.USAgent oFNCAgent = (FNCClient11Lib.USAgent)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("B906071E-9281-44B9-BBDB-98893081D222")));
                stackFNCObjectsToRelease.Push(oFNCAgent);

                // The agent's answer is kept and returned only after the COM objects are released.
                bResult = oFNCAgent.IsServiceEnabled(strProductID);

            }
            catch (System.Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                ReleaseFNCObjects();
                return -1;
            }

            ReleaseFNCObjects();

            if (bResult)
            {
                return 1;
            }
            else
            {
                return 0;
            }
        }



        // Description: Called to enable or disable Notification Service for a product.
        //              See FNC documentation for additional information.
        //
        // Inputs:
        //           strProductGUID - GUID of the product for which to enable or disable Notification Service.
        //
        //           lEnable - Pass FNC_ENABLE_NOTIFICATION_SERVICE (1) to enable or FNC_DISABLE_NOTIFICATION_SERVICE (2) to disable.
        //
        //          strErrorMsg - any error messages are returned here.
        //          
        //
        // Outputs: 
        //           Returns 0 on success.
        //           Returns 1 if there were problems with inpu parameters.
        //           Returns 2 if there were exceptions.
        //
        public Int32 FNCClient_EnableService(string strProductGUID, Int64 lEnable, ref string strErrorMsg)
        {
            System.Boolean bEnable = false;
            System.String strProductID = "";

            strProductID = this.Helper_FixInstallShieldString(strProductGUID);

            if (String.IsNullOrEmpty(strProductID))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 1;
            }

            if (!strProductID.StartsWith("{"))
            {
                strProductID = "{" + strProductID + "}";
            }

            // Only 1 (enable) and 2 (disable) are accepted. Any other value is rejected before any
            // COM object is created.
            if (lEnable != 1 && lEnable != 2)
            {
                strErrorMsg = "Unsupported value in parameter - pass 1 to enable or 2 to disable.";
                return 1;
            }

            if (lEnable == 1)
            {
                bEnable = true;
            }
            else
            {
                bEnable = false;
            }

            try
            {
                FNCClient11Lib.USAgent oFNCAgent = (FNCClient11Lib.USAgent)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("B906071E-9281-44B9-BBDB-98893081D222")));
                stackFNCObjectsToRelease.Push(oFNCAgent);
                oFNCAgent.EnableService(strProductID, bEnable);

            }
            catch (System.Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                ReleaseFNCObjects();
                return 2;
            }

            ReleaseFNCObjects();
            // On success the message output carries a status text, not an error.
            if (bEnable)
            {
                strErrorMsg = "Service has been enabled.";
            }
            else
            {
                strErrorMsg = "Service has been disabled.";
            }

            return 0;
        }



        /* Description: Only for FNC 6.0.7 and above.
         *              Called to register a product to use notification service, if you install FNC Agent apart from FLEXnet Client.
         *              This function can also be used to set the notification server for a product if FNC Agent is running along with a component of FLEXnet Connect (FLEXnet Client in this case).
         *              
         *   Inputs:
         *           strProductGUID - GUID of the product being registered.
         *           
         *           strVersion - product version that need to be registered with FNC.
         *           
         *           strFNCServerURL - URL for notification server.
         *           
         *           strErrorMsg string object for receiving human-readable error or warning messages.
         *           
         *   Outputs:
         *           Will return 0 on success.
         *           Will return 1 if there was an error with the input data.
         *           Will return 2 if there were exceptions.
         */
        public Int32 FNCClient_RegisterProduct(string strProductGUID, string strVersion, string strFNCServerURL, ref string strErrorMsg)
        {
            System.String strProductID = "";
            System.String strProductVersion = "";
            System.String strNotificationServerURL = "";

            strProductID = this.Helper_FixInstallShieldString(strProductGUID);
            strProductVersion = this.Helper_FixInstallShieldString(strVersion);
            strNotificationServerURL = this.Helper_FixInstallShieldString(strFNCServerURL);

            if (String.IsNullOrEmpty(strProductID))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 1;
            }
            if (!strProductID.StartsWith("{"))
            {
                strProductID = "{" + strProductID + "}";
            }

            // The version and URL are checked only after the GUID, so the first missing input
            // decides the message.
            if (String.IsNullOrEmpty(strProductVersion))
            {
                strErrorMsg = "Product version is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strNotificationServerURL))
            {
                strErrorMsg = "FNC Server URL is not specified.";
                return 1;
            }

            try
            {
                FNCClient11Lib.USAgent oFNCAgent = (FNCClient11Lib.USAgent)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("B906071E-9281-44B9-BBDB-98893081D222")));
                stackFNCObjectsToRelease.Push(oFNCAgent);

                // Register must run before SetNotificationServerURL, so that the server URL is set
                // for a product that is already registered.
                oFNCAgent.Register(strProductID, strProductVersion, FNCClient11Lib.LanguageCode.English, "", "Default", true, "");

                oFNCAgent.SetNotificationServerURL(strProductID, strNotificationServerURL);
            }
            catch (Exception eRegisterProduct)
            {
                strErrorMsg = "Exception occurred: " + eRegisterProduct.ToString();
                ReleaseFNCObjects();
                return 2;
            }

            ReleaseFNCObjects();
            return 0;
        }



        /* Description: Called to allow a product to set a profile property with FNC.
         *              A product can set product profile properties using this function in order to pass user login names, license numbers, etc to FNC, which in turn may use it to build web URLs.
         *              If passed profile group already exists - it will be updated.
         *              
         *   Inputs:
         *          strProductGUID - product GUID.
         *          
         *          strGroupName - profile group name.
         *          
         *          strProperty - name of the profile property to set.
         *          
         *          strValue - value of the profile property.
         *          
         *          strErrorMsg string object for receiving human-readable error or warning messages.
         *          
         *   Outputs:
         *          Will return 0 on success.
         *          
         *          Will return 1 if there were any errors with the input data.
         *          
         *          Will return 2 if there were exceptions while attempting to set or upload the profile property.
         */
        public Int32 FNCClient_SetProductProfileProperty(string strProductGUID, string strGroupName, string strProperty, string strValue, ref string strErrorMsg)
        {
            System.String strProductID = "";
            System.String strProfileGroupName = "";
            System.String strProfileProperty = "";
            System.String strProfilePropertyValue = "";

            strProductID = this.Helper_FixInstallShieldString(strProductGUID);
            strProfileGroupName = this.Helper_FixInstallShieldString(strGroupName);
            strProfileProperty = this.Helper_FixInstallShieldString(strProperty);
            strProfilePropertyValue = this.Helper_FixInstallShieldString(strValue);

            if (String.IsNullOrEmpty(strProductID))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 1;
            }
            if (!strProductID.StartsWith("{"))
            {
                strProductID = "{" + strProductID + "}";
            }

            if (String.IsNullOrEmpty(strProfileGroupName))
            {
                strErrorMsg = "Profile group name is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strProfileProperty))
            {
                strErrorMsg = "Profile property name is not specified.";
                return 1;
            }

            // All four inputs are required, including the value. An empty value is rejected rather
            // than clearing the property.
            if (String.IsNullOrEmpty(strProfilePropertyValue))
            {
                strErrorMsg = "Property value is not specified.";
                return 1;
            }

            try
            {
                // This profile manager is not pushed on the release stack and is not released
                // here.
                FNCClient11Lib.ProfileMgr oProfileManager = (FNCClient11Lib.ProfileMgr)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("7D39C2C5-D11A-497F-9C9C-9573C0A6D87C")));

                // The group is added before the value is set. The upload then sends the whole
                // profile collection for the product.
                oProfileManager.AddGroup(strProductID, strProfileGroupName);

                oProfileManager.SetValue(strProductID, strProfileGroupName, strProfileProperty, strProfilePropertyValue);

                oProfileManager.UploadCollection(strProductID);
            }
            catch (Exception eSetProfileProperty)
            {
                // The text is appended to whatever the caller passed in, not written over it.
                strErrorMsg = strErrorMsg + "Exception occurred while attempting to set profile property: " + eSetProfileProperty.ToString();
                return 2;
            }

            return 0;
        }



        // Description: Gets all available notifications for a given product, which apply to given product version, and saves them to a file that has the format expected by Flexwelcome project.
        //
        // Inputs:
        //          strProductGUID - GUID of the product for which to get the notifications.
        //
        //          strVersionRegisteredWithFNCClient - product version as defined in the FNCNETProfile.xml file.
        //
        //          strOutputFile - full path to the output file.
        //
        //          lTimeout - The service automatically times out after 1 minute (default, minimum). You can increase that amount by passing in a larger value in seconds. Maximum value allowed: 1 hour (3600 seconds).
        //              
        // Outputs:
        //          Will return 0 on success.
        //
        //          Will return 1 if there are no new notifications.
        //
        //          Will return 2 on FNC Notification Server availability issues.
        //
        //          Will return 3 if product is not registered with FNC.
        //
        //          Will return 4 if product version specified is not registered with FNC.
        //
        //          Will return 5 if a timeout occurres while attempting to get notifications.
        //                                      
        //          Will return 11, 12 if there is an FNC exception.
        //          
        //          Will return 7-9 if input parameters are missing.
        //
        //          Will return 10 if the FNC Agent object could not be created.
        //                      
        //          Will return 13, 14 if there are problems saving the notifications to the output file.
        //
        public Int32 FNCClient_GetAllNotifications(string strProductGUID, string strVersionRegisteredWithFNCClient, string strOutputFile, Int64 lTimeout, ref string strErrorMsg)
        {
            System.String strProductId;
            System.String strVersion;
            System.String strOutputFileName;



            // Clean input parameters.
            // The current approach to dealing with InstallShield and InstallScript 
            // may result in some junk being added at the end of strings passed from InstallScript code.
            // This is a way to clean up (most of) that junk.
            strProductId = this.Helper_FixInstallShieldString(strProductGUID);
            strVersion = this.Helper_FixInstallShieldString(strVersionRegisteredWithFNCClient);
            strOutputFileName = this.Helper_FixInstallShieldString(strOutputFile);


            // Spawn FNCNotifications thread as we need to be able to timeout gracefully.
            Thread trdGetNotifications = new Thread(Helper_GetNotificationsThread);
            Helper_NotificationsThreadData threadDataGetNotifications = new Helper_NotificationsThreadData(strProductId, strVersion, strOutputFileName);

            // The timeout is clamped to 60 to 3600 seconds. For example, 0 becomes 60 and 7200
            // becomes 3600.
            if (lTimeout < 60)
            {
                // Min timeout is 1 minute.
                lTimeout = 60;
            }
            if (lTimeout > 3600)
            {
                // Max timeout is 1 hour.
                lTimeout = 60 * 60;
            }

            trdGetNotifications.Start(threadDataGetNotifications);
            // The thread is polled once a second, so the actual wait is rounded to whole seconds.
            while (lTimeout > 0 && trdGetNotifications.IsAlive)
            {
                Thread.Sleep(1 * 1000);
                lTimeout = lTimeout - 1;
            }

            // Stop FNC Notifications thread if timeout has expired.
            if (lTimeout <= 0)
            {
                // Abort ends the worker wherever it is. The output file may be partly written, and
                // pushed COM objects stay on the shared stack until the next release.
                trdGetNotifications.Abort();
                strErrorMsg = "Timeout expired.";
                return 5;
            }

            if (!String.IsNullOrEmpty(threadDataGetNotifications.strResultMsg))
            {
                strErrorMsg = threadDataGetNotifications.strResultMsg;
            }

            // Inputs are validated inside the worker, so missing inputs show up here as results 7
            // to 9.
            return (int)threadDataGetNotifications.lResult;
        }



        // Description: Logs a transaction to the FNC Server.
        //              In LiveConnect, this transaction shows in HealthMon server's telemetry log.
        //              The transaction can be uploaded to telemetry log using the FNCClient_UploadTransactions function.
        //              See FNC documentation (1256 InstrumentationMgr) for additional information about transactions and their groups.
        //
        // Inputs:
        //          strProductGUID - GUID of the product.
        //
        //          strGroup - can be user defined, generally, to group actions under, e.g. "Connectivity".
        //
        //          strAction - can be user defined, generally, to contain a reference to an action, e.g. "Bootstrapping"
        //
        //          strStage - One of these: {"Begin", "Start", "InProcess", "End", "Finish"}; any other value is logged as an unknown stage.
        //             Given an action, e.g. "Bootstrapping", the value of this parameter reflects the stage of that action.
        //
        //          strValue - user bins. Maximum length of this string is 256 characters.
        //            If it is longer than that - the string will be cut down to 255 characters.
        //
        //          strErrorMsg - any error messages are returned here.
        //
        // Outputs:
        //          Will return 0 on success.
        //
        //          Will return 1 if there is a problem with the input data.
        //          
        //          Will return 2 on exceptions while attempting to create InstrumentationMgr object.
        //
        //          Will return 3 exceptions while attempting to log the transaction.
        //          
        public Int32 FNCClient_LogTransaction(string strProductGUID, string strGroup, string strAction, string strStage, string strValue, ref string strErrorMsg)
        {
            System.String strProductId;
            System.String strTransactionGroup;
            System.String strTransactionAction;
            System.String strTransactionStage;
            System.String strTransactionValue;



            // Clean input parameters.
            // The current approach to dealing with InstallShield and InstallScript 
            // may result in some junk being added at the end of strings passed from InstallScript code.
            // This is a way to clean up (most of) that junk.
            strProductId = this.Helper_FixInstallShieldString(strProductGUID);
            strTransactionGroup = this.Helper_FixInstallShieldString(strGroup);
            strTransactionAction = this.Helper_FixInstallShieldString(strAction);
            strTransactionStage = this.Helper_FixInstallShieldString(strStage);
            strTransactionValue = this.Helper_FixInstallShieldString(strValue);



            // Check the product GUID first - it is mandatory.
            if (String.IsNullOrEmpty(strProductId))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 1;
            }
            if (!strProductId.StartsWith("{"))
            {
                strProductId = "{" + strProductId + "}";
            }

            // Only the action is required. Group and value may be empty after cleanup.
            if (String.IsNullOrEmpty(strTransactionAction))
            {
                strErrorMsg = "Action name is not specified.";
                return 1;
            }

            // Next, check if the group, action, and value contain %. If so, replace it with (percent).
            // The are sometimes used by FLEXnet, such as in Windows Installer notifications.
            if (strTransactionGroup.Contains('%'))
            {
                strTransactionGroup = strTransactionGroup.Replace("%", "(percent)");
            }
            if (strTransactionAction.Contains('%'))
            {
                strTransactionAction = strTransactionAction.Replace("%", "(percent)");
            }
            if (strTransactionValue.Contains('%'))
            {
                strTransactionValue = strTransactionValue.Replace("%", "(percent)");
            }

            // Next, check lengths of individual transaction items.
            if (strTransactionGroup.Length >= 100)
            {
                strTransactionGroup = strTransactionGroup.Substring(0, 99);
            }
            if (strTransactionAction.Length >= 100)
            {
                strTransactionAction = strTransactionAction.Substring(0, 99);
            }
            // 256 characters or more are cut to 255. For example, a 300-character value keeps its
            // first 255 characters.
            if (strTransactionValue.Length >= TELEMETRY_TRANSACTION_MAX_SIZE_DESCRIPTION)
            {
                strTransactionValue = strTransactionValue.Substring(0, 255);
            }



            FNCClient11Lib.InstrumentationMgr oInstrumentationManager;

            // Create Instrumentation Manager object.
            try
            {
                oInstrumentationManager = (FNCClient11Lib.InstrumentationMgr)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("11D3ED8F-3FA3-4642-8A03-BED919B50C2E")));
            }
            catch (Exception eInstantiateInstrumentationManager)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while attempting to create Instrumentation Manager object: " + eInstantiateInstrumentationManager.ToString();
                return 2;
            }

            // Log the transaction.
            try
            {
                // Stage names are compared case-insensitively. "Begin" and "Start" both map to
                // start, and "End" and "Finish" both map to end. Any other text, including empty,
                // is logged as unknown.
                if (String.Compare(strTransactionStage, "Begin", true) == 0 || String.Compare(strTransactionStage, "Start", true) == 0)
                {
                    oInstrumentationManager.LogTransaction(strProductId, strTransactionGroup, strTransactionAction, FNCClient11Lib.TStage.TSstart, strTransactionValue);
                }
                else if (String.Compare(strTransactionStage, "InProcess", true) == 0)
                {
                    oInstrumentationManager.LogTransaction(strProductId, strTransactionGroup, strTransactionAction, FNCClient11Lib.TStage.TSinprocess, strTransactionValue);
                }
                else if (String.Compare(strTransactionStage, "End", true) == 0 || String.Compare(strTransactionStage, "Finish", true) == 0)
                {
                    oInstrumentationManager.LogTransaction(strProductId, strTransactionGroup, strTransactionAction, FNCClient11Lib.TStage.TSend, strTransactionValue);
                }
                else
                {
                    oInstrumentationManager.LogTransaction(strProductId, strTransactionGroup, strTransactionAction, FNCClient11Lib.TStage.TSunknown, strTransactionValue);
                }
            }
            catch (Exception eLogTransaction)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while attempting to log transaction: " + eLogTransaction.ToString();
                return 3;
            }

            // The manager is released only on success. The early returns above skip this release.
            try
            {
                if (oInstrumentationManager != null)
                {
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oInstrumentationManager);
                }
            }
            catch
            {
            }


            return 0;
        }

        // Description: Called to upload all pending transaction data. If notification server is not available then no attempt will be made to upload the data.
        //              In LiveConnect, this transaction shows in HealthMon server's telemetry log.
        //              See FNC documentation (1256 InstrumentationMgr) for additional information.
        //
        // Inputs:
        //          strProductGUID - GUID of the product that is uploading the transactions.
        //
        //          strErrorMsg - any error messages are returned here.
        //
        // Outputs:
        //          Will return 0 on success.
        //
        //          Will return 1 on problems with notification server.
        //
        //          Will return 2 on input data issues.
        //
        //          Will return 3 on transaction upload exceptions.       
        //
        public Int32 FNCClient_UploadTransactions(string strProductGUID, ref string strErrorMsg)
        {
            string strProductId;
            FNCClient11Lib.InstrumentationMgr oInstrumentationManager = null;

            // Clean input parameters.
            // The current approach to dealing with InstallShield and InstallScript 
            // may result in some junk being added at the end of strings passed from InstallScript code.
            // This is a way to clean up (most of) that junk.
            strProductId = this.Helper_FixInstallShieldString(strProductGUID);

            if (String.IsNullOrEmpty(strProductId))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 2;
            }
            if (!strProductId.StartsWith("{"))
            {
                strProductId = "{" + strProductId + "}";
            }


            // If notification server is not avialable - don't bother trying to upload.
            try
            {
                // Any exception while checking the connection is swallowed, and the upload below
                // is still attempted.
                FNCClient11Lib.USAgent oFNCAgent = (FNCClient11Lib.USAgent)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("B906071E-9281-44B9-BBDB-98893081D222")));

                // When the agent reports no connection, the upload is skipped and result 1 is
                // returned.
                if (!oFNCAgent.IsConnectedToNotificationServer(strProductId))
                {
                    strErrorMsg = strErrorMsg + "FNC Notification Server is not available.";

                    try
                    {
                        if (oFNCAgent != null)
                        {
                            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oFNCAgent);
                        }
                    }
                    catch
                    {
                    }
                    return 1;
                }

                try
                {
                    if (oFNCAgent != null)
                    {
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oFNCAgent);
                    }
                }
                catch
                {
                }

            }
            catch
            {
            }



            // Create Instrumentation Manager object.
            try
            {
                oInstrumentationManager = (FNCClient11Lib.InstrumentationMgr)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("11D3ED8F-3FA3-4642-8A03-BED919B50C2E")));
                oInstrumentationManager.UploadTransactions(strProductId);
            }
            catch (System.Exception e)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while attempting to upload transactions: " + e.ToString();
                return 3;
            }
            finally
            {
                // The finally block releases the manager on both the success path and the
                // exception path.
                try
                {
                    if (oInstrumentationManager != null)
                    {
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oInstrumentationManager);
                    }
                }
                catch
                {
                }
            }



            // At this point, everything is complete.
            return 0;
        }



        /* Description: Called to log transactions from transaction log file, and upload it
         *              if so specified.
         *              In LiveConnect, this transaction shows in HealthMon server's telemetry log.
         *              
         *   File format assumptions: the transaction items in the input file must be laid out like so:
         *   
         *                       <Transaction>
         *                           <Group>Group Name</Group>
         *                           <Action>Action</Action>
         *                           <Stage>Begin/Start|InProcess/InProgress|End/Finish</Stage>
         *                           <Value>Value</Value>
         *                       </Transaction>
         *                       
         *                       The root node can be named anything.
         *                       Each transaction must be defined in it's own node that wraps the tags as shown.
         *                       Tag names are customizible, but the tag position relative to other tags is not.
         *                       Tags cannot be nested under the sub items, i.e. <Transaction><Group>...</Group><Action>...</Action><Stage>...</Stage><Value>...</Value></Transaction>.
         *                             
         *   Inputs:
         *           strProductGUID - GUID of the product that is uploading the transactions.
         *
         *           lUpload - pass 1 to upload, pass 0 to only log the transactions.
         *
         *           strSourceXmlFile - path to the file to read data from.
         *
         *           strXmlNamespace - Namespace of the XML file being potentially queried by strTransactionXPath.
         *              If XML has no namespace then pass in empty string.
         *
         *           strTransactionXPath - full XPath of the XML node that contains the transaction items.
         *              If there are multiple nodes with the defined path then all contained transactions will be processed.
         *              If namespace is specified then XPath must pass a valid path to a named node.
         *              If namespace is not specified then default namespace is assumed and it must not be included in XPath.
         *
         *           strGroupNode - name of the node that contains the group name.
         *
         *           strActionNode - name of the node that contains the Action name.
         *
         *           strStageNode - name of the node that contains the Stage name.
         *              If this parameter is empty string - the 'Start' stage is used for all transactions.
         *
         *           strValueNode - name of the node that contains the Value.
         *
         *           lNumTransactionsProcessed - Number of transactions that were successfully logged.
         *
         *           lNumTransactionsFailed - Number of transactions that failed to be logged.           
         *          
         *           strErrorMsg - any error messages are returned here.
         *
         *   Outputs:
         *           Will return 0 on success.
         *
         *           Will return 1 on notification server availability issues or other failures, for uploads.
         *
         *           Will return 2 on invalid input.
         *
         *           Will return 3 if input file is not valid UTF-8 XML format.
         *
         *           Will return 4 if there were problems reading the input file.
         *
         *           Will return 5 if XML parsing fails.
         *
         *           Will return 6 if specified namespace and paths do not exist in the XML file.
         *
         *           Will return 7 if Instrumentation Manager object cannot be instantiated.
         *
         *           Will return 8 if it couldn't log any of the transactions because the transaction data is in wrong format in the input file.
         */
        public Int32 FNCClient_LogAndUploadTransactionsFromXmlFile(
            string strProductGUID,
            Int64 lUpload, 
            string strSourceXmlFile, string strXmlNamespace, string strTransactionXPath, string strGroupNode, string strActionNode, string strStageNode, string strValueNode, 
            ref Int64 lNumTransactionsProcessed, ref Int64 lNumTransactionsFailed,  
            ref string strErrorMsg)
        {
            System.Boolean bUpload;
            System.String strProductId;
            System.String strXmlFile;
            System.String strXmlNsPrefix;
            System.String strXmlNs;
            System.String strXmlXPath;
            System.String strXmlTransactionGroupTag;
            System.String strXmlTransactionActionTag;
            System.String strXmlTransactionStageTag;
            System.String strXmlTransactionValueTag;

            System.String strXmlContent = "";
            XmlDocument xmlDoc;
            XmlNamespaceManager nsMgr;
            XmlNodeList xmlTransactions;
            System.Int32 iManualQAResults;
            FNCClient11Lib.InstrumentationMgr oInstrumentationManager;



            // Check parameters.
            lNumTransactionsProcessed = 0;
            lNumTransactionsFailed = 0;
            iManualQAResults = 0;
            strXmlNsPrefix = "nsprefix";


            // Clean input parameters.
            // The current approach to dealing with InstallShield and InstallScript 
            // may result in some junk being added at the end of strings passed from InstallScript code.
            // This is a way to clean up (most of) that junk.
            strProductId = this.Helper_FixInstallShieldString(strProductGUID);
            strXmlFile = this.Helper_FixInstallShieldString(strSourceXmlFile);
            strXmlNs = this.Helper_FixInstallShieldString(strXmlNamespace);
            strXmlXPath = this.Helper_FixInstallShieldString(strTransactionXPath);
            strXmlTransactionGroupTag = this.Helper_FixInstallShieldString(strGroupNode);
            strXmlTransactionActionTag = this.Helper_FixInstallShieldString(strActionNode);
            strXmlTransactionStageTag = this.Helper_FixInstallShieldString(strStageNode);
            strXmlTransactionValueTag = this.Helper_FixInstallShieldString(strValueNode);

            // Make sure product GUID is specified.
            if (String.IsNullOrEmpty(strProductId))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 2;
            }
            if (!strProductId.StartsWith("{"))
            {
                strProductId = "{" + strProductId + "}";
            }

            // Make sure we are given a file to work with.
            if (String.IsNullOrEmpty(strXmlFile))
            {
                strErrorMsg = "Source XML file is not specified.";
                return 2;
            }

            // Make sure we know the node info for reading the XML transaction item values.
            if (String.IsNullOrEmpty(strXmlXPath) || String.IsNullOrEmpty(strXmlTransactionGroupTag) || String.IsNullOrEmpty(strXmlTransactionActionTag)
                || String.IsNullOrEmpty(strXmlTransactionValueTag))
            {
                strErrorMsg = "Source XML node info is not specified.";
                return 2;
            }


            // Initialize other variables.
            strErrorMsg = "";
            // Only 1 requests an upload. Any other value just logs.
            if (lUpload == 1)
            {
                bUpload = true;
            }
            else
            {
                bUpload = false;
            }

            // A leading "/" makes the path absolute. With a namespace, that slash is dropped again
            // by Helper_AddPrefixToTokens and replaced by "descendant::".
            if (!strXmlXPath.StartsWith("/"))
            {
                strXmlXPath = "/" + strXmlXPath;
            }


            // Read XML source file.
            try
            {
                // The second argument enables encoding detection from a byte order mark. Without a
                // byte order mark the reader keeps its UTF-8 default. The encoding check below
                // therefore runs only after ReadToEnd has detected the encoding.
                StreamReader srXmlSourceFile = new StreamReader(strXmlFile, true);

                strXmlContent = srXmlSourceFile.ReadToEnd();
                // A file that is empty or only whitespace counts as success with nothing logged.
                // This happens before the encoding check.
                if (String.IsNullOrWhiteSpace(strXmlContent))
                {
                    // No data in the file. This is not really a failure.
                    lNumTransactionsProcessed = 0;
                    lNumTransactionsFailed = 0;
                    strErrorMsg = "The file is empty. No transaction items to upload.";

                    srXmlSourceFile.Close();
                    return 0;
                }

                if (srXmlSourceFile.CurrentEncoding.EncodingName != System.Text.Encoding.UTF8.EncodingName)
                {
                    strErrorMsg = "The specified XML file is not in UTF-8 format.";
                    srXmlSourceFile.Close();
                    return 3;
                }

                srXmlSourceFile.Close();
            }
            catch (Exception eReadSourceFile)
            {
                strErrorMsg = "Failed to read the XML file: " + eReadSourceFile.ToString();
                return 4;
            }

            try
            {
                // Load the XML source file.
                xmlDoc = new XmlDocument();
                // With no resolver, external DTDs and entities referenced by the file are not
                // fetched.
                xmlDoc.XmlResolver = null;
                xmlDoc.LoadXml(strXmlContent);

                nsMgr = new XmlNamespaceManager(xmlDoc.NameTable);

                // Add namespace, if passed in.
                if (strXmlNs.Length > 0)
                {
                    // The namespace is bound to the fixed prefix "nsprefix". Every XPath step is
                    // rewritten to use this prefix.
                    nsMgr.AddNamespace(strXmlNsPrefix, strXmlNs);
                }
            }
            catch (System.Exception eLoadXMLData)
            {
                strErrorMsg = "Exception occurred while parsing XML data: " + eLoadXMLData.ToString();
                return 5;
            }

            // Find transaction nodes.
            try
            {
                // Select all nodes with specified XPath.
                // 
                // If namespace is specified then XPath must pass a valid path to a named node.
                // Also, all the nodes will have to have the namespace prepended. 
                // This function fails miserably otherwise.
                // 
                // If namespace is not specified then default namespace is assumed and it must not be included in XPath.


                if (strXmlNs.Length > 0)
                {
                    // Append namespace to the xpath elements.
                    System.String strXPath = Helper_AddPrefixToTokens(strXmlXPath, '/', strXmlNsPrefix + ":");

                    // For example, "/Log/Transaction" becomes
                    // "descendant::nsprefix:Log/nsprefix:Transaction". Its first step matches at
                    // any depth in the document, including the document element.
                    xmlTransactions = xmlDoc.SelectNodes("descendant::" + strXPath, nsMgr);
                }
                else
                {
                    // Without a namespace, the absolute path is evaluated as given, and names with
                    // a default namespace will not match.
                    xmlTransactions = xmlDoc.DocumentElement.SelectNodes(strXmlXPath);
                }

            }
            catch (Exception eSelectNodes)
            {
                strErrorMsg = "Xml parsing error: " + eSelectNodes.ToString();
                return 6;
            }

            if (xmlTransactions == null)
            {
                strErrorMsg = "Xml parsing error: no nodes matching '" + strXmlXPath + "' were found.";
                return 6;
            }
            if (xmlTransactions.Count == 0)
            {
                strErrorMsg = "No nodes matching '" + strXmlXPath + "' were found.";
                return 6;
            }

            // Get an Instrumentation Manager Object.
            try
            {
                oInstrumentationManager = (FNCClient11Lib.InstrumentationMgr)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("11D3ED8F-3FA3-4642-8A03-BED919B50C2E")));
            }
            catch (Exception eFNCInstrumentationManagerObject)
            {
                strErrorMsg = "Exception occurred while attempting to create Instrumentation Manager object: " + eFNCInstrumentationManagerObject.ToString();
                return 7;
            }


            // Traverse the XmlNodeList objects and extract group, action and value from the nodes.
            foreach (System.Xml.XmlNode xmlNode in xmlTransactions)
            {
                System.Xml.XmlNodeList xmlNodes;
                System.String strGroup = "";
                System.String strAction = "";
                System.String strValue = "";
                // The stage defaults to start. It stays start if the stage tag is not set, the
                // element is missing, or its text matches no known name.
                FNCClient11Lib.TStage lStage = FNCClient11Lib.TStage.TSstart;



                xmlNodes = xmlNode.ChildNodes;

                // Traverse elements under the transaction node.
                foreach (System.Xml.XmlNode xmlTransactionElement in xmlNodes)
                {
                    // Child elements are matched by local name, ignoring case and any namespace.
                    // If a name repeats, the last element wins. One element can fill more than one
                    // field if tag names coincide.
                    if (String.Compare(xmlTransactionElement.LocalName, strXmlTransactionGroupTag, true) == 0)
                    {
                        // This element is the transaction group.
                        strGroup = xmlTransactionElement.InnerText;
                    }
                    if (String.Compare(xmlTransactionElement.LocalName, strXmlTransactionActionTag, true) == 0)
                    {
                        // This element is the transaction action.
                        strAction = xmlTransactionElement.InnerText;
                    }
                    if (strXmlTransactionStageTag.Length > 0)
                    {
                        if (String.Compare(xmlTransactionElement.LocalName, strXmlTransactionStageTag, true) == 0)
                        {
                            // This element is the transaction stage.
                            if (String.Compare(xmlTransactionElement.InnerText, "InProgress", true) == 0
                                || String.Compare(xmlTransactionElement.InnerText, "In Progress", true) == 0
                                || String.Compare(xmlTransactionElement.InnerText, "InProcess", true) == 0
                                || String.Compare(xmlTransactionElement.InnerText, "In Process", true) == 0)
                            {
                                lStage = FNCClient11Lib.TStage.TSinprocess;
                            }
                            if (String.Compare(xmlTransactionElement.InnerText, "End", true) == 0
                                || String.Compare(xmlTransactionElement.InnerText, "Finish", true) == 0
                                || String.Compare(xmlTransactionElement.InnerText, "Finished", true) == 0)
                            {
                                lStage = FNCClient11Lib.TStage.TSend;
                            }
                        }
                    }
                    if (String.Compare(xmlTransactionElement.LocalName, strXmlTransactionValueTag, true) == 0)
                    {
                        // This element is the transaction value.
                        strValue = xmlTransactionElement.InnerText;
                    }
                }

                // Make sure that group, action and value are not empty.
                if (String.IsNullOrEmpty(strGroup) 
                    || String.IsNullOrEmpty(strAction) 
                    || String.IsNullOrEmpty(strValue))
                {
                    // The node did not contain all required elements.
                    iManualQAResults = iManualQAResults + 1;
                    lNumTransactionsFailed = lNumTransactionsFailed + 1;
                }
                else
                {
                    // Next, check lengths of individual transaction items.
                    if (strGroup.Length >= 100)
                    {
                        strGroup = strGroup.Substring(0, 99);
                    }
                    if (strAction.Length >= 100)
                    {
                        strAction = strAction.Substring(0, 99);
                    }
                    if (strValue.Length >= TELEMETRY_TRANSACTION_MAX_SIZE_DESCRIPTION)
                    {
                        strValue = strValue.Substring(0, 255);
                    }

                    try
                    {
                        oInstrumentationManager.LogTransaction(strProductId, strGroup, strAction, lStage, strValue);
                        lNumTransactionsProcessed = lNumTransactionsProcessed + 1;

                        // Only the first 20 logged transactions are listed in the message. A
                        // single note marks the cut-off at the 21st.
                        if (lNumTransactionsProcessed <= 20)
                        {
                            strErrorMsg = strErrorMsg + "\r\nGroup: '" + strGroup + "', action: '" + strAction + "', value: '" + strValue + "'";
                        }
                        if (lNumTransactionsProcessed == 21)
                        {
                            strErrorMsg = strErrorMsg + "\r\nNot showing transaction above count 20.";
                        }

                        // Give FNC a moment to breathe. This is required when logging lots of transactions at once.
                        Thread.Sleep(10);
                    }
                    catch
                    {
                        lNumTransactionsFailed = lNumTransactionsFailed + 1;
                    }
                }
            }

            try
            {
                if (oInstrumentationManager != null)
                {
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oInstrumentationManager);
                }
            }
            catch
            {
            }

            if (iManualQAResults == 0)
            {
                strErrorMsg = strErrorMsg + "\r\nFound " + xmlTransactions.Count + " transaction items. All items contained required data.";
            }
            else
            {
                strErrorMsg = strErrorMsg + "\r\nFound " + xmlTransactions.Count + " transaction items. " + iManualQAResults + " items did not contain required data.";
            }
            // Result 8 is returned when no transaction was logged at all, and the upload is then
            // skipped even if it was requested.
            if (lNumTransactionsProcessed == 0)
            {
                // We did not succeed to log a single transaction. Maybe the file had wrong data in it, in which case the lStage value would not have been valid.
                strErrorMsg = strErrorMsg + "\r\nFailed to log all " + lNumTransactionsFailed + " transactions.";
                return 8;
            }
            else if (lNumTransactionsFailed == 0)
            {
                strErrorMsg = strErrorMsg + "\r\nSuccessfully logged all " + lNumTransactionsProcessed + " transaction(s).";
            }
            else
            {
                strErrorMsg = strErrorMsg + "\r\nSuccessfully logged " + lNumTransactionsProcessed + " transaction(s). Failed to log " + lNumTransactionsFailed + " transaction(s).";
            }

            // If we didn't fail from the start and upload was requested - upload the transactions.
            if (!bUpload)
            {
                strErrorMsg = strErrorMsg + "\r\nSkipped upload.";
                return 0;
            }


            System.String strDummy = "";
            // The upload's own message is collected separately and appended only on failure. A
            // successful upload adds a fixed line instead.
            if (this.FNCClient_UploadTransactions(strProductId, ref strDummy) != 0)
            {
                strErrorMsg = strErrorMsg + "\r\nFailed to upload the transactions: " + strDummy;
                return 1;
            }
            else
            {
                strErrorMsg = strErrorMsg + "\r\nSuccessfully uploaded all transactions.";
            }

            return 0;
        }



        /* Description: Called to create a user profile for FNC.
         *              This is needed when FNC Agent is not initialized from an Administrator account.
         *              
         *   Inputs:
         *          strProductGUID - GUID of the product that requires FNC Agent user profile to be created.
         *          
         *          strErrorMsg - any error messages are returned here.
         *          
         *   Outputs:
         *          Will return 0 on success. A failed upload of the changed profile is only reported in strErrorMsg.
         *          
         *          Will return 1 if there were input data issues.
         *          
         *          Will return 2 if the function was unable to create the user profile folder.
         *          
         *          Will return 3 if profile manager object could not be created.
         *          
         *          Will return 4 if there were exceptions while attempting to set a profile property.
         *          
         *   Exceptions:
         *          The following exception handler must be added to the calling code:
         *          
         *              on ERROR_PROFILEALREADYEXISTS:
         *              begin
         *                  FLEXnetConnect_LogMessageToFile("FNC.log", "FNC Agent user profile already exists: " + strErr, LOGMESSAGE_INFO); 
         *                  return 0;
         *              end;
         */
        public Int32 FNCClient_CreateUserProfile(string strProductGUID, ref string strErrorMsg)
        {
            System.String strProductId = "";
            System.String strWindowsUser = "";
            System.String strWindowsUserOnly = "";
            System.String strWindowsUserSid = "";



            // Clean input parameters.
            // The current approach to dealing with InstallShield and InstallScript 
            // may result in some junk being added at the end of strings passed from InstallScript code.
            // This is a way to clean up (most of) that junk.
            strProductId = this.Helper_FixInstallShieldString(strProductGUID);

            if (String.IsNullOrEmpty(strProductId))
            {
                strErrorMsg = "Product GUID is not specified.";
                return 1;
            }
            if (!strProductId.StartsWith("{"))
            {
                strProductId = "{" + strProductId + "}";
            }

            // The message is reset after input validation, so it carries only this run's progress
            // log.
            strErrorMsg = "";



            // Get Windows user name info.
            try
            {
                System.Security.Principal.WindowsIdentity oCurrentWindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent();

                // This may be DOMAIN\UserName, for example.
                strWindowsUser = oCurrentWindowsIdentity.Name;
                if (String.IsNullOrEmpty(strWindowsUser))
                {
                    strWindowsUser = "";
                }
                else
                {
                    if (strWindowsUser.Contains('\\'))
                    {
                        strWindowsUserOnly = strWindowsUser.Substring(strWindowsUser.LastIndexOf('\\') + 1);
                    }
                    else
                    {
                        strWindowsUserOnly = strWindowsUser;
                    }
                }


                // Get Windows user SID.
                strWindowsUserSid = oCurrentWindowsIdentity.User.ToString();
                if (String.IsNullOrEmpty(strWindowsUserSid))
                {
                    strWindowsUserSid = "";
                }
            }
            catch (System.Exception eGetSid)
            {
                strErrorMsg = strErrorMsg + "Failed to get Windows account info: " + eGetSid.ToString() + System.Environment.NewLine;
            }

            // First, create user's profile folder. This method is called when Windows account is not logged in,
            // thus user profile may not exist for them. The Profile Manager object will fail if profile doesn't exist.
            try
            {
                string strAppData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);

                // Well, we have to hardcode "FLEXnet" here because FNC does not export a constant variable holding that string.

                strErrorMsg = strErrorMsg + "%APPDATA% dir: '" + strAppData + "'" + System.Environment.NewLine;

                string strUserFNCSubFolder;

                // FLEXnet\Connect\Database is created one level at a time, and each step is
                // recorded in the message.
                strUserFNCSubFolder = System.IO.Path.Combine(strAppData, "FLEXnet");
                if (!System.IO.Directory.Exists(strUserFNCSubFolder))
                {
                    strErrorMsg = strErrorMsg + "Creating '" + strUserFNCSubFolder + "'..." + System.Environment.NewLine;
                    System.IO.Directory.CreateDirectory(strUserFNCSubFolder);
                }

                strUserFNCSubFolder = System.IO.Path.Combine(strUserFNCSubFolder, "Connect");
                if (!System.IO.Directory.Exists(strUserFNCSubFolder))
                {
                    strErrorMsg = strErrorMsg + "Creating '" + strUserFNCSubFolder + "'..." + System.Environment.NewLine;
                    System.IO.Directory.CreateDirectory(strUserFNCSubFolder);
                }

                strUserFNCSubFolder = System.IO.Path.Combine(strUserFNCSubFolder, "Database");
                if (!System.IO.Directory.Exists(strUserFNCSubFolder))
                {
                    strErrorMsg = strErrorMsg + "Creating '" + strUserFNCSubFolder + "'..." + System.Environment.NewLine;
                    System.IO.Directory.CreateDirectory(strUserFNCSubFolder);
                }
                else
                {
                    strErrorMsg = strErrorMsg + "'" + strUserFNCSubFolder + "' already exists." + System.Environment.NewLine;
                }


                // InstallShield x64 project's resulting msi contains %APPDATA% folder for Default user. Need to create profile subfolders for the Windows user as well.
                if (!String.IsNullOrEmpty(strWindowsUserOnly) && !strAppData.Contains("\\" + strWindowsUserOnly + "\\") && strAppData.Contains("\\Default\\"))
                {
                    strAppData = strAppData.Replace("Default", strWindowsUserOnly);

                    strUserFNCSubFolder = System.IO.Path.Combine(strAppData, "FLEXnet");
                    if (!System.IO.Directory.Exists(strUserFNCSubFolder))
                    {
                        strErrorMsg = strErrorMsg + "Creating '" + strUserFNCSubFolder + "'..." + System.Environment.NewLine;
                        System.IO.Directory.CreateDirectory(strUserFNCSubFolder);
                    }

                    strUserFNCSubFolder = System.IO.Path.Combine(strUserFNCSubFolder, "Connect");
                    if (!System.IO.Directory.Exists(strUserFNCSubFolder))
                    {
                        strErrorMsg = strErrorMsg + "Creating '" + strUserFNCSubFolder + "'..." + System.Environment.NewLine;
                        System.IO.Directory.CreateDirectory(strUserFNCSubFolder);
                    }

                    strUserFNCSubFolder = System.IO.Path.Combine(strUserFNCSubFolder, "Database");
                    if (!System.IO.Directory.Exists(strUserFNCSubFolder))
                    {
                        strErrorMsg = strErrorMsg + "Creating '" + strUserFNCSubFolder + "'..." + System.Environment.NewLine;
                        System.IO.Directory.CreateDirectory(strUserFNCSubFolder);
                    }
                    else
                    {
                        strErrorMsg = strErrorMsg + "'" + strUserFNCSubFolder + "' already exists." + System.Environment.NewLine;
                    }
                }
            }
            catch (System.Exception eCreateUserProfile)
            {
                strErrorMsg = strErrorMsg + "Failed to create FNC Agent's user profile folder: " + eCreateUserProfile.ToString();
                return 2;
            }


            // Next, set the user profile property.
            FNCClient11Lib.ProfileMgr oProfileManager;

            try
            {
                oProfileManager = (FNCClient11Lib.ProfileMgr)Activator.CreateInstance(Marshal.GetTypeFromCLSID(new Guid("7D39C2C5-D11A-497F-9C9C-9573C0A6D87C")));

                // A null profile manager gives result 3. An exception from creating it is caught
                // below and gives result 4.
                if (oProfileManager == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to initialize Profile Manager object.";
                    return 3;
                }

                // Empty name or SID values are replaced with "Default", so SetValue never gets an
                // empty property name or value.
                if (String.IsNullOrEmpty(strWindowsUser))
                {
                    strWindowsUser = "Default";
                }
                if (String.IsNullOrEmpty(strWindowsUserSid))
                {
                    strWindowsUserSid = "Default";
                }

                // The value is set with an empty group name, the account name as the property, and
                // the SID as the value.
                oProfileManager.SetValue(strProductId, "", strWindowsUser, strWindowsUserSid);
                strErrorMsg = strErrorMsg + "Successfully set profile property." + System.Environment.NewLine;

            }
            catch (Exception eSetProfileProperty)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while attempting to configure user profile: " + eSetProfileProperty.ToString();
                return 4;
            }
            
            try
            {
                // An upload failure is only recorded in the message. The method still returns 0.
                oProfileManager.UploadCollection(strProductId);
                strErrorMsg = strErrorMsg + "Successfully uploaded profile collection." + System.Environment.NewLine;
            }
            catch (System.Exception eUploadProfile)
            {
                strErrorMsg = strErrorMsg + "Exception occurred while attempting to upload user profile: " + eUploadProfile.ToString();
            }

            try
            {
                if (oProfileManager != null)
                {
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oProfileManager);
                }
            }
            catch
            {
            }

            return 0;
        }
    }
}

using System;
using System.IO;
using System.Xml;
using System.Text;

namespace Priveren.InstallUtilsNoUI
    {

    /// <summary>
    /// This class provides methods to perform XML manipulation activities
    /// </summary>
    public class XMLUtils
        {
        /// <summary>
        /// Helper method that returns a string - Install Shield passes empty string into DLL method as 
        /// NUL (char 0) or empty string if an empty string is passed to a method. This additional step
        /// identifies each type of "empty" and ensures that an empty string is returned to the 
        /// caller.
        /// </summary>
        /// <param name="strInstallShieldString">the NUL string</param>
        private string Helper_FixInstallShieldString(string strInstallShieldString)
            {
            // Check for null or empty string return it
            if (strInstallShieldString == null)
                return "";
            // A NUL in the first position counts as empty, so the caller's "empty" marker is never
            // passed on as a one-character string.
            if (strInstallShieldString.Length == 0)
                return "";

            // InstallShield may match NULL OR empty string with chr(0)
            if (strInstallShieldString[0] == (Char)(0))
                return "";

            // Copies characters up to the first NUL and drops the rest. For example, "abc\0xyz"
            // becomes "abc".
            StringBuilder sbFixedInstallShieldString = new StringBuilder();
            foreach (Char check in strInstallShieldString)
                {
                // build string until NUL (char 0) - Null terminator
                if (check == (char)(0))
                    break;

                sbFixedInstallShieldString.AppendFormat("{0}", check);
                }

            // Never returns null, so callers can read .Length on the result without a null check.
            return sbFixedInstallShieldString.ToString();
            }

    
        /// <summary>
        /// Parses input space separated string of XPath tokens and adds a prefix to each token
        /// </summary>
        /// <param name="strTokenString"></param>
        /// <param name="cSeparator"></param>
        /// <param name="strPrefix"></param>
        /// <returns>XPath query with added prefixes</returns>
        public static string Helper_AddPrefixToTokens(string strTokenString, char cSeparator, string strPrefix)
            {

            // A null or empty prefix returns the input unchanged, which may be null.
            if (strPrefix == null) return strTokenString;       // nothing to change
            if (strPrefix.Length == 0) return strTokenString;   // nothing to change
            // A null or empty token string returns the bare prefix.
            if (strTokenString == null) return strPrefix;       // nothing else to do
            if (strTokenString.Length == 0) return strPrefix;   // nothing else to do

            string strToken;
            string strReturnToken = "";
            char[] acChars = new char[1];
            acChars[0] = cSeparator;
            // RemoveEmptyEntries drops the empty token before a leading slash and any produced by
            // "//". So "/a/b" with prefix "nsprefix:" gives "nsprefix:a/nsprefix:b", and the
            // leading slash is lost.
            string[] acTokens = strTokenString.Split(acChars, StringSplitOptions.RemoveEmptyEntries);
            foreach (string strTokenI in acTokens)
                {
                // The separator goes only between tokens, never at the start or end.
                if (strReturnToken.Length > 0)
                    strReturnToken = strReturnToken + cSeparator;
                strToken = strPrefix + strTokenI;
                strReturnToken = strReturnToken + strToken;
                }

            return strReturnToken;
            }

        /// <summary>
        /// Escapes the five XML special characters. When bReverseFirst is true, existing entities
        /// are decoded first, so text that is already escaped is not escaped twice. For example,
        /// "a&amp;lt;b" stays "a&amp;lt;b" rather than becoming "a&amp;amp;lt;b". Null or empty
        /// input returns "".
        /// </summary>
        public static string XMLEscapeSpecialChars(string strString, bool bReverseFirst)
            {
            string strFixedStr = strString;
            if (String.IsNullOrEmpty(strString))
                return "";

            if (bReverseFirst)
                {
                strFixedStr = strString.Replace("&lt;", "<");
                strFixedStr = strFixedStr.Replace("&gt;", ">");
                strFixedStr = strFixedStr.Replace("&quot;", "\"");
                strFixedStr = strFixedStr.Replace("&apos;", "'");
                // "&amp;" is decoded last, so "&amp;lt;" becomes the literal text "&lt;" and not
                // "<".
                strFixedStr = strFixedStr.Replace("&amp;", "&");
                }
            // "&" must be escaped first; otherwise the "&" in entities added by the next lines
            // would be escaped again.
            strFixedStr = strFixedStr.Replace("&", "&amp;");
            strFixedStr = strFixedStr.Replace("<", "&lt;");
            strFixedStr = strFixedStr.Replace(">", "&gt;");
            strFixedStr = strFixedStr.Replace("\"", "&quot;");
            strFixedStr = strFixedStr.Replace("'", "&apos;");

            return strFixedStr;
            }

        /// <summary>
        /// Returns 0 on success, 1 for missing input, 2 for read or encoding failure, 3 for parse
        /// failure, 4 for a failed or empty node search and 5 when listing attributes fails. On
        /// success strProperties holds one "[nodeName]" line per match followed by one "name=value"
        /// line per attribute, and strErrorMsg holds a summary.
        /// </summary>
        public Int32 XMLGetNodeProperties(
          string strXmlFile,
          string strNamespace,
          string strXPath,
          ref string strProperties,
          ref string strErrorMsg)
            {
            // Manipulate the input strings extracted from Install Shield
            // InstallShield converts empty string ("") to CHR(0)
            string strXmlFileF = Helper_FixInstallShieldString(strXmlFile);
            string strNamespaceF = Helper_FixInstallShieldString(strNamespace);
            string strXPathF = Helper_FixInstallShieldString(strXPath);


            string strXmlContent;
            // The prefix must not be empty. XPath never applies a default namespace, so namespaced
            // nodes can only be matched through a real prefix.
            string strPrefixNs = "nsprefix";// NOT EMPTY
            string strFinalXPath = "";

            // Validate input
            if ((strXmlFileF == null) || (strXmlFileF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: the XML file is not specified.";
                return 1;
                }

            if ((strXPathF == null) || (strXPathF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: XPath is not specified.";
                return 1;
                }

            // node search works better if query starts with root - ensure slash found as first char
            if (!strXPathF.StartsWith("/"))
                {
                // For example, "config/item" becomes "/config/item" before it is used.
                strXPathF = "/" + strXPathF;
                }

            try
                {
                // With byte-order-mark detection on, a file without a BOM is read as UTF-8 and
                // passes the check below.
                StreamReader srXmlReader = new StreamReader(strXmlFileF, true);
                strXmlContent = srXmlReader.ReadToEnd();

                // now check the detected encoding matches what we require
                if (srXmlReader.CurrentEncoding.EncodingName != Encoding.UTF8.EncodingName &&
                    srXmlReader.CurrentEncoding.EncodingName != Encoding.Unicode.EncodingName)
                    {
                    strErrorMsg = "The specified XML file is not in a supported character-encoding format. Supported formats: UTF-8, Unicode";
                    srXmlReader.Close();
                    return 2;
                    }

                srXmlReader.Close();
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while reading the XML file: " + e.ToString();
                return 2;
                }

            // parse xml from string

            XmlDocument doc;
            XmlNamespaceManager nsmgr;
            try
                {
                doc = new XmlDocument();
                // No resolver is set, so external DTDs and entities are not fetched while parsing.
                doc.XmlResolver = null;
                // The content is parsed from a string that has already been decoded, so the
                // encoding declaration in the XML does not affect decoding.
                doc.LoadXml(strXmlContent);
                nsmgr = new XmlNamespaceManager(doc.NameTable);
                // The prefix is registered only when a namespace is given, and the queries below
                // use it only in that case.
                if (strNamespaceF.Length > 0)
                    {
                    nsmgr.AddNamespace(strPrefixNs, strNamespaceF);
                    }
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while parsing XML data: " + e.ToString();
                return 3;
                }

            // Get nodeset
            XmlNodeList fromNodes;
            try
                {
                if (strNamespaceF.Length > 0)
                    {
                    strFinalXPath = Helper_AddPrefixToTokens(strXPathF, '/', strPrefixNs + ":");
                    // With a namespace, every step gets the prefix and the path is searched with
                    // "descendant-or-self::" from the document element. For example, "/a/b" becomes
                    // "descendant-or-self::nsprefix:a/nsprefix:b", which matches a at any depth, not only
                    // at the root.
                    fromNodes = doc.DocumentElement.SelectNodes("descendant-or-self::" + strFinalXPath, nsmgr);
                    }
                else
                    {
                    // Without a namespace, the path is absolute and is evaluated from the document
                    // root.
                    fromNodes = doc.DocumentElement.SelectNodes(strXPathF);
                    }
                }
            catch (Exception e)
                {
                strErrorMsg = "Xml parsing error: " + e.ToString();
                return 4;
                }

            if (fromNodes == null)
                {
                strErrorMsg = "Xml parsing error: no nodes matching '" + strXPathF + "' were found.";
                return 4;
                }

            if (fromNodes.Count == 0)
                {
                strErrorMsg = "No nodes matching '" + strXPathF + "' were found.";
                return 4;
                }

            // found at least 1 node

            StringBuilder sbFoundProps = new StringBuilder();
            try
                {
                // iterate through nodes
                foreach (XmlNode node in fromNodes)
                    {
                    sbFoundProps.Append("[" + node.Name + "]\r\n");
                    // Attributes is null for nodes that are not elements; the exception this
                    // causes is reported as code 5.
                    foreach (XmlAttribute attribute in node.Attributes)
                        {
                        sbFoundProps.Append(attribute.Name + "=" + attribute.Value + "\r\n");
                        }
                    }
                strProperties = sbFoundProps.ToString();
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while parsing XML data: " + e.ToString();
                return 5;
                }

            // strErrorMsg also carries the success summary, so callers must check the return code
            // and not the message.
            strErrorMsg = "Found " + fromNodes.Count + " '" +
                   strXPathF + "' node(s).";

            return 0;
            }

        // Returns NEGATIVE number as error code
        // Returns POSITIVE number as # nodes that were affected
        public Int32 XMLSetNodePropertyValue(
            string strXmlFile,
            string strNamespace,
            string strXPath,
            string strReqProperty,
            string strReqPropertyValue,
            string strProperty,
            string strValue,
            ref string strErrorMsg)
            {
            Int32 iNumSet = 0;
            Int32 iNumErr = 0;

            // Manipulate the input strings extracted from Install Shield
            // InstallShield converts empty string ("") to CHR(0)
            string strXmlFileF = Helper_FixInstallShieldString(strXmlFile);
            string strNamespaceF = Helper_FixInstallShieldString(strNamespace);
            string strXPathF = Helper_FixInstallShieldString(strXPath);
            string strReqPropertyF = Helper_FixInstallShieldString(strReqProperty);
            string strReqPropertyValueF = Helper_FixInstallShieldString(strReqPropertyValue);
            string strPropertyF = Helper_FixInstallShieldString(strProperty);
            string strValueF = Helper_FixInstallShieldString(strValue);

            string strXmlContent;
            string strPrefixNs = "nsprefix";// NOT EMPTY
            string strFinalXPath = "";

            // The message starts empty because the loop below appends per-node notes to it.
            strErrorMsg = ""; // ALWAYS initialise this


            // Validate input
            if ((strXmlFileF == null) || (strXmlFileF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: the XML file is not specified.";
                return (-1);
                }

            if ((strXPathF == null) || (strXPathF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: XPath is not specified.";
                return (-1);
                }

            // node search works better if query starts with root - ensure slash found as first char
            if (!strXPathF.StartsWith("/"))
                {
                strXPathF = "/" + strXPathF;
                }

            // The property name is checked only after the XPath has been normalised; the order
            // does not affect the result.
            if ((strPropertyF == null) || (strPropertyF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: property name is not specified.";
                return (-1);
                }

            try
                {
                StreamReader srXmlReader = new StreamReader(strXmlFileF, true);
                strXmlContent = srXmlReader.ReadToEnd();

                // now check the detected encoding matches what we require
                if (srXmlReader.CurrentEncoding.EncodingName != Encoding.UTF8.EncodingName)
                    {
                    strErrorMsg = "The specified XML file is not in UTF-8 format.";
                    srXmlReader.Close();
                    return (-1);
                    }

                srXmlReader.Close();
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while reading the XML file: " + e.ToString();
                return (-1);
                }


            // parse xml from string

            XmlDocument doc;
            XmlNamespaceManager nsmgr;
            try
                {
                doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(strXmlContent);

                nsmgr = new XmlNamespaceManager(doc.NameTable);
                if (strNamespaceF.Length > 0)
                    {
                    nsmgr.AddNamespace(strPrefixNs, strNamespaceF);
                    }

                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while parsing XML data: " + e.ToString();
                return (-1);
                }

            // Get nodeset
            XmlNodeList fromNodes;
            if (strNamespaceF.Length > 0)
                {
                strFinalXPath = Helper_AddPrefixToTokens(strXPathF, '/', strPrefixNs + ":");
                fromNodes = doc.DocumentElement.SelectNodes("descendant-or-self::" + strFinalXPath, nsmgr);
                }
            else
                {
                fromNodes = doc.DocumentElement.SelectNodes(strXPathF);
                }


            if (fromNodes == null)
                {
                strErrorMsg = "Xml parsing error: no nodes matching '" + strXPathF + "' were found.";
                return (-1); // no point in reading additional parameters
                }
            if (fromNodes.Count == 0)
                {
                strErrorMsg = "No nodes matching '" + strXPathF + "' were found.";
                return (-1); // no point in reading additional parameters
                }

            // found at least 1 node

            strErrorMsg = "";

            string lastException = "";
            XmlNode node;
            XmlAttribute reqAttribute;
            int i;


            // Counters are reset here so that the return value reflects only this pass.
            iNumSet = 0; // made this NOT contigent on adequate input to avoid problems in calling code
            iNumErr = 0;

            // iterate through nodes
            for (i = 0, node = fromNodes[0] as XmlNode; i < fromNodes.Count; node = fromNodes[++i] as XmlNode)
                {
                try
                    {
                    // Check if node has matching REQUIRED attribute name
                    if (strReqPropertyF.Length > 0)
                        {
                        reqAttribute = null;
                        try
                            {
                            reqAttribute = node.Attributes[strReqPropertyF];
                            }
                        catch
                            {
                            // Standard .NET error: XML Document must be loaded.  <-- Cannot catch as it is thrown later when we access this object's properties
                            reqAttribute = null;
                            }

                        // A node without the required attribute is skipped with a note. It is not
                        // counted in iNumErr.
                        if (reqAttribute == null)
                            {
                            // node does not have attribute specified - was not validated as required attribute is mandatory
                            strErrorMsg = strErrorMsg + "Did not get required property object." + "\r\n";
                            continue;
                            }

                        if (reqAttribute.Value == null)
                            {
                            continue; // node does not have matching command
                            }

                        // The comparison ignores case. An empty required value matches only
                        // attributes whose value is empty.
                        if (String.Compare(reqAttribute.Value, strReqPropertyValueF, true /*case-insensitive*/) != 0)
                            {
                            continue; // node does not have require attribute value - do not touch this node and revert to next node
                            }
                        }

                    // If reached here, node has matching REQUIRED attribute, with attribute value that we are search for.
                    node.Attributes[strPropertyF].Value = strValueF; // node must have the required attribute specified
                    iNumSet++;
                    }
                catch (Exception e)
                    {
                    // issue arises with some nodes - probably invisible control characters - ignore errors with those
                    iNumErr++;
                    lastException = e.ToString();
                    continue; // something wrong with this node - move to next node
                    }
                }

            // Only save file if we made any changes
            if (iNumSet > 0)
                {
                try
                    {
                    doc.Save(strXmlFileF);
                    }
                catch (Exception e)
                    {
                    strErrorMsg = strErrorMsg + "Failed to save the file:\r\n" + e.ToString();
                    return (-1);
                    }
                }

            // Per-node notes collected in the loop come before this summary.
            if (iNumErr == 0)
                {
                strErrorMsg = strErrorMsg + "Found " + fromNodes.Count + " '" +
                    strXPathF + "' node(s). " +
                    "Set " + iNumSet + " value(s).";
                }
            else
                {
                strErrorMsg = strErrorMsg + "Found " + fromNodes.Count + " '" +
                    strXPathF + "' node(s). " +
                    "Set " + iNumSet + " value(s). " +
                    "Number of edit errors: " + iNumErr +
                    "Last error: " + lastException;
                }

            return (iNumSet);
            }

        /// <summary>
        /// Returns 0 when a child was found. Otherwise it returns 1 for missing input, 2 for a file
        /// that is not UTF-8, 3 for a read failure, 4 for a parse failure, 5 for a query failure, 6
        /// or 7 when no parent matched, and 8 when no child met the conditions.
        /// </summary>
        public Int32 XMLGetNodeValue(
            string strXmlFile,
            string strNamespace,
            string strParentNodeXPath,
            string strParentNodeReqPropertyName,
            string strParentNodeReqPropertyValue,
            string strNodeName,
            string strReqPropertyName,
            string strReqPropertyValue,
            ref string strValue,
            ref string strErrorMsg)
            {
            Int32 iRetVal = 0;

            // Manipulate the input strings extracted from Install Shield
            // InstallShield converts empty string ("") to CHR(0)
            string strXmlFileF = Helper_FixInstallShieldString(strXmlFile);
            string strNamespaceF = Helper_FixInstallShieldString(strNamespace);
            string strParentNodeXPathF = Helper_FixInstallShieldString(strParentNodeXPath);
            string strParentNodeReqPropertyNameF = Helper_FixInstallShieldString(strParentNodeReqPropertyName);
            string strParentNodeReqPropertyValueF = Helper_FixInstallShieldString(strParentNodeReqPropertyValue);
            string strNodeNameF = Helper_FixInstallShieldString(strNodeName);
            string strReqPropertyNameF = Helper_FixInstallShieldString(strReqPropertyName);
            string strReqPropertyValueF = Helper_FixInstallShieldString(strReqPropertyValue);

            string strXmlContent;
            string strPrefixNs = "nsprefix";// NOT EMPTY
            string strFinalXPath = "";

            // Validate input
            if ((strXmlFileF == null) || (strXmlFileF.Length == 0))
                {
                strErrorMsg = "Cannot get property value: the XML file is not specified.";
                return (1);
                }

            if ((strParentNodeXPathF == null) || (strParentNodeXPathF.Length == 0))
                {
                strErrorMsg = "Cannot get property value: XPath is not specified.";
                return (1);
                }

            // node search works better if query starts with root - ensure slash found as first char
            if (!strParentNodeXPathF.StartsWith("/"))
                {
                strParentNodeXPathF = "/" + strParentNodeXPathF;
                }

            if ((strNodeNameF == null) || (strNodeNameF.Length == 0))
                {
                strErrorMsg = "Cannot get property value: node name is not specified.";
                return (1);
                }

            try
                {
                StreamReader srXmlReader = new StreamReader(strXmlFileF, true);
                strXmlContent = srXmlReader.ReadToEnd();

                // now check the detected encoding matches what we require
                if (srXmlReader.CurrentEncoding.EncodingName != Encoding.UTF8.EncodingName)
                    {
                    strErrorMsg = "The specified XML file is not in UTF-8 format.";
                    srXmlReader.Close();
                    return (2);
                    }

                srXmlReader.Close();
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while reading the XML file: " + e.ToString();
                return (3);
                }


            // parse xml from string

            XmlDocument doc;
            XmlNamespaceManager nsmgr;
            try
                {
                doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(strXmlContent);

                nsmgr = new XmlNamespaceManager(doc.NameTable);
                if (strNamespaceF.Length > 0)
                    {
                    nsmgr.AddNamespace(strPrefixNs, strNamespaceF);
                    }

                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while parsing XML data: " + e.ToString();
                return (4);
                }

            // Get nodeset
            XmlNodeList fromNodes;
            try
                {
                if (strNamespaceF.Length > 0)
                    {
                    strFinalXPath = Helper_AddPrefixToTokens(strParentNodeXPathF, '/', strPrefixNs + ":");
                    fromNodes = doc.DocumentElement.SelectNodes("descendant-or-self::" + strFinalXPath, nsmgr);
                    }
                else
                    {
                    fromNodes = doc.DocumentElement.SelectNodes(strParentNodeXPathF);
                    }
                }
            catch (Exception e)
                {
                strErrorMsg = "Xml parsing error: " + e.ToString();
                return (5);
                }

            if (fromNodes == null)
                {
                strErrorMsg = "Xml parsing error: no nodes matching '" + strParentNodeXPathF + "' were found.";
                return (6);
                }

            if (fromNodes.Count == 0)
                {
                strErrorMsg = "No nodes matching '" + strParentNodeXPathF + "' were found.";
                return (7);
                }

            // found at least 1 parent node

            string lastException = "";
            bool foundNode = false;
            int iError = 0;
            XmlNode parentNode;
            XmlAttribute parentReqAttribute;

            // iterate through nodes
            for (int i = 0; i < fromNodes.Count; i++)
                {
                // if XMLNode works for null objects, we could avoid parentNode assignment
                parentNode = fromNodes[i] as XmlNode;

                try
                    {
                    // An empty parent attribute name means every matched parent is searched.
                    if (strParentNodeReqPropertyNameF.Length > 0)
                        {
                        try
                            {
                            parentReqAttribute = parentNode.Attributes[strParentNodeReqPropertyNameF];
                            }
                        catch
                            {
                            // Standard .NET error: XML Document must be loaded.  <-- Cannot catch as it is thrown later when we access this object's properties
                            continue;
                            }

                        // A parent without the attribute leaves it null. Reading .Value then
                        // throws, and the outer catch counts it in iError.
                        if (String.Compare(parentReqAttribute.Value, strParentNodeReqPropertyValueF, true /*case-insensitive*/) != 0)
                            {
                            // node does not have require attribute value - revert to prior node
                            continue;
                            }
                        }

                    // if we got here then the value is within expectations!

                    // dig into childnodes to find node of name strNodeName with the attribute(s) of value(s):
                    // strReqPropertyName
                    // strReqPropertyValue
                    if (parentNode.ChildNodes == null)
                        continue;
                    if (parentNode.ChildNodes.Count == 0)
                        continue;

                    XmlAttribute reqAttribute;
                    // Only direct children are searched. Names are compared without regard to case
                    // against Name, which includes any prefix.
                    foreach (XmlNode childNode in parentNode.ChildNodes)
                        {
                        if (String.Compare(childNode.Name, strNodeNameF, true /*case-insensitive*/) == 0)
                            {
                            // got matching node name.

                            if (strReqPropertyNameF.Length > 0)
                                {
                                try
                                    {
                                    reqAttribute = childNode.Attributes[strReqPropertyNameF];
                                    }
                                catch
                                    {
                                    // Standard .NET error: XML Document must be loaded.  <-- Cannot catch as it is thrown later when we access this object's properties
                                    continue;
                                    }

                                if (reqAttribute == null || String.Compare(reqAttribute.Value, strReqPropertyValueF, true /*case-insensitive*/) != 0)
                                    {
                                    // node does not have require attribute value - revert to prior node
                                    continue;
                                    }
                                }
                            // Good - this child node has the property that we need
                            strValue = childNode.InnerText;

                            foundNode = true;
                            }
                        }
                    }
                catch (Exception e)
                    {
                    iError++;
                    lastException = e.ToString();
                    continue; // move to next node
                    }
                }

            // The child-search errors counted in iError do not change the return code; they appear
            // only in the message.
            iRetVal = 0;
            strErrorMsg = "Found " + fromNodes.Count + " '" +
                strParentNodeXPathF + "' node(s). ";

            if (foundNode)
                {
                strErrorMsg = strErrorMsg + "Found '" +
                    strNodeNameF + "' node.";
                }
            else
                {
                iRetVal = 8;
                strErrorMsg = strErrorMsg + "Did not find '" +
                    strNodeNameF + "' node meeting search conditions.";
                }

            if (iError > 0)
                {
                strErrorMsg = strErrorMsg + " Number of search errors: " + iError +
                    "Last error: " + lastException;
                }

            return (iRetVal);
            }

        /// <summary>
        /// Returns -1 on any failure and otherwise the number of child nodes whose text was
        /// replaced. Only UTF-8 files are accepted.
        /// </summary>
        public Int32 XMLSetNodeValue(
           string strXmlFile,
           string strNamespace,
           string strParentNodeXPath,
           string strParentNodeReqPropertyName,
           string strParentNodeReqPropertyValue,
           string strNodeName,
           string strReqPropertyName,
           string strReqPropertyValue,
           string strNewValue,
           ref string strErrorMsg)
            {
            // Manipulate the input strings extracted from Install Shield
            // InstallShield converts empty string ("") to CHR(0)
            string strXmlFileF = Helper_FixInstallShieldString(strXmlFile);
            string strNamespaceF = Helper_FixInstallShieldString(strNamespace);
            string strParentNodeXPathF = Helper_FixInstallShieldString(strParentNodeXPath);
            string strParentNodeReqPropertyNameF = Helper_FixInstallShieldString(strParentNodeReqPropertyName);
            string strParentNodeReqPropertyValueF = Helper_FixInstallShieldString(strParentNodeReqPropertyValue);
            string strNodeNameF = Helper_FixInstallShieldString(strNodeName);
            string strReqPropertyNameF = Helper_FixInstallShieldString(strReqPropertyName);
            string strReqPropertyValueF = Helper_FixInstallShieldString(strReqPropertyValue);
            string strNewValueF = Helper_FixInstallShieldString(strNewValue);

            string strXmlContent;
            string strPrefixNs = "nsprefix";// NOT EMPTY
            string strFinalXPath = "";

            // Validate input
            if ((strXmlFileF == null) || (strXmlFileF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: the XML file is not specified.";
                return (-1);
                }

            if ((strParentNodeXPathF == null) || (strParentNodeXPathF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: XPath is not specified.";
                return (-1);
                }

            // node search works better if query starts with root - ensure slash found as first char
            if (!strParentNodeXPathF.StartsWith("/"))
                {
                strParentNodeXPathF = "/" + strParentNodeXPathF;
                }

            if ((strNodeNameF == null) || (strNodeNameF.Length == 0))
                {
                strErrorMsg = "Cannot set property value: node name is not specified.";
                return (-1);
                }

            try
                {
                StreamReader srXmlReader = new StreamReader(strXmlFileF, true);
                strXmlContent = srXmlReader.ReadToEnd();

                // now check the detected encoding matches what we require
                if (srXmlReader.CurrentEncoding.EncodingName != Encoding.UTF8.EncodingName)
                    {
                    strErrorMsg = "The specified XML file is not in UTF-8 format.";
                    srXmlReader.Close();
                    return (-1);
                    }

                srXmlReader.Close();
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while reading the XML file: " + e.ToString();
                return (-1);
                }


            // parse xml from string

            XmlDocument doc;
            XmlNamespaceManager nsmgr;
            try
                {
                doc = new XmlDocument();
                doc.XmlResolver = null;
                doc.LoadXml(strXmlContent);

                nsmgr = new XmlNamespaceManager(doc.NameTable);
                if (strNamespaceF.Length > 0)
                    {
                    nsmgr.AddNamespace(strPrefixNs, strNamespaceF);
                    }
                }
            catch (Exception e)
                {
                strErrorMsg = "Exception occurred while parsing XML data: " + e.ToString();
                return (-1);
                }

            // Get nodeset
            XmlNodeList fromNodes;
            try
                {
                if (strNamespaceF.Length > 0)
                    {
                    strFinalXPath = Helper_AddPrefixToTokens(strParentNodeXPathF, '/', strPrefixNs + ":");
                    fromNodes = doc.DocumentElement.SelectNodes("descendant-or-self::" + strFinalXPath, nsmgr);
                    }
                else
                    {
                    fromNodes = doc.DocumentElement.SelectNodes(strParentNodeXPathF);
                    }
                }
            catch (Exception e)
                {
                strErrorMsg = "Xml parsing error: " + e.ToString();
                return (-1);
                }


            if (fromNodes == null)
                {
                strErrorMsg = "Xml parsing error: no nodes matching '" + strParentNodeXPathF + "' were found.";
                return (-1);
                }
            if (fromNodes.Count == 0)
                {
                strErrorMsg = "No nodes matching '" + strParentNodeXPathF + "' were found.";
                return (-1);
                }

            // found at least 1 node

            string lastException = "";
            XmlNode parentNode;
            XmlAttribute parentReqAttribute;
            int numNodesSet = 0, numNodesFound = 0, iError = 0;

            // iterate through nodes
            for (int i = 0; i < fromNodes.Count; i++)
                {
                // if XMLNode works for null objects, we could avoid parentNode assignment here
                parentNode = fromNodes[i] as XmlNode;

                try
                    {
                    if (strParentNodeReqPropertyNameF.Length > 0)
                        {
                        try
                            {
                            parentReqAttribute = parentNode.Attributes[strParentNodeReqPropertyNameF];
                            }
                        catch
                            {
                            // Standard .NET error: XML Document must be loaded.  <-- Cannot catch as it is thrown later when we access this object's properties
                            continue;
                            }

                        if (String.Compare(parentReqAttribute.Value, strParentNodeReqPropertyValueF, true /*case-insensitive*/) != 0)
                            {
                            // node does not have require attribute value - do not touch this node and revert to next node
                            continue;
                            }
                        }

                    // if we got here then the value is within expectations!

                    // dig into childnodes to find node of name strNodeName with the attribute(s) of value(s):
                    // strReqPropertyName
                    // strReqPropertyValue
                    if (parentNode.ChildNodes == null)
                        continue;
                    if (parentNode.ChildNodes.Count == 0)
                        continue;

                    XmlAttribute reqAttribute;
                    foreach (XmlNode childNode in parentNode.ChildNodes)
                        {
                        if (String.Compare(childNode.Name, strNodeNameF, true /*case-insensitive*/) == 0)
                            {
                            // This count includes children that are later rejected by the
                            // attribute filter, so it can exceed numNodesSet.
                            numNodesFound++;
                            // got matching node name.
                            if (strReqPropertyNameF.Length > 0)
                                {
                                try
                                    {
                                    reqAttribute = childNode.Attributes[strReqPropertyNameF];
                                    }
                                catch
                                    {
                                    // Standard .NET error: XML Document must be loaded.  <-- Cannot catch as it is thrown later when we access this object's properties
                                    continue;
                                    }


                                if (reqAttribute == null || String.Compare(reqAttribute.Value, strReqPropertyValueF, true /*case-insensitive*/) != 0)
                                    {
                                    // node does not have require attribute value - revert to prior node
                                    continue;
                                    }
                                }
                            // Good - this child node has the property that we need
                            childNode.InnerText = strNewValueF;
                            numNodesSet++;
                            }
                        }
                    }
                catch (Exception e)
                    {
                    iError++;
                    lastException = e.ToString();
                    continue; // move to next node
                    }
                }

            // Only save file if we did something
            if (numNodesSet > 0)
                {
                try
                    {
                    doc.Save(strXmlFileF);
                    }
                catch (Exception e)
                    {
                    // This assignment replaces the message instead of appending to it, so earlier
                    // details are discarded.
                    strErrorMsg = "Failed to save the file:\r\n" + e.ToString();
                    return (-1);
                    }
                }

            // This summary overwrites any earlier message.
            strErrorMsg = "Found " + fromNodes.Count + " '" +
                strParentNodeXPathF + "' node(s). " +
                "Found " + numNodesFound + " '" +
                strNodeNameF + "' node(s). " +
                "Set " + numNodesSet + " value(s).";

            if (iError > 0)
                {
                strErrorMsg = strErrorMsg + " Number of edit errors: " + iError +
                    "Last error: " + lastException;
                }

            return (numNodesSet);
            }




        } // class XMLUtils
    }

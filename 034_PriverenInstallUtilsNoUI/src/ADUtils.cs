using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.DirectoryServices;
using System.Collections;

namespace Priveren.InstallUtilsNoUI
{
    public class ADUtils
    {
        /// <summary>
        /// Keeps only the characters before the first NUL, so a fixed-size buffer padded with '\0'
        /// becomes an ordinary string. Null input, empty input and input that starts with NUL all
        /// give "". For example, "abc\0xyz" yields "abc".
        /// </summary>
        private string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            if (strInstallShieldString == null)
            {
                return "";
            }

            if (strInstallShieldString.Length == 0)
            {
                return "";
            }

            if (strInstallShieldString[0] == '\0')
            {
                return "";
            }


            StringBuilder strbResult = new StringBuilder();
            foreach (char ch in strInstallShieldString)
            {
                if (ch == '\0')
                {
                    break;
                }
                else
                {
                    strbResult.AppendFormat("{0}", ch);
                }
            }
            return strbResult.ToString();
        }

        /// <summary>
        /// Walks the tree depth-first and adds each child before its own children, so a parent
        /// always comes before its descendants in the list. Class paths build up as the walk goes
        /// down, for example "Computer" and then "Computer/User". On success it returns the count
        /// of the whole shared list, including entries added by earlier calls. On an exception it
        /// returns -1 and sets strError; a failure at any depth ends the whole walk, but entries
        /// already added stay in the list.
        /// </summary>
        private int Helper_DirEntryGetAllChildrenClassNamesAndPaths(
            System.DirectoryServices.DirectoryEntry deDirEntry,
            string strClassNamePrefix,
            ref List<string> listClassNames,
            ref string strError)
        {
            try
            {
                string strMyClassName;
                foreach (System.DirectoryServices.DirectoryEntry deChild in deDirEntry.Children)
                {
                    // The top level passes an empty prefix so that its class names have no leading
                    // slash.
                    if (strClassNamePrefix.Length == 0)
                    {
                        strMyClassName = deChild.SchemaClassName;
                    }
                    else
                    {
                        strMyClassName = strClassNamePrefix + "/" + deChild.SchemaClassName;
                    }

                    string strNewEntry = strMyClassName;
                    strNewEntry = strNewEntry + "  (Name: '" + deChild.Name + "'";
                    strNewEntry = strNewEntry + ", Path: '" + deChild.Path + "')";
                    if (deChild.Properties == null)
                    {
                        // Each property goes on its own tab-indented line under the header line,
                        // using CRLF line breaks.
                        strNewEntry += "\r\n\tNo properties.";
                    }
                    else
                    {
                     
                        System.Collections.IEnumerator iterProps = deChild.Properties.PropertyNames.GetEnumerator();
                        if (iterProps == null)
                        {
                            strNewEntry += "\r\n\tNo properties.";
                        }
                        else
                        {
                            while (iterProps.MoveNext())
                            {
                                string strPropertyName = iterProps.Current.ToString();
                                string strPropertyValue;
                                string strPropertyType;
                                // A property with a null Value gets placeholder text for both its
                                // type and its value.
                                if (deChild.Properties[strPropertyName].Value == null)
                                {
                                    strPropertyType = "<<type not set>>";
                                    strPropertyValue = "<<value not set>>";
                                }
                                else
                                {
                                    strPropertyType = deChild.Properties[strPropertyName].Value.GetType().ToString();
                                    // A multi-valued property reports its Value as object[], which
                                    // is detected here by a case-insensitive match on the type
                                    // name. Each value is numbered from 1 and followed by '|', so
                                    // the values a and b become "(1)a|(2)b|".
                                    if (String.Compare(strPropertyType, "System.Object[]", true) == 0)
                                    {
                                        StringBuilder strbBuilder = new StringBuilder();
                                        int iIndex = 0;
                                        foreach (object objValue in deChild.Properties[strPropertyName])
                                        {
                                            iIndex++;
                                            strbBuilder.Append("(" + iIndex + ")" + objValue.ToString() + "|");
                                        }
                                        strPropertyValue = strbBuilder.ToString();
                                    }
                                    else
                                    {
                                        strPropertyValue = deChild.Properties[strPropertyName].Value.ToString();
                                    }
                                }

                                strNewEntry = strNewEntry + "\r\n\t'"
                                        + strPropertyName + "'='"
                                        + strPropertyValue + "' (type: '"
                                        + strPropertyType + "')";
                            }
                        }
                    }

                    listClassNames.Add(strNewEntry);

                    // Passes this child's class path as the next prefix and sends a -1 from any
                    // depth back up to the caller.
                    if (Helper_DirEntryGetAllChildrenClassNamesAndPaths(deChild, strMyClassName, ref listClassNames, ref strError) < 0)
                    {
                        return -1;
                    }
                }
            }
            catch (Exception exp)
            {
                strError = exp.ToString();
                return -1; // error
            }

            return listClassNames.Count;
        }

        /// <summary>
        /// Returns 0 on success, including when there are no children. It returns 1 for an empty
        /// file name, 2 if the file cannot be opened, 3 for an exception outside the helper, and 4
        /// if the helper reports failure.
        /// </summary>
        public int ADGetLocalhostDirectoryInfo(string strOutputFile, ref string strErrorMsg)
        {
            if (strOutputFile == "")
            {
                strErrorMsg = "The output file is not specified.";
                return 1;
            }

            System.IO.TextWriter twOutput = null;
            try
            {
                // StreamWriter creates the file or overwrites an existing one. A null name throws
                // here and so gives code 2, not 1.
                twOutput = new System.IO.StreamWriter(strOutputFile);
            }
            catch (System.Exception exp)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + exp.ToString();
                return 2;
            }

            twOutput.WriteLine("Browsing directory entry 'WinNT://localhost'...");
            int iReturn;
            string strPrefix = "";
            string strDirPath = "WinNT://localhost";
            try
            {
                System.DirectoryServices.DirectoryEntry deHost = new System.DirectoryServices.DirectoryEntry(strDirPath);

                twOutput.WriteLine("Child directory entries:");
                List<string> listChildClassNames = new List<string>();
                string strError = "";
                // When the helper fails, its error goes both to the file and to strErrorMsg.
                // Entries collected before the failure are not written out.
                if (Helper_DirEntryGetAllChildrenClassNamesAndPaths(deHost, strPrefix, ref listChildClassNames, ref strError) < 0)
                {
                    twOutput.WriteLine("Exception occurred while browsing child entries under '" + strDirPath + "':\r\n" + strError);
                    strErrorMsg = strError;
                    iReturn = 4;
                }
                else
                {
                    if (listChildClassNames.Count == 0)
                    {
                        twOutput.WriteLine("No child entries were found under '" + strDirPath + "'.");
                    }
                    else
                    {
                        foreach (string strEntry in listChildClassNames)
                        {
                            twOutput.WriteLine(strEntry);
                        }
                    }
                    iReturn = 0;
                }
                deHost.Close();
            }
            catch (System.Exception exp)
            {
                strErrorMsg = "Exception occurred: " + exp.ToString();
                iReturn = 3;
            }
            // Closing the writer flushes whatever was written, so for codes 0, 3 and 4 the file
            // keeps everything written before the method returned.
            twOutput.Close();
            return iReturn;
        }
    }
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Management.Automation;
using System.Security.Principal;
using Microsoft.Web.Administration;
using Priveren.InstallUtilsNoUI;


namespace Priveren.InstallUtilsNoUI
{
    public partial class IIS7Utils
    {
        private string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            // Function returns an empty string if the input string
            // is empty or starts with 0 (zero).
            // Otherwise, returns the InstallShield string up to the first 0 (zero) character.
            if (strInstallShieldString == null)
            {
                return "";
            }
            // Also covers null, so the earlier null check gives the same result.
            if (string.IsNullOrEmpty(strInstallShieldString))
            {
                return "";
            }
            // Checks for the NUL character, not the digit '0'; a buffer that starts with NUL is
            // treated as empty.
            if (strInstallShieldString[0] == 0)
            {
                return "";
            }
            // This is a valid InstallShield string.
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // Keeps only the text before the first NUL, for example "abc\0\0\0" becomes "abc";
            // text without a NUL is copied whole.
            foreach (Char chCurrent in strInstallShieldString)
            {
                if (chCurrent == 0)
                {
                    break;
                }
                sb.AppendFormat("{0}", chCurrent);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Only backslashes are trimmed; forward slashes pass through unchanged. Example:
        /// "C:\\dir\\" and "\\file.txt" give "C:\\dir\\file.txt".
        /// </summary>
        private string Helper_CombinePath
        (
          string strPart1,
          string strPart2
        )
        {
            // Function combines two parts of the path when building file names.
            // If no separator exists between the two parts, one is added.
            // If a separator exists at the end of strPart1, it is not added.
            // If a separator exists at the beginning of strPart2, it is not added.
            char[] charsToTrim = { '\\' };

            if (string.IsNullOrEmpty(strPart1) &&
                string.IsNullOrEmpty(strPart2))
            {
                return "";
            }
            if (string.IsNullOrEmpty(strPart1))
            {
                // strPart2 is specified.
                return strPart2.TrimStart(charsToTrim);
            }
            if (string.IsNullOrEmpty(strPart2))
            {
                // strPart1 is specified.
                return strPart1.TrimEnd(charsToTrim);
            }
            // Combine both parts.
            return (strPart1.TrimEnd(charsToTrim) + "\\" + strPart2.Trim(charsToTrim));
        }

        // Helper function returns information about the
        // section definition object info Name, Type, AllowDefinition, etc.
        // The collected info replaces the value of the strInfo parameter.
        // Returns true if info is collected, false otherwise. Check strInfo
        // for error message if function fails.
        private bool Helper_GetSectionDefinitionInfo
        (
          SectionDefinition sdSectionDef,
          ref string strInfo
        )
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            if (sdSectionDef == null)
            {
                strInfo = "Section Definition object is null.";
                return false;
            }
            try
            {
                // The fields are separated by '|' so the whole definition fits on one line of the
                // report.
                sb.AppendFormat("Section definition: Name='{0}'|", sdSectionDef.Name);
                sb.AppendFormat("Type='{0}'|",
                  string.IsNullOrEmpty(sdSectionDef.Type) ? "null" : sdSectionDef.Type);
                sb.AppendFormat("AllowDefinition='{0}'|", sdSectionDef.AllowDefinition);
                sb.AppendFormat("AllowLocation='{0}'|", sdSectionDef.AllowLocation);
                sb.AppendFormat("RequirePermission='{0}'|",
                  sdSectionDef.RequirePermission.ToString());
                sb.AppendFormat("OverrideModeDefault='{0}'|", sdSectionDef.OverrideModeDefault);
            }
            catch (System.Exception)
            {
                // Any part already added to the builder is discarded; strInfo holds only this
                // fixed message.
                strInfo = "Section definition: <could not get info - exception occured>.";
                return false;
            }
            // Successfully collected section definition info.
            strInfo = sb.ToString();
            return true;
        }

        // Helper function returns information about the section group object.
        // This function assumes existence of information about the config object
        // that the section group belongs to and about the name of the group.
        // This information is needed to get the collection of sections defined
        // in the group. The function enumerates all defined sections, retrieving
        // information about each section using Helper_GetSectionDefinitionInfo().
        // The function is recursive - it is called for each section group defined
        // in the current section group (including its subgroups).
        // The function appends information about the section group at the end
        // of the list parameter.
        // Function returns true if everything succeeds, false if at least one error
        // occurs. The caller should check the last element in the list parameter,
        // if the function returns false.
        private bool Helper_GetAllSectionGroupInfo
        (
          Configuration cConfig, // required for GetSection()
          SectionGroup  sgGroup,
          string        strNamePrefix,
          string        strSection,
          ref List<string> listInfo
        )
        {
            // Get info about the group: section count and group count
            // and all sections defined in the group and all groups defined in the group.
            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            if (cConfig == null)
            {
                listInfo.Add("\tConfiguration object is null.");
                return false;
            }
            if (sgGroup == null)
            {
                listInfo.Add("\tSection Group object is null.");
                return false;
            }
            if (strNamePrefix == null)
            {
                strNamePrefix = "";
            }
            if (strSection == null)
            {
                strSection = "";
            }
            try
            {
                string strGroupName;

                // A group with no name is the root group; it is shown as "{root}" in the label but
                // adds an empty name to the section path.
                if (string.IsNullOrEmpty(sgGroup.Name))
                {
                    strGroupName = "{root}";
                }
                else
                {
                    strGroupName = sgGroup.Name;
                }

                // Add current group name to the section name.
                if (strSection.Length == 0)
                {
                    // For the root this leaves strSection empty, so its sections are looked up as
                    // "/name"; below the root the path grows as "group/sub".
                    strSection = sgGroup.Name;
                }
                else
                {
                    strSection = strSection + "/" + sgGroup.Name;
                }

                string strCurrentSectionName;
                // Get section group count.
                int iSubGroupCount = 0;
                if (sgGroup.SectionGroups != null)
                {
                    iSubGroupCount = sgGroup.SectionGroups.Count;
                }
                // Get section count.
                int iSectionCount = 0;
                if (sgGroup.Sections != null)
                {
                    iSectionCount = sgGroup.Sections.Count;
                }

                // Write group info.
                sb.AppendFormat
                ("Section Group '{0}': number of subgroups: {1}, number of sections: {2}",
                  strNamePrefix + "/" + strGroupName, iSubGroupCount, iSectionCount);
                listInfo.Add(sb.ToString());

                // Enumerate defined sections, print each section's info.
                try
                {
                    if (sgGroup.Sections != null)
                    {
                        foreach (SectionDefinition sdCurrentSection in sgGroup.Sections)
                        {
                            strCurrentSectionName = "";
                            // The return value is ignored; on failure strCurrentSectionName holds
                            // the error text, so that text goes into the list in place of the
                            // section details.
                            Helper_GetSectionDefinitionInfo(sdCurrentSection, ref strCurrentSectionName);
                            listInfo.Add("\t" + strCurrentSectionName);
                            // List this section.
                            try
                            {
                                // Get section object of the current section.
                                ConfigurationSection csCurrentSection = cConfig.GetSection
                                                                              (strSection +
                                                                               "/" +
                                                                               sdCurrentSection.Name);
                                if (csCurrentSection.Attributes == null)
                                {
                                    // No attributes defined.
                                    listInfo.Add("\tNo attributes in section '" +
                                            strSection + "/" + sdCurrentSection.Name + "'.");
                                }
                                else
                                {
                                    if (csCurrentSection.Attributes.Count == 0)
                                    {
                                        // No attributes defined.
                                        listInfo.Add("\tNo attributes in section '" +
                                                strSection + "/" + sdCurrentSection.Name + "'.");
                                    }
                                    else
                                    {
                                        // Show total attribute count and each attribute info.
                                        listInfo.Add
                                          ("\tAttributes in section '" +
                                            strSection + "/" + sdCurrentSection.Name +
                                            "' (count: " +
                                            csCurrentSection.Attributes.Count + "):");
                                        foreach (ConfigurationAttribute ceConfigAttribute in
                                                 csCurrentSection.Attributes)
                                        {
                                            // Get current attribute name and value.
                                            listInfo.Add("\t\t" +
                                                Helper_GetConfigAttributeNameAndValue(ceConfigAttribute));
                                        }
                                    }
                                }
                            }
                            catch (System.Exception e)
                            {
                                // An exception here affects only the current section; the
                                // remaining sections are still listed.
                                listInfo.Add("\t\tException=" + e.Message);
                            }
                        }
                    }
                }
                catch (System.Exception e)
                {
                    listInfo.Add("\t\tException=" + e.Message);
                }

                // Enumerate defined section groups, print each section group's info.
                try
                {
                    if (sgGroup.SectionGroups != null)
                    {
                        foreach (SectionGroup sgCurrentGroup in sgGroup.SectionGroups)
                        {
                            // Call Helper_GetAllSectionGroupInfo() recursively.
                            // Use the current section group (sgCurrentGroup)
                            // as the group object, the current group name (strGroupName)
                            // as the prefix argument, and strSection
                            // as the section argument.
                            // Helper_GetAllSectionGroupInfo() will add the group's info
                            // to the listInfo parameter on its own.
                            Helper_GetAllSectionGroupInfo
                              (
                                cConfig,
                                sgCurrentGroup,
                                strNamePrefix + "/" + strGroupName,
                                strSection,
                                ref listInfo
                              );
                        }
                    }
                }
                catch (System.Exception e)
                {
                    listInfo.Add("\t\tException=" + e.Message);
                }
            }
            catch (System.SystemException e)
            {
                listInfo.Add("\tException occurred: " + e.ToString());
                return false;
            }
            return true;
        }

        // Helper function gets schema information for the configuration element
        // collection passed as the first argument.
        // This function appends the output to the listInfo parameter.
        // The function is recursive - it is called for the child elements
        // of each element in the collection.
        private void Helper_GetAllConfigElementsInfo
        (
          ConfigurationChildElementCollection ceConfigElementColl,
          string strNamePrefix,
          ref List<string> listInfo
        )
        {
            try
            {
                // Without a list there is nowhere to write, so the call does nothing.
                if (listInfo == null)
                {
                    return;
                }

                if (string.IsNullOrEmpty(strNamePrefix))
                {
                    strNamePrefix = "(name prefix not set)";
                }

                if (ceConfigElementColl == null)
                {
                    // Config element collection is not defined.
                    listInfo.Add("'" + strNamePrefix + "' config elements: none");
                    return;
                }
                if (ceConfigElementColl.Count == 0)
                {
                    // Config element collection is empty.
                    listInfo.Add("'" + strNamePrefix + "' config elements: none");
                    return;
                }
                listInfo.Add
                ("'" + strNamePrefix +
                    "' config elements (count: " +
                    ceConfigElementColl.Count +
                    "):");
                foreach (ConfigurationElement cfgCurrentElem in ceConfigElementColl)
                {
                    string strSectionInfo = "";
                    // Show this element's schema information (get from schema property).
                    if (cfgCurrentElem.Schema == null)
                    {
                        strSectionInfo += "Schema name: '<null>'";
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(cfgCurrentElem.Schema.Name))
                        {
                            strSectionInfo += "Schema name: '<null>'";
                        }
                        else
                        {
                            strSectionInfo += "Schema name: '" +
                                              cfgCurrentElem.Schema.Name + "'";
                        }
                    }
                    // Show this element's attribute count.
                    if (cfgCurrentElem.Attributes == null)
                    {
                        strSectionInfo += ", attribute count: 0";
                    }
                    else
                    {
                        strSectionInfo += ", attribute count: " +
                                          cfgCurrentElem.Attributes.Count;
                    }
                    // Show method count.
                    if (cfgCurrentElem.Methods == null)
                    {
                        strSectionInfo += ", method count: 0";
                    }
                    else
                    {
                        strSectionInfo += ", method count: " +
                                          cfgCurrentElem.Methods.Count;
                    }
                    listInfo.Add(strSectionInfo);
                    // If any attributes defined, show each attribute's name and value.
                    if (cfgCurrentElem.Attributes == null)
                    {
                        listInfo.Add("\t(No attributes defined)");
                    }
                    else
                    {
                        if (cfgCurrentElem.Attributes.Count == 0)
                        {
                            listInfo.Add("\t(No attributes defined)");
                        }
                        else
                        {
                            // There are attributes defined.
                            listInfo.Add("\tAttributes:");
                            foreach (ConfigurationAttribute ceConfigAttribute in
                                     cfgCurrentElem.Attributes)
                            {
                                listInfo.Add("\t\t" +
                                    Helper_GetConfigAttributeNameAndValue(ceConfigAttribute));
                            }
                        }
                    }
                    // Show methods defined (names).
                    if (cfgCurrentElem.Methods == null)
                    {
                        listInfo.Add("\t(No methods defined)");
                    }
                    else
                    {
                        if (cfgCurrentElem.Methods.Count == 0)
                        {
                            listInfo.Add("\t(No methods defined)");
                        }
                        else
                        {
                            // There are methods defined.
                            foreach (ConfigurationMethod cmConfigMethod in
                                     cfgCurrentElem.Methods)
                            {
                                try
                                {
                                    if (cmConfigMethod.Name == null)
                                    {
                                        listInfo.Add("\tMethod '<null>'");
                                    }
                                    else
                                    {
                                        listInfo.Add("\tMethod '" + cmConfigMethod.Name + "'");
                                    }
                                }
                                catch (System.Exception)
                                {
                                    listInfo.Add("\t(could not get method name)");
                                }
                            }
                        }
                    }
                    // Process child elements.
                    int iThisSectionChildElementCount = 0;
                    try
                    {
                        // The count is read in its own guard so that an element whose children
                        // cannot be read is reported as having none, not as a failure of the whole
                        // collection.
                        if (cfgCurrentElem.ChildElements != null)
                        {
                            iThisSectionChildElementCount = cfgCurrentElem.ChildElements.Count;
                        }
                    }
                    catch (System.Exception)
                    {
                        iThisSectionChildElementCount = 0;
                    }

                    if (iThisSectionChildElementCount == 0)
                    {
                        listInfo.Add("\t(no child elements)");
                    }
                    else
                    {
                        listInfo.Add("\tChild element count: " + cfgCurrentElem.ChildElements.Count);
                        // Recursively call the same function to get information
                        // about each child element.
                        try
                        {
                            // Get schema name of this element.
                            string strCurrentElementSchemaName = "(schema name not set)";
                            // Schema is not checked for null here; if it is null the exception is
                            // caught below and only the child listing for this element is skipped.
                            if (!string.IsNullOrEmpty(cfgCurrentElem.Schema.Name))
                            {
                                strCurrentElementSchemaName = cfgCurrentElem.Schema.Name;
                            }
                            // Each nesting level adds "/" plus the parent's schema name to the
                            // prefix, so nested output shows the path down from the top
                            // collection.
                            Helper_GetAllConfigElementsInfo
                            (
                              cfgCurrentElem.ChildElements,
                              strNamePrefix + "/" + strCurrentElementSchemaName,
                              ref listInfo
                            );
                        }
                        catch (System.Exception)
                        {
                            listInfo.Add("\t(did not get child element info)");
                        }
                    }
                }
            }
            catch (System.SystemException e)
            {
                listInfo.Add("Exception occurred: " + e.ToString());
            }
            return;
        }

        // Helper function to get the attribute name and value
        // in a pretty print format.
        private string Helper_GetConfigAttributeNameAndValue(ConfigurationAttribute ceConfigAttribute)
        {
            string strSectionInfo = "";

            if (ceConfigAttribute == null)
            {
                return "(attribute not defined)";
            }
            try
            {
                if (string.IsNullOrEmpty(ceConfigAttribute.Name))
                {
                    strSectionInfo = "(attribute name not defined)";
                    return strSectionInfo;
                }
                // Prerequisite: Name is not empty.
                if (ceConfigAttribute.Value == null)
                {
                    strSectionInfo = ceConfigAttribute.Name + "=(null)";
                    return strSectionInfo;
                }
                // Prerequisite: ceConfigAttribute.Value is defined.
                if (String.Compare(ceConfigAttribute.Name, "password", true) == 0)
                {
                    // Do not print the actual password value.
                    strSectionInfo = ceConfigAttribute.Name +
                                     "='***************'";
                    return strSectionInfo;
                }
                strSectionInfo = ceConfigAttribute.Name + "='" +
                    ceConfigAttribute.Value.ToString() + "'" +
                    " (type: '" + ceConfigAttribute.Value.GetType().ToString() + "')";
            }
            catch (System.Exception)
            {
                // Reading the name again is guarded first, so an exception thrown here would leave
                // the method.
                if (string.IsNullOrEmpty(ceConfigAttribute.Name))
                {
                    strSectionInfo = "(error getting attribute data)";
                }
                else
                {
                    strSectionInfo = ceConfigAttribute.Name +
                      "=(did not get the value)";
                }
            }
            return strSectionInfo;
        }

        // Helper function to search for the specified section group
        // and section definition.
        // The function returns the section definition object if it finds
        // a match. Otherwise, it returns null (strError is set properly).
        private SectionDefinition Helper_FindConfigurationSection
        (
          SectionGroup sgGroup,
          string       strCurGroupName,
          string       strSearchGroupName,
          string       strSearchSectionName,
          ref string   strError
        )
        {
            string strNextGroupName;
            SectionDefinition sdFoundSectionDef = null;

            // The root group has an empty name, so it is never treated as a match and the search
            // always starts in its subgroups.
            if ((!string.IsNullOrEmpty(sgGroup.Name)) &&
                strCurGroupName == strSearchGroupName)
            {
                // Are these the sections that we are looking for?
                foreach (SectionDefinition sdCurSection in sgGroup.Sections)
                {
                    if (sdCurSection.Name == strSearchSectionName)
                    {
                        return sdCurSection;
                    }
                }
                strError = "Section '" + strSearchSectionName + "' was not found in group '" +
                  strSearchGroupName + "'.";
                return null;
            }

            foreach (SectionGroup sgNextGroup in sgGroup.SectionGroups)
            {
                // Recursively call itself.
                // Generate next group name to pass.
                strNextGroupName = strCurGroupName + "/" + sgNextGroup.Name;
                // Each nested group's path is built as parent path plus "/" plus its name, so the
                // search group must be written in that form, for example
                // "/system.webServer/security", with a leading slash.
                sdFoundSectionDef = Helper_FindConfigurationSection(sgNextGroup,
                                                                    strNextGroupName,
                                                                    strSearchGroupName,
                                                                    strSearchSectionName,
                                                                    ref strError);
                if (sdFoundSectionDef == null)
                {
                    // If nothing was found, continue the foreach() loop, if we are in the middle of it.
                    if (strNextGroupName == strSearchGroupName)
                    {
                        // Everything has been searched, and nothing was found.
                        return null;
                    }
                    // Do not return empty - strError may be set properly by the function called.
                }
                else
                {
                    // Found section definition. Return it.
                    return sdFoundSectionDef;
                }
            }

            // The group-not-found message is written only if no deeper call has already set a more
            // specific section-not-found message, which is why callers must pass strError in as
            // "".
            if (sdFoundSectionDef == null)
            {
                if (strError == "")
                {
                    strError = "Group '" + strSearchGroupName + "' was not found.";
                }
            }
            return sdFoundSectionDef;
        }

        // Helper function to parse the binding information.
        // Binding information is expected to be strIP:iPort:strHostHeader.
        // An empty binding info sets empty out parameters and returns true.
        // Function returns false if the binding info has fewer than three parts
        // or if the port is not a number.
        // If the port is not a number, the out parameters are reset.
        // Function does not check IP address or port values.
        private bool Helper_ParseBindingInfo
        (
          string strBindingInfo,
          ref string strIP,
          ref int iPort,
          ref string strHostHeader
        )
        {
            if (string.IsNullOrEmpty(strBindingInfo))
            {
                strIP = "";
                iPort = 0;
                strHostHeader = "";
                return true;
            }
            // Split the strBindingInfo into bits and parts.
            char[] separator = new char[1] { ':' };
            string[] parts = strBindingInfo.Split(separator);
            // When there are too few parts the ref values are left as they were on entry.
            if (parts.Length < 3)
            {
                // Error.
                return false;
            }
            strIP = parts[0];
            try
            {
                // Convert.ToInt32 accepts surrounding whitespace and a sign, and any value in the
                // Int32 range; the port range is not checked.
                iPort = Convert.ToInt32(parts[1]);
            }
            catch (System.Exception e)
            {
                e.ToString();
                strIP = "";
                iPort = 0;
                strHostHeader = "";
                return false;
            }
            strHostHeader = parts[2];
            return true;
        }


        // Local function to get IIS 7 server schema info.
        // Function writes information about IIS 7 server defined sections to the output file.
        // Function returns 0 if output file created successfully.
        // Function returns non zero and sets strErrorMsg to an error message
        // if an error occurs.
        // This function can be called independent of other IIS7 functions.
        public int IIS7GetSchema
        (
          string strOutputFile,
          ref string strErrorMsg
        )
        {
            int iRet;
            TextWriter tw = null;
            List<string> listInfo = new List<string>();

            // Only the empty string is rejected here; a null path reaches StreamWriter and is
            // reported through the exception as code 2.
            if (strOutputFile == "")
            {
                strErrorMsg = "The output file is not specified.";
                return 1;
            }

            try
            {
                // StreamWriter creates the file or overwrites an existing one.
                tw = new StreamWriter(strOutputFile);
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + e.ToString();
                return 2;
            }

            // Now list IIS7 schema information...
            // (A) List administration configuration)...
            try
            {
                tw.WriteLine("Browsing IIS 7 schema...");
                tw.WriteLine("----------------------------------------");

                // Each section in turn reuses one ServerManager instance; the listings show what
                // the manager returns, which can include uncommitted changes.
                ServerManager sm = new ServerManager();
                // We need Configuration and SectionGroup objects.
                Configuration cfgAdmin = null;
                SectionGroup sgRoot;

                tw.WriteLine("\r\nAdministration configuration:");
                tw.WriteLine("-------------------------------");
                cfgAdmin = sm.GetAdministrationConfiguration();
                tw.WriteLine("Admin config object type: " + cfgAdmin.GetType().ToString());
                tw.WriteLine("Admin config object groups:");
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      cfgAdmin.RootSectionGroup,
                      "<admin config>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine(strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("<Could not enumerate groups>");
                }
                sgRoot = cfgAdmin.GetEffectiveSectionGroup();
                tw.WriteLine("\r\nEffective section group: '" + sgRoot.Name + "'");
                // The same list is reused for each listing, so it must be cleared first or earlier
                // lines would be printed again.
                listInfo.Clear();
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      sgRoot,
                      "<admin config effective group>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine(strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("<Could not enumerate groups>");
                }

                // (B) List Application Host configuration...
                tw.WriteLine("\r\nApplication Host configuration:");
                tw.WriteLine("-------------------------------");
                cfgAdmin = sm.GetApplicationHostConfiguration();
                tw.WriteLine("Application Host object groups:");
                listInfo.Clear();
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      cfgAdmin.RootSectionGroup,
                      "<app host config>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine(strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("<Could not enumerate groups>");
                }
                sgRoot = cfgAdmin.GetEffectiveSectionGroup();
                tw.WriteLine("\r\nEffective section group: '" + sgRoot.Name + "'");
                listInfo.Clear();
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      sgRoot,
                      "<app host config effective group>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine(strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("<Could not enumerate groups>");
                }
                // GetLocationPaths is read from the application host object, since cfgAdmin was
                // reassigned just above.
                string[] appHostLocationPaths = cfgAdmin.GetLocationPaths();
                tw.WriteLine("\r\nLocation paths:");
                foreach (string strThisPath in appHostLocationPaths)
                {
                    tw.WriteLine("'" + strThisPath + "'");
                }

                // (C) List Redirection configuration...
                tw.WriteLine("\r\nRedirection configuration:");
                tw.WriteLine("-------------------------------");
                cfgAdmin = sm.GetRedirectionConfiguration();
                tw.WriteLine("Redirection object groups:");
                listInfo.Clear();
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      cfgAdmin.RootSectionGroup,
                      "<redirection config>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine(strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("<Could not enumerate groups>");
                }
                sgRoot = cfgAdmin.GetEffectiveSectionGroup();
                tw.WriteLine("\r\nEffective section group: '" + sgRoot.Name + "'");
                listInfo.Clear();
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      sgRoot,
                      "<redirection config effective group>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine(strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("<Could not enumerate groups>");
                }

                // (D) List Web Site configuration for each site...
                tw.WriteLine("\r\nWeb configuration:");
                tw.WriteLine("-------------------------------");
                // The site name is used as the configuration path. A site that cannot be read
                // throws, which ends the report with code 3.
                foreach (Site site in sm.Sites)
                {
                    tw.WriteLine("\r\nWeb Site '" + site.Name + "':");
                    cfgAdmin = sm.GetWebConfiguration(site.Name);
                    tw.WriteLine("Web site object groups: " + cfgAdmin.GetType().ToString());
                    listInfo.Clear();
                    if (Helper_GetAllSectionGroupInfo
                       (
                          cfgAdmin,
                          cfgAdmin.RootSectionGroup,
                          "<web site '" + site.Name + "'>",
                          "",
                          ref listInfo
                       )
                       )
                    {
                        // Print info about all sections.
                        foreach (string strInfo in listInfo)
                        {
                            tw.WriteLine(strInfo);
                        }
                    }
                    else
                    {
                        tw.WriteLine("<Could not enumerate groups>");
                    }
                }
                // On an exception the lines already written stay in the file; the writer is closed
                // on both paths, so the partial report is kept.
                iRet = 0;
            }
            catch (System.Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                iRet = 3;
            }
            tw.Close();
            return iRet;
        }

        // Local function to get IIS 7 server info and write it to the output file.
        // Function returns a non zero error and sets strErrorMsg, if any error occurs;
        // function returns zero if successful.
        // This function can be called independent of other IIS7 functions.
        public int IIS7GetServerInfo
        (
          string strOutputFile,
          ref string strErrorMsg
        )
        {
            // iRet is reused for the per-site physical path lookup, so the success return is a
            // literal 0, not iRet.
            int iRet = 0;
            string strTemp;
            TextWriter tw = null;
            List<string> listInfo = new List<string>();

            if (strOutputFile == "")
            {
                strErrorMsg = "The output file is not specified.";
                return 1;
            }

            try
            {
                tw = new StreamWriter(strOutputFile);
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + e.ToString();
                return 2;
            }
            tw.WriteLine("Browsing IIS 7 Server...");

            try
            {
                ServerManager sm = new ServerManager();
                tw.WriteLine("Application pools:");
                foreach (ApplicationPool ap in sm.ApplicationPools)
                {
                    tw.WriteLine("\t" + ap.Name);
                }

                tw.WriteLine("Web sites:");
                foreach (Site site in sm.Sites)
                {
                    tw.WriteLine("\t" + site.Id + "=" + site.Name);
                }

                tw.WriteLine("Virtual directories:");
                foreach (Site site in sm.Sites)
                {
                    // Looks the site up again by name from the collection; this gives the same
                    // site as the loop variable.
                    Site s = sm.Sites[site.Name];
                    foreach (Application app in s.Applications)
                    {
                        if (app.VirtualDirectories.Count > 0)
                        {
                            foreach (VirtualDirectory virtDir in app.VirtualDirectories)
                            {
                                tw.WriteLine("\t'" + virtDir.Path + "'  (web site: '" + s.Name + "', application: '" + app.Path + "', physical path: '" + virtDir.PhysicalPath + "')");
                            }
                        }
                    }
                }

                Configuration cfgAdmin;
                SectionGroup sgRoot;

                // Generate administration configuration.
                tw.WriteLine("Administration configuration:");
                cfgAdmin = sm.GetAdministrationConfiguration();
                tw.WriteLine("\tLocation Paths:");
                string[] locationPaths = cfgAdmin.GetLocationPaths();
                foreach (string strPath in locationPaths)
                {
                    tw.WriteLine("\t\t'" + strPath + "'");
                }
                sgRoot = cfgAdmin.RootSectionGroup;
                tw.WriteLine("\tRoot Section group (Name: '" + sgRoot.Name + "', section count: " + sgRoot.Sections.Count + "):");
                listInfo.Clear();
                if (Helper_GetAllSectionGroupInfo
                   (
                      cfgAdmin,
                      sgRoot,
                      "<web config root section group>",
                      "",
                      ref listInfo
                   )
                   )
                {
                    // Print info about all sections.
                    foreach (string strInfo in listInfo)
                    {
                        tw.WriteLine("\t" + strInfo);
                    }
                }
                else
                {
                    tw.WriteLine("\t<Could not enumerate groups>");
                }

                // Generate application host configuration.
                tw.WriteLine("Application host configuration:");
                cfgAdmin = sm.GetApplicationHostConfiguration();
                tw.WriteLine("\tLocation Paths:");
                locationPaths = cfgAdmin.GetLocationPaths();
                foreach (string strPath in locationPaths)
                {
                    tw.WriteLine("\t\tPath '" + strPath + "':");
                }
                sgRoot = cfgAdmin.RootSectionGroup;
                tw.WriteLine("\tRoot Section group (Name: '" + sgRoot.Name + "', section count: " + sgRoot.Sections.Count + "):");
                listInfo.Clear();
                // The return value is ignored here, unlike in the administration part; error text
                // still goes into listInfo and is printed.
                Helper_GetAllSectionGroupInfo
                (
                  cfgAdmin,
                  sgRoot,
                  "<web config root section group>",
                  "",
                  ref listInfo
                );
                foreach (string strInfo in listInfo)
                {
                    tw.WriteLine("\t" + strInfo);
                }

                // Generate configuration info for each site.
                foreach (Site site in sm.Sites)
                {
                    tw.WriteLine("Local web configuration for web site '" + site.Name + "':");
                    strTemp = "";
                    bool bSkipLocationPaths = false;
                    string strSiteProp_HomeDirPhysicalPath = "";
                    // The site ID is passed as a string with empty application and directory
                    // paths, meaning the root virtual directory of the site.
                    iRet = IIS7VirtualDirGetPhysicalPath(site.Id.ToString(), "", "",
                                                         ref strSiteProp_HomeDirPhysicalPath, ref strTemp);
                    if (iRet != 0)
                    {
                        tw.WriteLine("\t(Could not get web site's home dir: " + strTemp + ")");
                        // Failing to find the home directory still leaves the location paths
                        // listed; only a home directory without a web.config skips them.
                        bSkipLocationPaths = false;
                    }
                    else
                    {
                        // Only %SystemDrive% causes expansion; other environment variables in the
                        // path are left as they are, and File.Exists then fails on the literal
                        // text.
                        if (strSiteProp_HomeDirPhysicalPath.IndexOf("%SystemDrive%") >= 0)
                        {
                            strSiteProp_HomeDirPhysicalPath =
                              Environment.ExpandEnvironmentVariables(strSiteProp_HomeDirPhysicalPath);
                        }
                        string strConfigPath = strSiteProp_HomeDirPhysicalPath + "\\web.config";
                        if (File.Exists(strConfigPath))
                        {
                            tw.WriteLine("\t(Local configuration file: '" + strConfigPath + "'.)");
                            bSkipLocationPaths = false;
                        }
                        else
                        {
                            tw.WriteLine("\t(Local configuration is not defined. '" + strConfigPath + "' does not exist.)");
                            bSkipLocationPaths = true;
                        }
                    }
                    if (bSkipLocationPaths == false)
                    {
                        cfgAdmin = sm.GetWebConfiguration(site.Name);
                        tw.WriteLine("\tLocation Paths:");
                        string[] appHostLocationPaths = cfgAdmin.GetLocationPaths();
                        foreach (string strThisPath in appHostLocationPaths)
                        {
                            tw.WriteLine("\t\t'" + strThisPath + "'");
                        }
                        sgRoot = cfgAdmin.RootSectionGroup;
                        tw.WriteLine("\tRoot Section group (Name: '" + sgRoot.Name + "', section count: " + sgRoot.Sections.Count + "):");
                        listInfo.Clear();
                        Helper_GetAllSectionGroupInfo
                        (
                          cfgAdmin,
                          sgRoot,
                          "<web config root section group>",
                          "",
                          ref listInfo
                        );
                        foreach (string strInfo in listInfo)
                        {
                            tw.WriteLine("\t" + strInfo);
                        }
                        tw.WriteLine("\tBrowsing web config for each path:");
                        foreach (string strThisPath in appHostLocationPaths)
                        {
                            tw.WriteLine("\t\tWeb configuration for '" + strThisPath + "':");
                            // Each location path is opened as a web configuration path; an invalid
                            // path throws and ends the whole report with code 3.
                            cfgAdmin = sm.GetWebConfiguration(strThisPath);
                            sgRoot = cfgAdmin.RootSectionGroup;
                            tw.WriteLine("\t\tRoot Section group (Name: '" + sgRoot.Name + "'):");
                            listInfo.Clear();
                            Helper_GetAllSectionGroupInfo
                            (
                              cfgAdmin,
                              sgRoot,
                              "<web config root section group>",
                              "",
                              ref listInfo
                            );
                            foreach (string strInfo in listInfo)
                            {
                                tw.WriteLine("\t" + strInfo);
                            }
                        }
                    }
                }
            }
            catch (System.Exception e)
            {
                // Closed here as well because the early return skips the Close call at the end.
                tw.Close();
                iRet = 3;
                strErrorMsg = "Exception occurred: " + e.ToString();
                return iRet;
            }
            tw.Close();
            return 0;
        }

        // Function returns 0 (zero) if the web config section is not locked
        // Function returns 1 if the web config section is locked
        // Function returns -1 if an error occurs
        public int IIS7ConfigSectionIsLocked
        (
          string strConfigSectionGroup,
          string strConfigSection,
          ref string strErrorMsg
        )
        {
            string strInputSectionGroup, strInputSection;
            string strError;

            // The input may come from a NUL-padded installer buffer, so it is cut at the first NUL
            // before it is checked.
            strInputSectionGroup = Helper_FixInstallShieldString(strConfigSectionGroup);
            strInputSection      = Helper_FixInstallShieldString(strConfigSection);
            if (string.IsNullOrEmpty(strInputSectionGroup))
            {
                strErrorMsg = "Section group name is not specified.";
                return -1;
            }
            if (string.IsNullOrEmpty(strInputSection))
            {
                strErrorMsg = "Section name is not specified.";
                return -1;
            }
            // Helper_FindConfigurationSection builds paths with a leading "/", so the group name
            // needs one to match, for example "system.webServer" becomes "/system.webServer".
            if (strInputSectionGroup.StartsWith("/") == false)
            {
                strInputSectionGroup = "/" + strInputSectionGroup;
            }

            try
            {
                ServerManager smWebServerManager = new ServerManager();
                Configuration cfgCurrentConfig = smWebServerManager.GetApplicationHostConfiguration();
                SectionGroup sgRootGroup = cfgCurrentConfig.RootSectionGroup;

                // Must start empty; the search keeps any message already set by a deeper call.
                strError = "";
                SectionDefinition sdClsCurSection = Helper_FindConfigurationSection
                                                    (
                                                      sgRootGroup,
                                                      "",
                                                      strInputSectionGroup,
                                                      strInputSection,
                                                      ref strError
                                                    );
                if (sdClsCurSection == null)
                {
                    strErrorMsg = strError;
                    return -1;
                }
                // The comparison ignores case; any OverrideModeDefault other than "Allow",
                // including "Deny" and empty or null, falls through and is reported as locked (1).
                if (string.Compare(sdClsCurSection.OverrideModeDefault, "Allow", true) == 0)
                {
                    // Unlocked (editable in Features Delegation).
                    return 0;
                }
                // Locked.
            }
            catch (System.Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                return -1;
            }
            return 1;
        }

        // Function locks or unlocks the specified configuration section; iLock parameter indicates
        // whether to lock (1) or unlock (2).
        // Function returns 0 (zero) and a message in strErrorMsg if the section was successfully
        // locked/unlocked or if it was already locked/unlocked.
        // Function returns 1 if any of string parameters is empty or if the lock code (iLock) is unknown.
        // Function returns -1 if the specified section was not found.
        // Function returns 2 if an exception occurs (for example, failed to commit changes).
        public int IIS7ConfigSectionSetLock
        (
          string strConfigSectionGroup,
          string strConfigSection,
          int    iLock,
          ref string strErrorMsg
        )
        {
            bool blockConfigSection;
            bool unlockConfigSection;
            string strError;

            string strInputSectionGroup = Helper_FixInstallShieldString(strConfigSectionGroup);
            string strInputSection = Helper_FixInstallShieldString(strConfigSection);

            if (string.IsNullOrEmpty(strInputSectionGroup))
            {
                strErrorMsg = "Section group name is not specified.";
                return 1;
            }
            if (string.IsNullOrEmpty(strInputSection))
            {
                strErrorMsg = "Section name is not specified.";
                return 1;
            }
            // Only 1 (lock) and 2 (unlock) are accepted, so exactly one of the two flags below is
            // true.
            if ((iLock != 1) && (iLock != 2))
            {
                strErrorMsg = "Unsupported lock configuration.";
                return 1;
            }
            if (strInputSectionGroup.StartsWith("/") == false)
            {
                strInputSectionGroup = "/" + strInputSectionGroup;
            }
            if (iLock == 1)
            {
                blockConfigSection = true;
            }
            else
            {
                blockConfigSection = false;
            }
            if (iLock == 2)
            {
                unlockConfigSection = true;
            }
            else
            {
                unlockConfigSection = false;
            }

            try
            {
                ServerManager smWebServerManager = new ServerManager();

                // Find the specified section.
                Configuration cfgCurrentConfig = smWebServerManager.GetApplicationHostConfiguration();
                SectionGroup sgRootGroup = cfgCurrentConfig.RootSectionGroup;
                // Must start empty so that the search's group-not-found message can be set.
                strError = "";
                SectionDefinition sdClsCurSection = Helper_FindConfigurationSection
                                                    (
                                                      sgRootGroup,
                                                      "",
                                                      strInputSectionGroup,
                                                      strInputSection,
                                                      ref strError
                                                    );
                if (sdClsCurSection == null)
                {
                    strErrorMsg = strError;
                    return -1;
                }

                // When the definition already carries the requested mode, nothing is written and
                // no commit happens, so a repeat call still returns 0 with an "already" message.
                if (blockConfigSection == true && string.Compare(sdClsCurSection.OverrideModeDefault, "Deny", true) == 0)
                {
                    // Already locked.
                    strErrorMsg = "The specified section is already locked.";
                    return 0;
                }
                if (unlockConfigSection == true && string.Compare(sdClsCurSection.OverrideModeDefault, "Allow", true) == 0)
                {
                    // Already unlocked (i.e. editable in Features Delegation).
                    strErrorMsg = "The specified section is already unlocked.";
                    return 0;
                }

                if (blockConfigSection == true)
                {
                    // This changes the default for the whole server; it is saved by the
                    // CommitChanges call below, made through the same manager that returned the
                    // definition.
                    sdClsCurSection.OverrideModeDefault = "Deny";
                }
                if (unlockConfigSection == true)
                {
                    sdClsCurSection.OverrideModeDefault = "Allow";
                }
                // The changes are committed through the server manager.
                smWebServerManager.CommitChanges();
            }
            catch (System.Exception e)
            {
                strErrorMsg = "Exception occurred: " + e.ToString();
                return 2;
            }

            if (blockConfigSection == true)
            {
                strErrorMsg = "Successfully locked the section.";
            }
            if (unlockConfigSection == true)
            {
                strErrorMsg = "Successfully unlocked the section.";
            }
            return 0;
        }


        // Function returns 0 if successful, non zero if unsuccessful.
        // Error message is returned in strErrorMsg if function returns non zero value.
        // Input parameters:
        //   strWebSiteID  - strWebSiteID is a string id of the web site, where the filter is being added
        //                   (if web site is "", filter is added globally, i.e. to the server)
        //   strFilterName - set web ISAPI filter name (works as "ID" of the filter)
        //   lEnabled      - 1 means that the filter should be enabled, any other value means that the filter should be disabled
        //   strFile       - the path to the file where the actual ISAPI filter implementation is located
        public int IIS7AddISAPIFilter
        (
          string strWebSiteID,
          string strFilterName,
          long   lEnabled,
          string strFile,
          ref string strErrorMsg
        )
        {
            long   lWebSiteID        = 0;
            string strWebSiteName    = "";
            bool bEnabled            = false;

            // Cut the input strings at the first 0 (zero) character.
            lWebSiteID = 0;
            // The three inputs may be NUL-padded installer buffers and are cut at the first NUL.
            string strInputWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
            string strInputFilterName = Helper_FixInstallShieldString(strFilterName);
            string strInputFile       = Helper_FixInstallShieldString(strFile);

            // Validate the input.
            if (lEnabled == 1)
            {
                bEnabled = true;
            }
            if (string.IsNullOrEmpty(strInputFilterName))
            {
                strErrorMsg = "Cannot add ISAPI filter: name is not specified.";
                return 1;
            }
            if (string.IsNullOrEmpty(strInputFile))
            {
                strErrorMsg = "Cannot add ISAPI filter: file is not specified.";
                return 1;
            }
            // The file must exist when the call is made; the path is stored as given, so a
            // relative path is resolved against the current directory only for this check.
            if (File.Exists(strInputFile) == false)
            {
                strErrorMsg = "Cannot add ISAPI filter: the specified filter file does not exist.";
                return 1;
            }
            // Parameters are OK.

            // If strInputWebSiteID is not empty, this filter should be added to the specified web site.
            // Get Web Site Name for the application host configuration object.
            ServerManager smWebServerManager = null;
            try
            {
                smWebServerManager = new ServerManager();
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to create ServerManager object: " + e.ToString();
                return 2;
            }
            // -1 marks a filter for the whole server; in that case strWebSiteName stays empty,
            // which selects the server-level section below.
            if (string.IsNullOrEmpty(strInputWebSiteID))
            {
                // Filter is added globally. Get the section
                // without web site name parameter - the filters will be applied
                // to all sites (i.e. globally).
                lWebSiteID = -1;
            }
            else
            {
                // Filter is added to the specific web site, get its name.
                try
                {
                    // The ID must be a whole number; text such as "abc" gives code 3 and a number
                    // with no matching site gives code 5.
                    lWebSiteID = Convert.ToInt64(strInputWebSiteID);
                }
                catch (Exception e)
                {
                    strErrorMsg = "Could not convert web site ID to a number: " + e.ToString();
                    return 3;
                }
                // Find the specified web site id.
                bool bFoundWebSite = false;
                try
                {
                    foreach (Site site in smWebServerManager.Sites)
                    {
                        if (site.Id == lWebSiteID)
                        {
                            bFoundWebSite = true;
                            strWebSiteName = site.Name;
                            break;
                        }
                    }
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return 4;
                }
                if (bFoundWebSite == false)
                {
                    strErrorMsg = "Web site '" + strInputWebSiteID + "' was not found.";
                    return 5;
                }
            }

            try
            {
                Configuration cfgAppHost = smWebServerManager.GetApplicationHostConfiguration();
                if (cfgAppHost == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 6;
                }
                // Add ISAPI filter to the application host configuration.
                string strSection = "system.webServer/isapiFilters";
                ConfigurationSection isapiFilterSection;
                if (string.IsNullOrEmpty(strWebSiteName))
                {
                    isapiFilterSection = cfgAppHost.GetSection(strSection);
                }
                else
                {
                    // Passing the site name as the location path writes the filter into a location
                    // block for that site in applicationHost.config, not into the site's
                    // web.config.
                    isapiFilterSection = cfgAppHost.GetSection(strSection, strWebSiteName);
                }
                if (isapiFilterSection == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 6;
                }
                ConfigurationElementCollection isapiFilterCollection = isapiFilterSection.GetCollection();
                if (isapiFilterCollection == null)
                {
                    strErrorMsg = "Failed to get ISAPI filter collection.";
                    return 6;
                }

                // Check if this filter exists. If it does exist, update it instead of creating a new filter entry.
                foreach (ConfigurationElement cfgElement in isapiFilterCollection)
                {
                    // Matches on the name without regard to case, so "MyFilter" and "myfilter"
                    // count as the same filter and the existing entry is updated.
                    ConfigurationAttribute attrName = cfgElement.GetAttribute("name");
                    if (attrName != null)
                    {
                        // A name attribute with a null value would throw here and return code 2.
                        if (String.Compare((attrName.Value).ToString(), strInputFilterName, true) == 0)
                        {
                            // Found the filter with the same name value.
                            try
                            {
                                cfgElement["enabled"] = bEnabled;
                                cfgElement["path"] = strInputFile;
                                smWebServerManager.CommitChanges();
                            }
                            catch (System.Exception e)
                            {
                                strErrorMsg = "The specified ISAPI filter already exists. Failed to update all attributes: " + e.ToString();
                                return 2;
                            }
                            strErrorMsg = "The specified ISAPI filter already exists. All attributes have been updated.";
                            return 0;
                        }
                    }
                }

                // Create new ISAPI filter entry.
                ConfigurationElement newIsapiFilter = isapiFilterCollection.CreateElement();
                newIsapiFilter["name"] = strInputFilterName;
                newIsapiFilter["enabled"] = bEnabled;
                newIsapiFilter["path"] = strInputFile;
                // Add the new filter to the ISAPI filter collection.
                isapiFilterCollection.Add(newIsapiFilter);
                smWebServerManager.CommitChanges();
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to add ISAPI filter. Exception occurred: " + e.ToString();
                return 2;
            }

            strErrorMsg = "Successfully added ISAPI filter.";
            return 0;
        }
    }
}

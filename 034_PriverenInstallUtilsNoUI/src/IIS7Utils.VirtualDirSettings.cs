/*
 * Changes IIS settings for one virtual directory of one site through Microsoft.Web.Administration,
 * reporting to an installer by a numeric return code plus a message in strErrorMsg. Each public
 * method runs the same path: it passes its string inputs through Helper_FixInstallShieldString and
 * rejects missing required values. It then opens a ServerManager, walks sites by numeric ID,
 * applications by path and virtual directories by path, and changes one configuration section for
 * the match. It calls CommitChanges only when a virtual directory matched. The default document,
 * MIME map and session state methods first ask IIS7ConfigSectionIsLocked about their section and
 * write to applicationHost.config under a location path when it reports a lock or when no
 * web.config opens. Three match flags per method pick the not-found code after the search, and 0
 * is returned both for a real change and for a change that turned out not to be needed.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Collections.Generic;
using Microsoft.Web.Administration;

namespace Priveren.InstallUtilsNoUI
{
	public partial class IIS7Utils
	{
		/// <summary>
		/// Sets one attribute of the system.webServer/asp section for a virtual directory, always
		/// in applicationHost.config under a location path, converting the text value to the type
		/// the attribute already holds. Returns 0 on success and 1 when the site ID or attribute
		/// name is empty. Returns 4 when the section is missing or any exception is thrown, and 5
		/// when the attribute or the virtual directory is missing. Returns 6 for an unknown
		/// application, 7 for an unknown site, 8 for an unsupported attribute type and 9 for a
		/// badly formed time span.
		/// </summary>
		public int IIS7VirtualDirModifyASPSetting(string strWebSiteID, string strAppName, string strVirtualDir, string strChildElement, string strAttribute, string strValue, ref string strErrorMsg)
		{
			bool bWebSiteMatch = false;	// We can return correct error code only if we know that we found the web site.
			// Set once an application path matches, so a later miss can be reported as a missing
			// virtual directory rather than a missing application.
			bool bAppNameMatch = false;
			bool bVirtualDirMatch = false;
			int retValue = 0;

			string sWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
			// Prefixing a slash turns an empty cleaned name into "/", the root application, and a
			// cleaned name of "shop" into "/shop", the form compared against Application.Path and
			// VirtualDirectory.Path below.
			string sAppName = "/" + Helper_FixInstallShieldString(strAppName);
			string sVirtualDir = "/" + Helper_FixInstallShieldString(strVirtualDir);
            string sChildElement = Helper_FixInstallShieldString(strChildElement);
            string sAttribute = Helper_FixInstallShieldString(strAttribute);
            string sValue = Helper_FixInstallShieldString(strValue);

			// Verify some parameters that are necessary for this action.
			if (String.IsNullOrEmpty(sWebSiteID))
			{
				strErrorMsg = "Cannot set asp attribute. Web Site ID is not specified.";
				return 1;
			}
			// Only the site ID and the attribute name are required. An empty child element selects
			// an attribute of the section itself. An empty value goes on to the type conversion,
			// where it becomes false for a Boolean, an empty string for a String, and an exception
			// for the numeric types.
			if (String.IsNullOrEmpty(sAttribute))
			{
				strErrorMsg = "Cannot set asp attribute. Attribute name is not specified.";
				return 1;
			}


			// Everything that talks to IIS sits inside this try. A non-numeric site ID, a failed
			// conversion of the value, or any error from the configuration API therefore ends in
			// the catch with code 4 and the full exception text in strErrorMsg.
			try
			{
				// Convert Web Site ID from string to INT64.
				Int64 iWebSiteID = Convert.ToInt64(sWebSiteID);

                // Open IIS
                ServerManager objServerManager = new ServerManager();

				// The search stops at the first site whose ID equals the requested one. The break
				// at the end of this block leaves the site loop whether or not an application and
				// directory were found inside it.
				foreach (Site objWebSite in objServerManager.Sites)
				{
					if (objWebSite.Id == iWebSiteID)
					{
						bWebSiteMatch = true;
						string webSiteName = objWebSite.Name;

                        foreach (Application objApp in objWebSite.Applications)
                        {
                            // Paths are compared ignoring letter case, so an application at
                            // "/Shop" matches a cleaned name of "shop".
                            if (String.Compare(objApp.Path, sAppName, true) == 0)
                            {
                                bAppNameMatch = true;

                                // Virtual directory paths are relative to their application, so
                                // the root directory of any application is "/" and a nested one
                                // looks like "/img".
                                foreach (VirtualDirectory objVirtDir in objApp.VirtualDirectories)
                                {
                                    if (String.Compare(objVirtDir.Path, sVirtualDir, true) == 0)
                                    {
                                        // Only this flag enables the commit after the loops and
                                        // the success message at the end.
                                        bVirtualDirMatch = true;

                                        // Set configuration object.
                                        Configuration configObj = objServerManager.GetApplicationHostConfiguration();

                                        // Determine unique web.config location path (just once)
                                        string configPath;
                                        // The location path joins the site name with the
                                        // application and directory paths, leaving out any part
                                        // that is just "/". For site "Default Web Site",
                                        // application "/shop" and directory "/img" it is "Default
                                        // Web Site/shop/img". With both parts at "/" it is just
                                        // "Default Web Site".
                                        if ("/" == sAppName && "/" == sVirtualDir) configPath = webSiteName;
                                        else if ("/" == sAppName) configPath = webSiteName + sVirtualDir;
                                        else if ("/" == sVirtualDir) configPath = webSiteName + sAppName;
                                        else configPath = webSiteName + sAppName + sVirtualDir;

                                        // Passing the location path scopes the section to that one
                                        // site, application or directory, so the edit is stored
                                        // for that location and not as the server-wide default.
                                        ConfigurationSection section = configObj.GetSection("system.webServer/asp", configPath);
                                        if (null == section)
                                        {
                                            strErrorMsg = "Section 'system.webServer/asp' was not found.";
                                            return 4;
                                        }

                                        ConfigurationAttribute attr;
                                        // A non-empty child element names a nested element of the
                                        // section, for example "session" with attribute "timeout".
                                        // Otherwise the attribute is looked up on the section
                                        // itself, for example "bufferingOn".
                                        if (sChildElement.Length > 0)
                                        {
                                            attr = section.GetChildElement(sChildElement).GetAttribute(sAttribute);
                                        }
                                        else
                                        {
                                            attr = section.GetAttribute(sAttribute);
                                        }

                                        if (null == attr)
                                        {
                                            strErrorMsg = "Attribute '" + sAttribute + "' was not found.";
                                            return 5;
                                        }

                                        // Set the attribute value correctly.
                                        if (attr.Value.GetType().ToString() == "System.Boolean")
                                        {
                                            // Only "true" in any letter case yields true. Every
                                            // other text, including "1" or "yes", stores false.
                                            if (0 == String.Compare(sValue, "True", true))
                                            {
                                                attr.Value = true;
                                            }
                                            else
                                            {
                                                attr.Value = false;
                                            }

                                        }
                                        else if (attr.Value.GetType().ToString() == "System.Int16")
                                        {
                                            // A number outside the Int16 range, such as "40000",
                                            // or text that is not a number throws inside Convert
                                            // and is reported through the catch as code 4.
                                            Int16 iVal = Convert.ToInt16(sValue);
                                            attr.Value = iVal;
                                        }
                                        else if (attr.Value.GetType().ToString() == "System.Int32")
                                        {
                                            // The same rule as for Int16 holds here and for Int64
                                            // below, each against its own range.
                                            Int32 iVal = Convert.ToInt32(sValue);
                                            attr.Value = iVal;
                                        }
                                        else if (attr.Value.GetType().ToString() == "System.Int64")
                                        {
                                            Int64 iVal = Convert.ToInt64(sValue);
                                            attr.Value = iVal;
                                        }
                                        else if (attr.Value.GetType().ToString() == "System.String")
                                        {
                                            attr.Value = sValue;
                                        }
                                        else if (attr.Value.GetType().ToString() == "System.TimeSpan")
                                        {
                                            // The value must split into exactly three
                                            // colon-separated parts, so "00:20:00" passes while
                                            // "20:00" or "00:20:00:00" gives code 9.
                                            string[] arrTimes = sValue.Split(new char[] { ':' });
                                            if (3 != arrTimes.Length)
                                            {
                                                strErrorMsg = "Incorrect string format of the time span value. Required format: HH:MM:SS.";
                                                return 9;
                                            }

                                            // A part that is not an integer throws here and is
                                            // reported through the catch as code 4, not as code 9.
                                            Int32 iHours = Convert.ToInt32(arrTimes[0]);
                                            Int32 iMinutes = Convert.ToInt32(arrTimes[1]);
                                            Int32 iSeconds = Convert.ToInt32(arrTimes[2]);

                                            // Hours are not range-checked, so "25:00:00" becomes a
                                            // span of one day and one hour. Minutes and seconds
                                            // must each lie from 0 to 59.
                                            if (iMinutes < 0 || iMinutes > 59)
                                            {
                                                strErrorMsg = "Incorrect minutes value in the time span '" + sValue + "'.";
                                                return 9;
                                            }

                                            if (iSeconds < 0 || iSeconds > 59)
                                            {
                                                strErrorMsg = "Incorrect seconds value in the time span '" + sValue + "'.";
                                                return 9;
                                            }

                                            TimeSpan tsVal = new TimeSpan(iHours, iMinutes, iSeconds);
                                            attr.Value = tsVal;

                                        }
                                        else
                                        {
                                            strErrorMsg = "Unsupported attribute type '" + attr.Value.GetType().ToString() + "'.";
                                            return 8;
                                        }

                                        // After the matching directory is handled, this break and
                                        // the two after it leave all three loops, so at most one
                                        // location is changed per call.
                                        break;
                                    }
                                }

                                break;
                            }
                        }


						// Leaving the site loop leads straight to CommitChanges, which runs only
						// if a directory matched. The early returns above skip it, so nothing
						// staged before such a return is saved.
						break;
					}
				}

				// We must commit the changes to IIS 7.
				if (bVirtualDirMatch) objServerManager.CommitChanges();
			}
			catch (Exception ex)
			{
				// ex.ToString() includes the exception type, message and stack trace, so the
				// installer sees the full detail.
				strErrorMsg = "Exception occurred: " + ex.ToString();
				return 4;
			}

			// The flags are tested from the innermost match outward, so the most specific missing
			// level is the one reported. A found application without the directory gives 5, and a
			// found site without the application gives 6.
			if (bVirtualDirMatch)
			{
				strErrorMsg = "ASP attribute '" + sAttribute + "' has been set to '" + sValue + "'.";
				retValue = 0;
			}
            else if (bAppNameMatch)
            {
                strErrorMsg = "Virtual directory '" + sVirtualDir + "' was not found.";
                retValue = 5;
            }
			else if (bWebSiteMatch)
			{
				strErrorMsg = "Application '" + sAppName + "' was not found.";
				retValue = 6;
			}
			else
			{
				strErrorMsg = "Web Site '" + sWebSiteID + "' was not found.";
				retValue = 7;
			}

			return retValue;
		}


		/// <summary>
		/// Adds a file name to the files list of system.webServer/defaultDocument for a virtual
		/// directory. It writes to the directory's web.config when one opens and the section is not
		/// reported locked, and otherwise to applicationHost.config under a location path. Returns
		/// 0 when the name is added or already listed, 1 for an empty site ID or file name, 2 when
		/// no configuration opens, and 3 or 4 when the section or its files collection is missing.
		/// Returns 5 on any exception, and 7, 8 or 9 when the directory, application or site is not
		/// found.
		/// </summary>
		public int IIS7VirtualDirAddDefaultDoc(string strWebSiteID, string strAppName, string strVirtualDir, string strFilename, ref string strErrorMsg)
		{
			bool bWebSiteMatch = false;	// We can return correct error code only if we know that we found the web site.
			bool bAppNameMatch = false;
			bool bVirtualDirMatch = false;
			// True when the edit goes into the location's own web.config. False means it goes into
			// applicationHost.config.
			bool bWebConfigLoaded = false;
			// Records that IIS7ConfigSectionIsLocked returned 1. It is read only to choose the
			// final message.
			bool bWebConfigLocked = false;
			int retValue = 0;

			string sWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
			string sAppName = "/" + Helper_FixInstallShieldString(strAppName);
			string sVirtualDir = "/" + Helper_FixInstallShieldString(strVirtualDir);
			string sFilename = Helper_FixInstallShieldString(strFilename);

			// Verify some parameters that are necessary for this action.
			if (String.IsNullOrEmpty(sWebSiteID))
			{
				strErrorMsg = "Cannot add default document. Web Site ID is not specified.";
				return 1;
			}
			if (String.IsNullOrEmpty(sFilename))
			{
				strErrorMsg = "Cannot add default document. Filename is not specified.";
				return 1;
			}

			try
			{
				// Convert Web Site ID from string to INT64.
				Int64 iWebSiteID = Convert.ToInt64(sWebSiteID);

				// Open IIS
				ServerManager objServerManager = new ServerManager();

				foreach (Site objWebSite in objServerManager.Sites)
				{
					if (objWebSite.Id == iWebSiteID)
					{
						bWebSiteMatch = true;
						string webSiteName = objWebSite.Name;

						foreach (Application objApp in objWebSite.Applications)
						{
							if (String.Compare(objApp.Path, sAppName, true) == 0)
							{
								bAppNameMatch = true;

								foreach (VirtualDirectory objVirtDir in objApp.VirtualDirectories)
								{
									if (String.Compare(objVirtDir.Path, sVirtualDir, true) == 0)
									{
										bVirtualDirMatch = true;

										Configuration configObj = null;
										string lockType = "";

                                        // Determine unique web.config location path as we use it more than once.
                                        string configPath;
                                        // The same location path rule as in the ASP method. It is
                                        // used only when the edit goes to applicationHost.config.
                                        if ("/" == sAppName && "/" == sVirtualDir) configPath = webSiteName;
                                        else if ("/" == sAppName) configPath = webSiteName + sVirtualDir;
                                        else if ("/" == sVirtualDir) configPath = webSiteName + sAppName;
                                        else configPath = webSiteName + sAppName + sVirtualDir;
                                        
										// Check if applicationHost.config files has 'remove' and 'lockItem' for section 
										// "system.webServer/defaultDocument".
										if (1 == IIS7ConfigSectionIsLocked("system.webServer", "defaultDocument", ref lockType))
										{
											// When the section is reported locked, configObj stays
											// null, so the null check below switches to
											// applicationHost.config just as it does when no
											// web.config could be opened.
											bWebConfigLocked = true;
										}
										// Check if we can set web.config.
										else if ((sAppName == "/") && (sVirtualDir == "/"))
										{
											// GetWebConfiguration takes the site name and, below
											// the site root, a virtual path built from the
											// application and directory parts that are not "/",
											// mirroring the location path above.
											configObj = objServerManager.GetWebConfiguration(webSiteName);
										}
										else if (sVirtualDir == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName);
										}
										else if (sAppName == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sVirtualDir);
										}
										else
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName + sVirtualDir);
										}

										if (null == configObj)
										{
											// If we can't open web.config maybe it was removed (but section still allowed for add, so we can do it).
											// In this case we need to set applicationHost.config.
											bWebConfigLoaded = false;
											// The fallback keeps the method working when the
											// section is locked or no web.config opens, at the
											// cost of storing the setting centrally.
											configObj = objServerManager.GetApplicationHostConfiguration();
											if (null == configObj)
											{
												strErrorMsg = "Failed to retrieve configuration info.";
												return 2;
											}
										}
										else
										{
											bWebConfigLoaded = true;
										}

										ConfigurationSection section;
										// A web.config already belongs to its location, so its
										// section is read without a path. applicationHost.config
										// needs configPath to reach the one site, application or
										// directory.
										if (bWebConfigLoaded)
										{
											section = configObj.GetSection("system.webServer/defaultDocument");
										}
										else
										{
											section = configObj.GetSection("system.webServer/defaultDocument", configPath);
										}

										if (null == section)
										{
											strErrorMsg = "Failed to initialize config section 'system.webServer/defaultDocument'.";
											return 3;
										}

                                        // If collection already contains the value, bail out so we don't get a duplicate entry.
                                        ConfigurationElementCollection colFiles = section.GetCollection("files");
                                        // A null collection gives code 4 before anything is added.
                                        if (null == colFiles)
                                        {
                                            strErrorMsg = "Could not get config element collection 'files' from section 'system.webServer/defaultDocument'.";
                                            return 4;
                                        }

                                        // The duplicate check ignores letter case, so adding
                                        // "Index.HTML" while "index.html" is listed returns 0.
                                        // Because that return comes before CommitChanges, nothing
                                        // is written.
                                        foreach (ConfigurationElement fileElement in colFiles)
                                        {
                                            if (0 == String.Compare(fileElement["value"].ToString(), sFilename, true))
                                            {
                                                strErrorMsg = "File '" + sFilename + "' is already in the list of default documents.";
                                                return 0;         // Not an error message, so no error code.
                                            }
                                        }

                                        // The new add element goes to index 0, so it becomes the
                                        // first file IIS tries for a request that names only the
                                        // directory.
                                        ConfigurationElement child = colFiles.CreateElement("add");
                                        child["value"] = sFilename;
                                        colFiles.AddAt(0, child);

										break;
									}
								}

								break;
							}
						}

						break;
					}
				}

				// We must commit the changes to IIS 7.
				if (bVirtualDirMatch) objServerManager.CommitChanges();
			}
			catch (Exception ex)
			{
				strErrorMsg = "Exception occurred: " + ex.ToString();
				return 5;
			}

			// bWebConfigLoaded is tested first. When neither flag is set, the section was not
			// reported locked but no web.config could be opened.
			if (bVirtualDirMatch)
			{
				if (bWebConfigLoaded)
				{
					strErrorMsg = "Default document '" + sFilename + "' has been added in web.config.";
				}
				else if (bWebConfigLocked)
				{
					strErrorMsg = "Default document '" + sFilename + "' has been added in applicationHost.config (section was locked).";
				}
				else
				{
					strErrorMsg = "Default document '" + sFilename + "' has been added in applicationHost.config (web.config was not found).";
				}

				retValue = 0;
			}
			else if (bAppNameMatch)
			{
				strErrorMsg = "Virtual directory '" + sVirtualDir + "' was not found.";
				retValue = 7;
			}
			else if (bWebSiteMatch)
			{
				strErrorMsg = "Application '" + sAppName + "' was not found.";
				retValue = 8;
			}
			else
			{
				strErrorMsg = "Web Site '" + sWebSiteID + "' was not found.";
				retValue = 9;
			}

			return retValue;
		}


		/// <summary>
		/// Removes a file name from the system.webServer/defaultDocument files list of a virtual
		/// directory, choosing web.config or applicationHost.config the same way as
		/// IIS7VirtualDirAddDefaultDoc. Returns 0 when the name is removed or was not listed.
		/// Returns the same codes as the add method for empty input, missing configuration, section
		/// or collection, exceptions, and unknown directory, application or site.
		/// </summary>
		public int IIS7VirtualDirRemoveDefaultDoc(string strWebSiteID, string strAppName, string strVirtualDir, string strFilename, ref string strErrorMsg)
		{
			bool bWebSiteMatch = false;	// We can return correct error code only if we know that we found the web site.
			bool bAppNameMatch = false;
			bool bVirtualDirMatch = false;
			bool bWebConfigLoaded = false;
			// Tells whether any entry matched. The method returns 0 right after the search when
			// none did.
			bool bFileListMatch = false;
			bool bWebConfigLocked = false;
			int retValue = 0;

			string sWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
			string sAppName = "/" + Helper_FixInstallShieldString(strAppName);
			string sVirtualDir = "/" + Helper_FixInstallShieldString(strVirtualDir);
			string sFilename = Helper_FixInstallShieldString(strFilename);

			// Verify some parameters that are necessary for this action.
			if (String.IsNullOrEmpty(sWebSiteID))
			{
				strErrorMsg = "Cannot remove default document. Web Site ID is not specified.";
				return 1;
			}
			if (String.IsNullOrEmpty(sFilename))
			{
				strErrorMsg = "Cannot remove default document. Filename is not specified.";
				return 1;
			}

			try
			{
				// Convert Web Site ID from string to INT64.
				Int64 iWebSiteID = Convert.ToInt64(sWebSiteID);

				// Open IIS
				ServerManager objServerManager = new ServerManager();

				foreach (Site objWebSite in objServerManager.Sites)
				{
					if (objWebSite.Id == iWebSiteID)
					{
						bWebSiteMatch = true;
						string webSiteName = objWebSite.Name;

						foreach (Application objApp in objWebSite.Applications)
						{
							if (String.Compare(objApp.Path, sAppName, true) == 0)
							{
								bAppNameMatch = true;

								foreach (VirtualDirectory objVirtDir in objApp.VirtualDirectories)
								{
									if (String.Compare(objVirtDir.Path, sVirtualDir, true) == 0)
									{
										bVirtualDirMatch = true;

										Configuration configObj = null;
										string lockType = "";

                                        // Determine unique web.config location path as we use it more than once.
                                        string configPath;
                                        if ("/" == sAppName && "/" == sVirtualDir) configPath = webSiteName;
                                        else if ("/" == sAppName) configPath = webSiteName + sVirtualDir;
                                        else if ("/" == sVirtualDir) configPath = webSiteName + sAppName;
                                        else configPath = webSiteName + sAppName + sVirtualDir;

										// Check if applicationHost.config files has 'remove' and 'lockItem' for section 
										// "system.webServer/defaultDocument".
										if (1 == IIS7ConfigSectionIsLocked("system.webServer", "defaultDocument", ref lockType))
										{
											// As in the add method, a reported lock leaves
											// configObj null and routes the edit to
											// applicationHost.config.
											bWebConfigLocked = true;
										}
										// Check if we can set web.config.
										else if ((sAppName == "/") && (sVirtualDir == "/"))
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName);
										}
										else if (sVirtualDir == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName);
										}
										else if (sAppName == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sVirtualDir);
										}
										else
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName + sVirtualDir);
										}

										if (null == configObj)
										{
											// If we can't open web.config maybe it was removed (but section still allowed for add, so we can do it).
											// In this case we need to set applicationHost.config.
											bWebConfigLoaded = false;
											// Reached both when the section is reported locked and
											// when no web.config for the location could be opened.
											configObj = objServerManager.GetApplicationHostConfiguration();
											if (null == configObj)
											{
												strErrorMsg = "Failed to retrieve configuration info.";
												return 2;
											}
										}
										else
										{
											bWebConfigLoaded = true;
										}

										ConfigurationSection section;
										if (bWebConfigLoaded)
										{
											section = configObj.GetSection("system.webServer/defaultDocument");
										}
										else
										{
											section = configObj.GetSection("system.webServer/defaultDocument", configPath);
										}

										if (null == section)
										{
											strErrorMsg = "Failed to initialize config section 'system.webServer/defaultDocument'.";
											return 3;
										}

										// Enable default document.
										section["enabled"] = true;

										// The enabled flag set just before is kept only if an
										// entry is actually removed. When the name is not listed,
										// the method returns before CommitChanges and that change
										// is dropped with the rest.
										ConfigurationElementCollection col = section.GetCollection("files");
										if (null == col)
										{
											strErrorMsg = "Could not get config element collection 'files' from section 'system.webServer/defaultDocument'.";
											return 4;
										}

                                        // Only the first entry that matches without regard to
                                        // letter case is removed. The break ends the enumeration
                                        // right after Remove, so the collection is not walked on
                                        // after it has changed.
                                        bFileListMatch = false;
                                        foreach (ConfigurationElement cfgElement in col)
										{
											if (String.Compare(cfgElement["value"].ToString(), sFilename, true) == 0)
											{
                                                bFileListMatch = true;
                                                col.Remove(cfgElement);
												break;
											}
										}

                                        if (!bFileListMatch)
                                        {
                                            strErrorMsg = "File '" + sFilename + "' is not in the list of default documents. No need to remove.";
                                            // Returning here, inside the loops, skips
                                            // CommitChanges, so the configuration stays exactly as
                                            // it was.
                                            return 0;
                                        }

										break;
									}
								}

								break;
							}
						}

						break;
					}
				}

				// We must commit the changes to IIS 7.
				if (bVirtualDirMatch) objServerManager.CommitChanges();
			}
			catch (Exception ex)
			{
				strErrorMsg = "Exception occurred: " + ex.ToString();
				return 5;
			}

			if (bVirtualDirMatch)
			{
				if (bWebConfigLoaded)
				{
					strErrorMsg = "Default document '" + sFilename + "' has been removed from web.config.";
				}
				else if (bWebConfigLocked)
				{
					strErrorMsg = "Default document '" + sFilename + "' has been removed from applicationHost.config (the section was locked).";
				}
				else
				{
					strErrorMsg = "Default document '" + sFilename + "' has been removed from applicationHost.config (web.config was not found).";
				}

				retValue = 0;
			}
			else if (bAppNameMatch)
			{
				strErrorMsg = "Virtual directory '" + sVirtualDir + "' was not found.";
				retValue = 7;
			}
			else if (bWebSiteMatch)
			{
				strErrorMsg = "Application '" + sAppName + "' was not found.";
				retValue = 8;
			}
			else
			{
				strErrorMsg = "Web Site '" + sWebSiteID + "' was not found.";
				retValue = 9;
			}

			return retValue;
		}


		/// <summary>
		/// Adds a mimeMap entry mapping a file extension to a MIME type in
		/// system.webServer/staticContent for a virtual directory, choosing web.config or
		/// applicationHost.config as the default document methods do. Returns 0 when the mapping is
		/// added or the extension is already mapped, and 1 when the site ID, extension or type is
		/// empty. Returns 2, 3 or 4 for missing configuration, section or collection, 5 on any
		/// exception, and 7, 8 or 9 when the directory, application or site is not found.
		/// </summary>
		public int IIS7VirtualDirAddMimeMap(string strWebSiteID, string strAppName, string strVirtualDir, string strExtension, string strType, ref string strErrorMsg)
		{
			bool bWebSiteMatch = false;	// We can return correct error code only if we know that we found the web site.
			bool bAppNameMatch = false;
			bool bVirtualDirMatch = false;
			bool bWebConfigLoaded = false;
			bool bWebConfigLocked = false;
			int retValue = 0;

			string sWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
			string sAppName = "/" + Helper_FixInstallShieldString(strAppName);
			string sVirtualDir = "/" + Helper_FixInstallShieldString(strVirtualDir);
			string sExtension = Helper_FixInstallShieldString(strExtension);
			string sType = Helper_FixInstallShieldString(strType);

			// Verify some parameters that are necessary for this action.
			if (String.IsNullOrEmpty(sWebSiteID))
			{
				strErrorMsg = "Cannot add MIME map. Web Site ID is not specified.";
				return 1;
			}
			if (String.IsNullOrEmpty(sExtension))
			{
				strErrorMsg = "Cannot add MIME map. File extension is not specified.";
				return 1;
			}
			if (String.IsNullOrEmpty(sType))
			{
				strErrorMsg = "Cannot add MIME map. File type is not specified.";
				return 1;
			}

			try
			{
				// Convert Web Site ID from string to INT64.
				Int64 iWebSiteID = Convert.ToInt64(sWebSiteID);

				// Open IIS
				ServerManager objServerManager = new ServerManager();

				foreach (Site objWebSite in objServerManager.Sites)
				{
					if (objWebSite.Id == iWebSiteID)
					{
						bWebSiteMatch = true;
						string webSiteName = objWebSite.Name;

						foreach (Application objApp in objWebSite.Applications)
						{
							if (String.Compare(objApp.Path, sAppName, true) == 0)
							{
								bAppNameMatch = true;

								foreach (VirtualDirectory objVirtDir in objApp.VirtualDirectories)
								{
									if (String.Compare(objVirtDir.Path, sVirtualDir, true) == 0)
									{
										bVirtualDirMatch = true;

										Configuration configObj = null;
										string lockType = "";

										// Check if applicationHost.config files has 'remove' and 'lockItem' for section 
										// "system.webServer/staticContent".
										if (1 == IIS7ConfigSectionIsLocked("system.webServer", "staticContent", ref lockType))
										{
											// A reported lock on staticContent leaves configObj
											// null, which sends the edit to applicationHost.config
											// below.
											bWebConfigLocked = true;
										}
										// Check if we can set web.config.
										else if ((sAppName == "/") && (sVirtualDir == "/"))
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName);
										}
										else if (sVirtualDir == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName);
										}
										else if (sAppName == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sVirtualDir);
										}
										else
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName + sVirtualDir);
										}

										if (null == configObj)
										{
											// If we can't open web.config maybe it was removed (but section still allowed for add, so we can do it).
											// In this case we need to set applicationHost.config.
											bWebConfigLoaded = false;
											configObj = objServerManager.GetApplicationHostConfiguration();
											if (null == configObj)
											{
												strErrorMsg = "Failed to retrieve configuration info.";
												return 2;
											}
											// This interim text is replaced by a later message on
											// every path out of the method.
											strErrorMsg = "Set configuration object (applicationHost.config).";
										}
										else
										{
											bWebConfigLoaded = true;
											strErrorMsg = "Set configuration object (web.config).";
										}

										// Built by the same rule as configPath in the other
										// methods and used only with applicationHost.config.
										string scLcPath;
										if ((sAppName == "/") && (sVirtualDir == "/"))
										{
											scLcPath = webSiteName;
										}
										else if (sVirtualDir == "/")
										{
											scLcPath = webSiteName + sAppName;
										}
										else if (sAppName == "/")
										{
											scLcPath = webSiteName + sVirtualDir;
										}
										else
										{
											scLcPath = webSiteName + sAppName + sVirtualDir;
										}

										string scPath = "system.webServer/staticContent";
										ConfigurationSection section;
										if (bWebConfigLoaded)
										{
											section = configObj.GetSection(scPath);
										}
										else
										{
											section = configObj.GetSection(scPath, scLcPath);
										}

										if (null == section)
										{
											strErrorMsg = "Failed to initialize config section '" + scPath + "'.";
											return 3;
										}

										// GetCollection without a name returns the section's
										// default collection, which is where the mimeMap elements
										// are added below.
										ConfigurationElementCollection collection = section.GetCollection();
										if (null == collection)
										{
											strErrorMsg = "Could not get config element collection of section '" + scPath + "'.";
											return 4;
										}

										// If file extension has been already registered, bail out.
										foreach (ConfigurationElement element in collection)
										{
											// An entry without a fileExtension or mimeType
											// attribute reads as an empty string instead of
											// failing on a null value.
											string feValue = "";
											string mtValue = "";
											if (element["fileExtension"] != null)
											{
												feValue = element["fileExtension"].ToString();
											}
											if (element["mimeType"] != null)
											{
												mtValue = element["mimeType"].ToString();
											}
											// This comparison is case-sensitive, so ".PDF" and
											// ".pdf" are treated as different extensions. An
											// extension already present returns 0 with its current
											// type in the message, and that type is left unchanged
											// even when it differs from sType.
											if (feValue == sExtension)
											{
												strErrorMsg = "MIME map for '" + sExtension + "' is already registered (type is '" + mtValue + "'). No need to add.";
												return 0;
											}
										}

										// Create a new element
										ConfigurationElement addElement = collection.CreateElement("mimeMap");
										addElement["fileExtension"] = sExtension;
										addElement["mimeType"] = sType;
										// Add appends the new mimeMap at the end of the
										// collection. The commit after the loops saves it.
										collection.Add(addElement);

										break;
									}
								}

								break;
							}
						}

						break;
					}
				}

				// We must commit the changes to IIS 7.
				if (bVirtualDirMatch) objServerManager.CommitChanges();
			}
			catch (Exception ex)
			{
				strErrorMsg = "Exception occurred: " + ex.ToString();
				return 5;
			}

			if (bVirtualDirMatch)
			{
				if (bWebConfigLoaded)
				{
					strErrorMsg = "MIME map for '" + sExtension + "' has been added in web.config.";
				}
				else if (bWebConfigLocked)
				{
					strErrorMsg = "MIME map for '" + sExtension + "' has been added in applicationHost.config (the section was locked).";
				}
				else
				{
					strErrorMsg = "MIME map for '" + sExtension + "' has been added in applicationHost.config (web.config was not found).";
				}

				retValue = 0;
			}
			else if (bAppNameMatch)
			{
				strErrorMsg = "Virtual directory '" + sVirtualDir + "' was not found.";
				retValue = 7;
			}
			else if (bWebSiteMatch)
			{
				strErrorMsg = "Application '" + sAppName + "' was not found.";
				retValue = 8;
			}
			else
			{
				strErrorMsg = "Web Site '" + sWebSiteID + "' was not found.";
				retValue = 9;
			}

			return retValue;
		}


		/// <summary>
		/// Sets the mode attribute of system.web/sessionState to InProc for a virtual directory,
		/// choosing web.config or applicationHost.config as the other methods do. Returns 0 when
		/// the mode is set or was already InProc, and 1 for an empty site ID. Returns 2, 3 or 4 for
		/// missing configuration, section or mode attribute, 5 on any exception, and 7, 8 or 9 when
		/// the directory, application or site is not found.
		/// </summary>
		public int IIS7VirtualDirEnableSessionState(string strWebSiteID, string strAppName, string strVirtualDir, ref string strErrorMsg)
		{
			bool bWebSiteMatch = false;	// We can return correct error code only if we know that we found the web site.
			bool bAppNameMatch = false;
			bool bVirtualDirMatch = false;
			bool bWebConfigLoaded = false;
			bool bWebConfigLocked = false;
			int retValue = 0;

			// Declared outside the loops but assigned and read only inside the matching site.
			string webSiteName;
			string sWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
			string sAppName = "/" + Helper_FixInstallShieldString(strAppName);
			string sVirtualDir = "/" + Helper_FixInstallShieldString(strVirtualDir);

			// Verify some parameters that are necessary for this action.
			if (String.IsNullOrEmpty(sWebSiteID))
			{
				strErrorMsg = "Cannot enable session state. Web Site ID is not specified.";
				return 1;
			}

			try
			{
				// Convert Web Site ID from string to INT64.
				Int64 iWebSiteID = Convert.ToInt64(sWebSiteID);

				// Open IIS
				ServerManager objServerManager = new ServerManager();

				foreach (Site objWebSite in objServerManager.Sites)
				{
					if (objWebSite.Id == iWebSiteID)
					{
						bWebSiteMatch = true;
						webSiteName = objWebSite.Name;

						foreach (Application objApp in objWebSite.Applications)
						{
							if (String.Compare(objApp.Path, sAppName, true) == 0)
							{
								bAppNameMatch = true;

								foreach (VirtualDirectory objVirtDir in objApp.VirtualDirectories)
								{
									if (String.Compare(objVirtDir.Path, sVirtualDir, true) == 0)
									{
										bVirtualDirMatch = true;

										Configuration configObj = null;
										string lockType = "";

										// Check if applicationHost.config files has 'remove' and 'lockItem' for section 
										// "system.web/sessionState".
										if (1 == IIS7ConfigSectionIsLocked("system.web", "sessionState", ref lockType))
										{
											// A reported lock on system.web/sessionState leaves
											// configObj null, so the session setting is written to
											// applicationHost.config.
											bWebConfigLocked = true;
										}
										// Check if we can set web.config.
										else if ((sAppName == "/") && (sVirtualDir == "/"))
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName);
										}
										else if (sVirtualDir == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName);
										}
										else if (sAppName == "/")
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sVirtualDir);
										}
										else
										{
											configObj = objServerManager.GetWebConfiguration(webSiteName, sAppName + sVirtualDir);
										}

										if (null == configObj)
										{
											// If we can't open web.config maybe it was removed (but section still allowed for add, so we can do it).
											// In this case we need to set applicationHost.config.
											bWebConfigLoaded = false;
											configObj = objServerManager.GetApplicationHostConfiguration();
											if (null == configObj)
											{
												strErrorMsg = "Failed to retrieve configuration info.";
												return 2;
											}
										}
										else
										{
											bWebConfigLoaded = true;
										}

										// Built by the same rule as configPath in the other
										// methods and used only with applicationHost.config.
										string lcPath;
										if ((sAppName == "/") && (sVirtualDir == "/"))
										{
											lcPath = webSiteName;
										}
										else if (sVirtualDir == "/")
										{
											lcPath = webSiteName + sAppName;
										}
										else if (sAppName == "/")
										{
											lcPath = webSiteName + sVirtualDir;
										}
										else
										{
											lcPath = webSiteName + sAppName + sVirtualDir;
										}

										ConfigurationSection section;
										if (bWebConfigLoaded)
										{
											section = configObj.GetSection("system.web/sessionState");
										}
										else
										{
											section = configObj.GetSection("system.web/sessionState", lcPath);
										}

										if (null == section)
										{
											strErrorMsg = "Failed to initialize config section 'system.web/sessionState'.";
											return 3;
										}

										// We have found it - there can be just one "session state". Set it and leave.
										ConfigurationAttribute ss_attr = section.GetAttribute("mode");
										// Only the mode attribute is touched. The rest of the
										// section stays as it is.
										if (null == ss_attr)
										{
											strErrorMsg = "Attribute 'mode' was not found.";
											return 4;
										}

										// The stored mode is unboxed as an int and compared with
										// the numeric value of SessionStateMode.InProc. When they
										// are equal the method returns 0 before CommitChanges, so
										// nothing is written.
										if ((int)ss_attr.Value == (int)System.Web.SessionState.SessionStateMode.InProc)
										{
											strErrorMsg = "Session state mode is already set to 'InProc'.";
											return 0;
										}

										// Assigning the enum member stages InProc as the new mode.
										// The commit after the loops saves it.
										ss_attr.Value = System.Web.SessionState.SessionStateMode.InProc;

										break;
									}
								}

								break;
							}
						}

						break;
					}
				}

				// We must commit the changes to IIS 7.
				if (bVirtualDirMatch) objServerManager.CommitChanges();
			}
			catch (Exception ex)
			{
				strErrorMsg = "Exception occurred: " + ex.ToString();
				return 5;
			}

			// Success messages depend on where the value went: web.config first, then
			// applicationHost.config because of a lock, else applicationHost.config because no
			// web.config opened.
			if (bVirtualDirMatch)
			{
				if (bWebConfigLoaded)
				{
					strErrorMsg = "Session state has been enabled and mode set to InProc in web.config).";
				}
				else if (bWebConfigLocked)
				{
					strErrorMsg = "Session state has been enabled and mode set to InProc in applicationHost.config (the section was locked).";
				}
				else
				{
					strErrorMsg = "Session state has been enabled and mode set to InProc in applicationHost.config (web.config was not found).";
				}

				retValue = 0;
			}
			else if (bAppNameMatch)
			{
				strErrorMsg = "Virtual directory '" + sVirtualDir + "' was not found.";
				retValue = 7;
			}
			else if (bWebSiteMatch)
			{
				strErrorMsg = "Application '" + sAppName + "' was not found.";
				retValue = 8;
			}
			else
			{
				strErrorMsg = "Web Site '" + sWebSiteID + "' was not found.";
				retValue = 9;
			}

			return retValue;
		}

	}
}

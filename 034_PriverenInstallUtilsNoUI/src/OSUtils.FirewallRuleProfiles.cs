/*
 * Sets which Windows Firewall profiles (Domain, Private, Public) apply to every firewall rule
 * whose application path begins with a given folder. It goes through the firewall policy COM
 * object in up to three passes: it scans the rules to find matching ones that differ from the
 * requested profiles, writes the new profile mask to each of those, and re-reads the rules to
 * recount when any write failed. strErrorMsg is filled as a running log on success as well as on
 * failure. Return codes: 0 is done or nothing to change, 1 is no folder, 2 is an unexpected
 * exception, 3 is the COM object could not be created, and 4 is some rules failed.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Management;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using Microsoft.CSharp;
using Microsoft.CSharp.RuntimeBinder;
using Microsoft.Win32;

namespace Priveren.InstallUtilsNoUI
{
	public partial class OSUtils
	{
		/// <summary>
		/// Each profile flag is on only when its argument is exactly 1, so 2 or -1 counts as off.
		/// </summary>
		public int OSWinFirewallSetApplicableProfilesInRulesForAppsInFolder(string strDir, long lDomain, long lPrivate, long lPublic, ref string strErrorMsg)
		{
			bool bDomain;
			bool bPrivate;
			bool bPublic;
			int lResult = 0;
			int lVerify = 0;
			string strDirOnly = Helper_FixInstallShieldString(strDir);

			dynamic chkObj;
			string chkEDesc;

			// Checks the normalized folder, not the raw argument, so an input that normalizes to
			// empty also returns 1.
			if (string.IsNullOrEmpty(strDirOnly))
			{
				strErrorMsg = "Application folder is not specified.";
				return 1;
			}

			if (lDomain == 1L)
			{
				bDomain = true;
			}
			else
			{
				bDomain = false;
			}

			if (lPrivate == 1L)
			{
				bPrivate = true;
			}
			else
			{
				bPrivate = false;
			}

			if (lPublic == 1L)
			{
				bPublic = true;
			}
			else
			{
				bPublic = false;
			}

			// This assignment replaces whatever the caller passed in, and every later message is
			// appended after it.
			strErrorMsg = "Setting applicable profiles. New value: Domain = " + bDomain.ToString() + ", Private = " + bPrivate.ToString() + ", Public = " + bPublic.ToString() + "\r\n";

			try
			{
				chkEDesc = "";
				chkObj = Helper_CreateCOMObjInstance(cstrProgIDFirewallPolicy2, ref chkEDesc);
				if (chkObj == null)
				{
					strErrorMsg = chkEDesc;
					return 3;
				}

				// Rules are collected first and changed in a separate loop, so the rule collection
				// is not modified while it is being enumerated.
				var objRuleList = new List<object>();
				// Get a list of rules to update
				foreach (var objRule in chkObj.Rules)
				{
					if (objRule != null)
					{
						string ruleApplicationName = objRule.ApplicationName == null ? "" : objRule.ApplicationName;
						// Matching is a case-sensitive prefix test on the rule's application path,
						// and rules with no application path never match.
						if (ruleApplicationName.StartsWith(strDirOnly))
						{
							string ruleName = objRule.Name == null ? "<no name>" : objRule.Name;

							// The Profiles bitmask is read as bit 1 for Domain, bit 2 for Private
							// and bit 4 for Public. For example, Profiles = 7 means all three are
							// on.
							bool ruleProfileDomain = ((objRule.Profiles & 1) == 1);
							bool ruleProfilePrivate = ((objRule.Profiles & 2) == 2);
							bool ruleProfilePublic = ((objRule.Profiles & 4) == 4);
							strErrorMsg = strErrorMsg + "Found '" + ruleName + "'. Current value: Domain = " + ruleProfileDomain.ToString() + ", Private = " + ruleProfilePrivate.ToString() + ", Public = " + ruleProfilePublic.ToString() + "\r\n";
							// A rule is queued only if at least one flag differs. For example,
							// with lDomain=1, lPrivate=0 and lPublic=1, a rule with Profiles = 7
							// is queued because Private differs.
							if (ruleProfileDomain != bDomain || ruleProfilePrivate != bPrivate || ruleProfilePublic != bPublic)
							{
								strErrorMsg = strErrorMsg + "Updating '" + ruleName + "'.\r\n";
								objRuleList.Add(objRule);
							}
							else
							{
								strErrorMsg = strErrorMsg + "Not updating '" + ruleName + "'.\r\n";
							}
						}
					}
				}

				if (objRuleList.Count == 0)
				{
					// No rules  to update.
					strErrorMsg = strErrorMsg + "No rules to update.";

					return 0;
				}

				strErrorMsg = strErrorMsg + "Found " + objRuleList.Count + " rule(s) to update.\r\n";

				// We found some rules to update.
				lResult = 0; // (we use lResult to track number of rules that is successfully added/updated.
				lVerify = 0; // use lVerify to track which rule is failed to update.
				
				foreach (var objRuleTemp in objRuleList)
				{
					dynamic objRule = objRuleTemp;
					// add the new profile to the rule.
					try
					{
						// Builds the new mask from the flags. For example, Domain with Public
						// gives 1 + 4 = 5.
						int lProfile = 0;
						if (bDomain)
						{
							lProfile = lProfile + 1;
						}
						if (bPrivate)
						{
							lProfile = lProfile + 2;
						}
						if (bPublic)
						{
							lProfile = lProfile + 4;
						}
						// When all three are requested, the mask 7 is also ORed with
						// NET_FW_PROFILE2_ALL.
						if (bDomain & bPrivate & bPublic)
						{
							lProfile = lProfile | NET_FW_PROFILE2_ALL;
						}
						objRule.Profiles = lProfile;
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to set new value: " + ex.ToString() + "\r\n";
						lVerify = lVerify + 1;
						continue;
					} // try/catch

					// A failure here or in setting the mask counts the rule once in lVerify. The
					// loop then moves on, so one bad rule does not stop the others.
					try
					{
						// Add it to the rule list
						chkObj.Rules.Add(objRule);
						strErrorMsg = strErrorMsg + "Updated '" + (objRule.Name == null ? "<no name>" : objRule.Name) + "'.\r\n";

						lResult = lResult + 1;
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Add/update exception: " + ex.ToString() + "\r\n";
						lVerify = lVerify + 1;
					} // try/catch
				}

				if (lVerify > 0)
				{
					// Something failed. Read the rules again and count which ones now carry the new profiles.
					try
					{
						chkObj = null;
						// A new policy object is created so the rules are read back fresh rather
						// than through the instance that was just used for the writes.
						chkObj = Helper_CreateCOMObjInstance(cstrProgIDFirewallPolicy2, ref chkEDesc);
						if (chkObj != null)
						{
							int lVerifiedOk = 0;
							int lVerifiedFailed = 0;
							foreach (var objRuleTemp in chkObj.Rules)
							{
								dynamic objRule = objRuleTemp;
								if (objRule != null)
								{
									string ruleApplicationName = objRule.ApplicationName == null ? "" : objRule.ApplicationName;
									if (ruleApplicationName.StartsWith(strDirOnly))
									{
										string ruleName = objRule.Name == null ? "<no name>" : objRule.Name;

										bool ruleProfileDomain = ((objRule.Profiles & 1) == 1);
										bool ruleProfilePrivate = ((objRule.Profiles & 2) == 2);
										bool ruleProfilePublic = ((objRule.Profiles & 4) == 4);
										strErrorMsg = strErrorMsg + "'" + ruleName + "' - current value: Domain = " + ruleProfileDomain.ToString() + ", Private = " + ruleProfilePrivate.ToString() + ", Public = " + ruleProfilePublic.ToString() + "\r\n";
										// Every matching rule is counted here, including rules
										// that needed no change. For example, with three matching
										// rules of which one was already correct, one updated and
										// one failed, the result is ok = 2 and failed = 1.
										if (ruleProfileDomain == bDomain && ruleProfilePrivate == bPrivate && ruleProfilePublic == bPublic)
										{
											lVerifiedOk = lVerifiedOk + 1;
										}
										else
										{
											lVerifiedFailed = lVerifiedFailed + 1;
										}
									}
								}
							}

							// These counts replace the first pass's counts only when the re-read
							// succeeds. If the object is null or an exception occurs, the original
							// counts stay.
							lResult = lVerifiedOk;
							lVerify = lVerifiedFailed;
						}
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Exception occurred while verifying changes: " + ex.ToString() + "\r\n";
					}
				}
				chkObj = null;
			} // try
			catch (Exception ex)
			{
				strErrorMsg = strErrorMsg + "Exception occurred: " + ex.ToString();
				return 2;
			} // catch

			// Any remaining failure count returns 4 after the first two checks pass, even when
			// some rules were updated.
			if (lVerify > 0)
			{
				strErrorMsg = strErrorMsg + "Successfully updated " + lResult + " rule(s). Failed to update " + lVerify + " rule(s).";
				return 4;
			}

			strErrorMsg = strErrorMsg + "Successfully updated all " + lResult + " rule(s).";
			return 0;
		}
	}
}

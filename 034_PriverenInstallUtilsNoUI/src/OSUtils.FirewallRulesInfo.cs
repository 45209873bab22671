/*
 * Builds a text report of every rule held by a Windows Firewall policy COM object, one INI-style
 * section per rule, and hands it back through strInfo along with an integer status code. The
 * policy object is created from a ProgID through a shared helper, and if that fails the helper's
 * message is passed back with an object-creation failure code. Rules are read through late binding
 * with dynamic, so a missing or failing property raises an exception that the catch turns into a
 * failure code, with any partial report attached to the error text.
 */
using System;
using System.Linq;
using System.Management;
using System.Net.NetworkInformation;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Security.Principal;
using System.Security.AccessControl;
using Security;
using Security.Cryptography;
using Helper;

namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /// <summary>
        /// Returns a status cast from EPlatformUtilsLibRetVal; strErrorMsg is written only on
        /// failure, so callers should not read it after success.
        /// </summary>
        public int OSWinFirewallGetAllRulesInfo(ref string strInfo, ref string strErrorMsg)
        {
            // Declared outside the try so the catch can still reach the text gathered before an
            // exception.
            StringBuilder sb = null;

            try
            {
                // it's caller's responsibility to verify if Windows Firewall installed and enabled;
                // sb will have nothing inside if Windows Firewall is not installed.

                strInfo = "";

                // Receives the helper's error text, keeping strErrorMsg untouched unless creation
                // actually fails.
                string strTemp = "";

                // use string (ProgID) to create instance; 
                dynamic netFwPolicy2 = Helper_CreateCOMObjInstance(cstrProgIDFirewallPolicy2, ref strTemp);
                if (netFwPolicy2 == null)
                {
                    // just return message here, the caller should consider it as a "not installed" error
                    strErrorMsg = strTemp;
                    return (int)EPlatformUtilsLibRetVal.OS_UTILS_OBJCREATE_FAILED;
                }

                sb = new StringBuilder();

                // One-based section counter, so the third rule enumerated is headed "[Firewall
                // Rule 3]".
                int i = 1;
                foreach (dynamic rule in netFwPolicy2.Rules)
                {
                    sb.AppendFormat("[Firewall Rule {0}]\r\n", i);
                    // A null property prints as an empty value, so every section keeps the same
                    // keys in the same order.
                    sb.AppendFormat("Name={0}\r\n", rule.Name != null ? rule.Name : "");
                    sb.AppendFormat("Description={0}\r\n", rule.Description != null ? rule.Description : "");
                    sb.AppendFormat("Grouping={0}\r\n", rule.Grouping != null ? rule.Grouping : "");
                    sb.AppendFormat("Enabled={0}\r\n", rule.Enabled);
                    sb.AppendFormat("ApplicationName={0}\r\n", rule.ApplicationName != null ? rule.ApplicationName : "");
                    sb.AppendFormat("ServiceName={0}\r\n", rule.ServiceName != null ? rule.ServiceName : "");
                    sb.AppendFormat("LocalAddresses={0}\r\n", rule.LocalAddresses != null ? rule.LocalAddresses : "");
                    sb.AppendFormat("LocalPorts={0}\r\n", rule.LocalPorts != null ? rule.LocalPorts : "");
                    sb.AppendFormat("RemoteAddresses={0}\r\n", rule.RemoteAddresses != null ? rule.RemoteAddresses : "");
                    sb.AppendFormat("RemotePorts={0}\r\n", rule.RemotePorts != null ? rule.RemotePorts : "");

                    // Six and one are the standard IP protocol numbers for TCP and ICMPv4; any
                    // value matching none of the four branches prints "unknown" and the raw number
                    // is not reported.
                    if (rule.Protocol == 6)
                        sb.Append("Protocol=TCP\r\n");
                    else if (rule.Protocol == NET_FW_IP_PROTOCOL_UDP)
                        sb.Append("Protocol=UDP\r\n");
                    else if (rule.Protocol == 1)
                        sb.Append("Protocol=ICMP v4\r\n");
                    else if (rule.Protocol == NET_FW_IP_PROTOCOL_ICMPv6)
                        sb.Append("Protocol=ICMP v6\r\n");
                    else
                        sb.Append("Protocol=unknown\r\n");

                    // The raw profile mask is printed first and then decoded: AllProfiles compares
                    // the whole mask, while the three lines below each test one bit.
                    sb.AppendFormat("Profiles={0}\r\n", rule.Profiles != null ? rule.Profiles : "");
                    if (rule.Profiles == NET_FW_PROFILE2_ALL)
                        sb.Append("AllProfiles=True\r\n");
                    else
                        sb.Append("AllProfiles=False\r\n");

                    // For example, a mask of 5 gives DomainProfile=True, PrivateProfile=False and
                    // PublicProfile=True.
                    if ((rule.Profiles & 1) == 1)
                        sb.Append("DomainProfile=True\r\n");
                    else
                        sb.Append("DomainProfile=False\r\n");

                    if ((rule.Profiles & 2) == 2)
                        sb.Append("PrivateProfile=True\r\n");
                    else
                        sb.Append("PrivateProfile=False\r\n");

                    if ((rule.Profiles & 4) == 4)
                        sb.Append("PublicProfile=True\r\n");
                    else
                        sb.Append("PublicProfile=False\r\n");

                    sb.AppendFormat("Interfaces={0}\r\n", rule.Interfaces != null ? rule.Interfaces : "");
                    sb.AppendFormat("InterfaceTypes={0}\r\n", rule.InterfaceTypes != null ? rule.InterfaceTypes : "");

                    // Only 1 and 2 are decoded; any other direction value prints "unknown".
                    if (rule.Direction == 1)
                        sb.Append("Direction=Inbound\r\n");
                    else if (rule.Direction == 2)
                        sb.Append("Direction=Outbound\r\n");
                    else
                        sb.Append("Direction=unknown\r\n");

                    // Only 1 (Allow) and 0 (Block) are decoded; other values print "unknown".
                    if (rule.Action == 1)
                        sb.Append("Action=Allow\r\n");
                    else if (rule.Action == 0)
                        sb.Append("Action=Block\r\n");
                    else
                        sb.Append("Action=unknown\r\n");

                    sb.AppendFormat("EdgeTraversal={0}\r\n", rule.EdgeTraversal != null ? rule.EdgeTraversal : "");

                    i += 1;
                }

                // Assigned only after enumeration finishes, so an exception mid-loop leaves
                // strInfo empty.
                strInfo = sb.ToString();
            }
            catch (Exception e)
            {
                // The exception's ToString includes its type, message and stack trace.
                strErrorMsg = "Exception occurred: " + e.ToString();

                if (sb != null)
                    strErrorMsg += "\r\nInfo gathered until exception occurred:\r\n" + sb.ToString();

                return (int)EPlatformUtilsLibRetVal.OS_UTILS_FAILED;
            }

            return (int)EPlatformUtilsLibRetVal.OS_UTILS_SUCCESS;
        }
    }
}

/*
 * Gathers system information through WMI queries and the .NET Environment and TimeZone APIs, and
 * hands results back through ref string parameters along with an integer status code. Most methods
 * build ConnectionOptions with a one-minute timeout, open a ManagementScope on the local
 * root\cimv2 namespace, run a SELECT * query and walk each returned object's properties. One
 * method queries a namespace and class named by the caller, and another reads the RSOP computer
 * namespace. Results come back in three forms: single values copied into ref strings, lists of
 * "ID=Name|" entries, and full property dumps written to a text file. The methods keep no state
 * between calls, so they can be called in any order.
 */
using System;
using System.Management;
using System.IO;
using System.Text;
//////////////////////////////////////////////////////////////////////////
//
// OS functions.
//
//////////////////////////////////////////////////////////////////////////
namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetWMIClassPropertyValue()
        //
        // Read a WMI class property value from a WMI class object.
        //
        // Parameters:
        //	lRepository     [in]  - the WMI repository: 1=32bit, 2=64bit
        //	strWMINamespace	[in]  - WMI namespace for the WMI class to be queried; E.g.: root\CIMv2
        //	strWMIClass	    [in]  - WMI class to be queried; E.g.: Win32_ComputerSystem
        //	strProperty	    [in]  - WMI class property to be queried; E.g.: PrimaryOwnerName
        //	strValue	    [out] - where to save the property value
        //	strErrorMsg     [out] - error details in case of error
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - exception was thrown when performing the task - check error details in strErrorMsg
        //   3 - the requested property was not found
        //
        public int OSGetWMIClassPropertyValue(long lRepository, string strWMINamespace, string strWMIClass, string strProperty, ref string strValue, ref string strErrorMsg)
        {
            // Set from lRepository below; when true, a context is attached to the connection that
            // makes WMI use the 64-bit provider.
            bool bIs64bitRegistry = false;
            // Becomes true once any returned object has a property with a matching name. If it
            // stays false, the method returns 3 even though the query itself succeeded.
            bool bPropFound = false;

            // All three inputs go through the class's string helper before they are checked, so
            // the emptiness checks below test the helper's result and not the raw arguments.
            string strWMINamespace_1 = Helper_FixInstallShieldString(strWMINamespace);
            string strWMIClass_1 = Helper_FixInstallShieldString(strWMIClass);
            string strProperty_1 = Helper_FixInstallShieldString(strProperty);
            // The checks run in order and stop at the first failure, so only one missing input is
            // reported, even when several are empty.
            if (string.IsNullOrEmpty(strWMINamespace_1))
            {
                strErrorMsg = "The WMI namespace is not specified.";
                return 1; // error
            }
            if (string.IsNullOrEmpty(strWMIClass_1))
            {
                strErrorMsg = "The WMI class name is not specified.";
                return 1; // error
            }
            if (string.IsNullOrEmpty(strProperty_1))
            {
                strErrorMsg = "The property name is not specified.";
                return 1; // error
            }

            // Only the value 2 selects the 64-bit provider. The value 1, and any other value such
            // as 0 or 3, gets the default context with no architecture override, so unknown values
            // behave exactly like 1.
            if (lRepository == 1)
            {
                bIs64bitRegistry = false;   // 32bit
            }
            else if (lRepository == 2)
            {
                bIs64bitRegistry = true;   // 64bit
            }
            else
            {
                bIs64bitRegistry = false;
            }

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.objectquery.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectsearcher.aspx
            try
            {
                ManagementScope scope;
                ObjectQuery query;
                ConnectionOptions co = new ConnectionOptions();
                // TimeSpan(0, 0, 60) takes hours, minutes and seconds, so the connection timeout
                // is one minute.
                co.Timeout = new TimeSpan(0, 0, 60);
                if (bIs64bitRegistry)
                {
                    // The __ProviderArchitecture=64 context value asks WMI for the 64-bit
                    // provider, and __RequiredArchitecture=true makes that request binding. A
                    // 32-bit process then reads 64-bit data instead of the view for its own
                    // bitness.
                    ManagementNamedValueCollection mnvc = new ManagementNamedValueCollection();
                    mnvc.Add("__ProviderArchitecture", 64);
                    mnvc.Add("__RequiredArchitecture", true);
                    co.Context = mnvc;
                }
                // The namespace string becomes the scope path. A path with no server part, such as
                // the one in the header example, refers to the local machine.
                scope = new ManagementScope(strWMINamespace_1, co);
                // The class name is placed verbatim after FROM in a WQL SELECT, so it has to be a
                // bare class name such as Win32_ComputerSystem. An unknown class makes the
                // enumeration below throw, and the method returns 2.
                query = new ObjectQuery("SELECT * FROM " + strWMIClass_1);
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, query);
                // Every returned object is visited and neither loop stops early. When a class has
                // several instances that carry the property, strValue ends up holding the value
                // from the last one enumerated.
                foreach (ManagementObject mo in searcher.Get())
                {
                    foreach (PropertyData pr in mo.Properties)
                    {
                        // The match is ordinal and ignores case, so "primaryownername" matches
                        // PrimaryOwnerName.
                        if (string.Equals(pr.Name, strProperty_1, StringComparison.OrdinalIgnoreCase))
                        {
                            bPropFound = true;
                            // A property that exists but has no value still counts as found. It
                            // reports the literal text "<null>" rather than an empty string.
                            if (pr.Value == null)
                            {
                                strValue = "<null>";
                            }
                            else
                            {
                                strValue = pr.Value.ToString();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from connecting, querying or enumerating ends up here.
                // ex.ToString() carries the exception type, the message and the stack trace.
                // strValue may already hold a value from an object read before the failure.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // strValue is left exactly as the caller passed it when no object had the property.
            if (!bPropFound)
            {
                strErrorMsg = "Property '" + strProperty_1 + "' was not found.";
                return 3;
            }

            // Success also writes a message into strErrorMsg, so callers must test the return
            // code, not whether strErrorMsg is empty.
            strErrorMsg = "The property value was successfully retrieved.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetInfo
        //
        // Gets general OS info and writes it to a file.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - error message - check strErrorMsg
        //   3 - exception was thrown when performing the task - check error details in strErrorMsg
        //
        public int OSGetInfo(string strOutputFile, ref string strErrorMsg)
        {
            // The path goes through the class's string helper. If the result is empty, the method
            // returns 1 before any file is created.
            string strOutputFile_1 = Helper_FixInstallShieldString(strOutputFile);
            TextWriter tw = null;

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            if (string.IsNullOrEmpty(strOutputFile_1))
            {
                strErrorMsg = "The output file is not specified.";
                return 1; // error
            }

            // new StreamWriter(path) creates the file, or overwrites an existing one. A bad path,
            // a missing folder or a locked file throws here and returns 2, and no writer exists to
            // close.
            try
            {
                tw = new StreamWriter(strOutputFile_1);
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + ex.ToString();
                return 2;
            }

            // WriteLine adds its own line break after the embedded "\r\n", which leaves a blank
            // line under the dashed rule.
            tw.WriteLine("OS info.");
            tw.WriteLine("------------------------------------------\r\n");

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                // The \\localhost path names the local machine explicitly. Because of the fixed
                // namespace, this method cannot be pointed at another computer.
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);

                // retrieve operating system objects
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_OperatingSystem");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                // The collection is reused for Count and for the loop. It holds
                // Win32_OperatingSystem instances, not drives, whatever the variable name says.
                ManagementObjectCollection drives = ms.Get();
                tw.WriteLine("Win32_OperatingSystem");
                tw.WriteLine("----------------------");
                // The count line is written before any object details, so a failure during
                // enumeration leaves a file whose count does not match the objects listed.
                tw.WriteLine("Objects (count: " + drives.Count + "):");
                foreach (ManagementObject mo in drives)
                {
                    // list obj info
                    tw.WriteLine("Object path: '" + mo.Path.ToString() + "'");
                    // Every property of every object is written on its own tab-indented line. For
                    // example, a property named BuildNumber with the string value 19045 is written
                    // as: Property: 'BuildNumber'. Value: '19045' (type: 'String').
                    PropertyDataCollection indexProps = mo.Properties;
                    tw.WriteLine("Properties (count: " + indexProps.Count + "):");
                    foreach (PropertyData pName in indexProps)
                    {
                        string strVal;
                        // Missing values are written as the bare word null, unlike the
                        // single-value methods, which report "<null>".
                        if (pName.Value == null)
                        {
                            strVal = "null";
                        }
                        else if (pName.Name == "SerialNumber")
                        {
                            // The SerialNumber value is replaced by a fixed run of asterisks, so
                            // the real serial never reaches the file. The name test is exact and
                            // case-sensitive.
                            strVal = "**********************************************";
                        }
                        else
                        {
                            strVal = pName.Value.ToString();
                        }
                        // Array-valued properties are printed with the array's ToString(), so a
                        // string array appears as System.String[] rather than as its elements.
                        tw.WriteLine("\tProperty: '" + pName.Name + "'. Value: '" + strVal + "' (type: '" + pName.Type.ToString() + "')");
                    }
                }
                tw.WriteLine("");
            }
            catch (Exception ex)
            {
                // The writer is closed before returning 3, so the header and any properties
                // already written stay in the file.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                tw.Close();
                return 3;
            }
            // Close flushes buffered text to disk. Until this call, the file may be empty or
            // incomplete.
            tw.Close();
            strErrorMsg = "OS info successfully written to '" + strOutputFile_1 + "'.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetProperty
        //
        // Returns specified property from WMI.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - exception was thrown when performing the task - check error details in strErrorMsg
        //   3 - OS property was not found (strValue is empty)
        //
        public int OSGetProperty(string strProperty, ref string strValue, ref string strErrorMsg)
        {
            // Tracks whether any Win32_OperatingSystem object had the requested property. It
            // decides between return 0 and return 3.
            bool bPropFound = false;
            // The property name is the only input and goes through the class's string helper. An
            // empty result returns 1 before WMI is touched.
            string strProperty_1 = Helper_FixInstallShieldString(strProperty);

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            if (string.IsNullOrEmpty(strProperty_1))
            {
                strErrorMsg = "The property name is not specified.";
                return 1; // error
            }

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.objectquery.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectsearcher.aspx
            try
            {
                // This uses the same matching logic as the generic WMI reader above, but the
                // namespace and class are fixed and no 64-bit provider context is applied.
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_OperatingSystem");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                // All objects and properties are scanned without an early exit. If more than one
                // object matched, the last match wins.
                foreach (ManagementObject mo in ms.Get())
                {
                    foreach (PropertyData pr in mo.Properties)
                    {
                        // The comparison is ordinal and ignores case, so "caption" finds Caption.
                        if (string.Equals(pr.Name, strProperty_1, StringComparison.OrdinalIgnoreCase))
                        {
                            bPropFound = true;
                            if (pr.Value == null)
                            {
                                // A property that exists but has no value counts as found and
                                // reports the literal "<null>".
                                strValue = "<null>";
                            }
                            else
                            {
                                strValue = pr.Value.ToString();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any WMI failure returns 2 with the full exception text. strValue may keep
                // whatever it held before.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // When nothing matched, strValue is untouched, not cleared, even though the header
            // says it is empty.
            if (!bPropFound)
            {
                strErrorMsg = "OS property '" + strProperty_1 + "' was not found.";
                return 3;
            }

            // On success strErrorMsg holds a status message, not an empty string.
            strErrorMsg = "OS property successfully retrieved.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetVersionInfo
        //
        // Writes OS version info to a string.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //
        public int OSGetVersionInfo(ref string strOSVerInfo, ref string strErrorMsg)
        {
            // Reads the running OS version from Environment.OSVersion instead of WMI, so no
            // connection or timeout is involved.
            try
            {
                OperatingSystem OSInfo = Environment.OSVersion;
                // Each line is appended with += to whatever the caller passed in, so a non-empty
                // strOSVerInfo keeps its earlier text. Each line has the form Key=value followed
                // by CRLF.
                strOSVerInfo += "Version=" + OSInfo.Version + "\r\n";
                strOSVerInfo += "VersionString=" + OSInfo.VersionString + "\r\n";
                strOSVerInfo += "ServicePack=" + OSInfo.ServicePack + "\r\n";
                // Version fields come from System.Version. For example, version 10.0.19045.0 gives
                // Major=10, Minor=0, Build=19045 and Revision=0.
                Version VerInfo = OSInfo.Version;
                strOSVerInfo += "Version.Major=" + VerInfo.Major + "\r\n";
                // MajorRevision is the high 16 bits of Revision and MinorRevision the low 16 bits.
                // A Revision of 0 therefore makes both 0.
                strOSVerInfo += "Version.MajorRevision=" + VerInfo.MajorRevision + "\r\n";
                strOSVerInfo += "Version.Minor=" + VerInfo.Minor + "\r\n";
                strOSVerInfo += "Version.MinorRevision=" + VerInfo.MinorRevision + "\r\n";
                strOSVerInfo += "Version.Revision=" + VerInfo.Revision + "\r\n";
                strOSVerInfo += "Version.Build=" + VerInfo.Build + "\r\n";
            }
            catch (Exception ex)
            {
                // Lines appended before the exception stay in strOSVerInfo, so on a return of 1
                // the output can be partial.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1;
            }
            // Success returns 0 without writing anything to strErrorMsg, unlike the WMI methods in
            // this class.
            return 0;
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetNumProcessors
        //
        // Retrieve number of physical and logical processors.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - no objects were found
        //   3 - no properties were found
        //   4 - no processor info was found
        //
        public int OSGetNumProcessors(ref string strNumPhysicalProcessors, ref string strNumLogicalProcessors, ref string strErrorMsg)
        {
            // Set when either NumberOfProcessors or NumberOfLogicalProcessors is seen. One of them
            // is enough for success.
            bool bFoundProcessorInfo = false;

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobject.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectcollection.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectsearcher.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.objectquery.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.propertydatacollection.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.propertydata.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectsearcher.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                // Processor counts are read from Win32_ComputerSystem, not from the processor
                // classes.
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_ComputerSystem");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                // Count on the collection enumerates the query result before the loop below walks
                // it.
                ManagementObjectCollection mc = ms.Get();

                // An empty result returns 2 and leaves both count outputs unchanged.
                if (mc.Count == 0)
                {
                    strErrorMsg = "No processor info was found.";
                    return 2;
                }

                // Only the first object is examined, because the loop ends with an unconditional
                // break.
                foreach (ManagementObject mo in mc)
                {
                    PropertyDataCollection pc = mo.Properties;
                    // A first object with no properties returns 3 immediately.
                    if (pc.Count == 0)
                    {
                        strErrorMsg = "Processor details were not found.";
                        return 3;
                    }
                    foreach (PropertyData pr in pc)
                    {
                        // Reset for every property, so the value of one property never carries
                        // over to the next.
                        string strValue = "";
                        if (pr.Value == null)
                        {
                            strValue = "<null>";
                        }
                        else if (string.Compare(pr.Value.ToString(), "System.String[]", true) == 0)
                        {
                            // An array's ToString() returns its type name, so the text test above
                            // detects string arrays. Only the first element is used, and an empty
                            // array leaves the value as "".
                            string[] strArr = (string[])pr.Value;
                            // The loop breaks on its first pass, so it reads at most element 0.
                            for (int i = 0; i < strArr.Length; i++)
                            {
                                strValue = strArr[i];
                                break;
                            }
                        }
                        else
                        {
                            strValue = pr.Value.ToString();
                        }

                        // string.Compare with true ignores case. NumberOfProcessors goes to the
                        // physical output.
                        if (string.Compare(pr.Name, "NumberOfProcessors", true) == 0)
                        {
                            strNumPhysicalProcessors = strValue;
                            bFoundProcessorInfo = true;
                        }
                        // NumberOfLogicalProcessors fills the logical output. If either property
                        // is absent, its output keeps the caller's value while the other is still
                        // filled.
                        if (string.Compare(pr.Name, "NumberOfLogicalProcessors", true) == 0)
                        {
                            strNumLogicalProcessors = strValue;
                            bFoundProcessorInfo = true;
                        }
                    }
                    // This break stops after the first object, whether or not it had the processor
                    // properties.
                    break;
                }
            }
            catch (Exception ex)
            {
                // Exceptions return 1 here, while the other methods in this class use 2 or 3 for
                // exceptions.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1;
            }
            // Returns 4 only when the first object lacked both count properties. Both outputs are
            // then unchanged.
            if (!bFoundProcessorInfo)
            {
                strErrorMsg = "Did not find processor info.";
                return 4;
            }
            // The success message overwrites strErrorMsg, so it is never left empty on a return of
            // 0.
            strErrorMsg = "Processor info successfully obtained.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetProcessorInfo
        //
        // returns general info for one CPU
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - no objects were found
        //   3 - no properties were found
        //
        public int OSGetProcessorInfo(ref string strName, ref string strAddressWidth, ref string strMaxClockSpeed, ref string strNumCores, ref string strNumLogical, ref string strErrorMsg)
        {
            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobject.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectcollection.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectsearcher.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.objectquery.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.propertydatacollection.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.propertydata.aspx
            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementobjectsearcher.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                // Querying the CIM_Processor class also returns instances of its subclasses, so
                // Win32_Processor objects are included.
                ObjectQuery q = new ObjectQuery("SELECT * FROM CIM_Processor");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                // Count enumerates the result once, and the loop below enumerates it again.
                ManagementObjectCollection mc = ms.Get();

                // With no processor objects the method returns 2, and all five outputs keep their
                // incoming values.
                if (mc.Count == 0)
                {
                    strErrorMsg = "No processor info was found.";
                    return 2;
                }

                // Only the first processor object is read because of the break below. On a machine
                // with several sockets, the remaining ones are ignored.
                foreach (ManagementObject mo in mc)
                {
                    PropertyDataCollection pc = mo.Properties;
                    if (pc.Count == 0)
                    {
                        strErrorMsg = "Processor details were not found.";
                        return 3;
                    }
                    // Array values are reduced to their first element and missing values become
                    // "<null>", the same as in the processor-count method.
                    foreach (PropertyData pr in pc)
                    {
                        string strValue = "";
                        if (pr.Value == null)
                        {
                            strValue = "<null>";
                        }
                        else if (string.Compare(pr.Value.ToString(), "System.String[]", true) == 0)
                        {
                            string[] strArr = (string[])pr.Value;
                            for (int i = 0; i < strArr.Length; i++)
                            {
                                strValue = strArr[i];
                                break;
                            }
                        }
                        else
                        {
                            strValue = pr.Value.ToString();
                        }

                        // Each property name maps to one output, and names are compared ignoring
                        // case. An output whose property is not on the object keeps the caller's
                        // value.
                        if (string.Compare(pr.Name, "Name", true) == 0)
                        {
                            strName = strValue;
                        }
                        if (string.Compare(pr.Name, "AddressWidth", true) == 0)
                        {
                            strAddressWidth = strValue;
                        }
                        if (string.Compare(pr.Name, "MaxClockSpeed", true) == 0)
                        {
                            strMaxClockSpeed = strValue;
                        }
                        if (string.Compare(pr.Name, "NumberOfCores", true) == 0)
                        {
                            strNumCores = strValue;
                        }
                        if (string.Compare(pr.Name, "NumberOfLogicalProcessors", true) == 0)
                        {
                            strNumLogical = strValue;
                        }
                    }
                    // Ends the scan after the first processor object.
                    break;
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1;
            }
            // There is no check that any of the five properties was found, so 0 is returned even
            // when every output was left unchanged.
            strErrorMsg = "Processor info successfully obtained.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetTimeZoneInfo
        //
        // Gets time zone info.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //
        public int OSGetTimeZoneInfo(ref string strTimeZoneName, ref string strUtcOffset, ref string strDaylightSavingsTimeInEffect, ref string strErrorMsg)
        {
            try
            {
                // Uses the process's current local time zone through the System.TimeZone class,
                // not WMI.
                TimeZone localZone = TimeZone.CurrentTimeZone;
                // StandardName is returned even while daylight saving time is in effect. The DST
                // state is reported separately below.
                strTimeZoneName = localZone.StandardName;
                // The offset is taken for the current moment, so it includes any daylight saving
                // shift that applies now.
                TimeSpan utcOffset = localZone.GetUtcOffset(DateTime.Now);
                // TotalHours keeps fractions. UTC+05:30 gives "5.5" and UTC-08:00 gives "-8".
                // Convert.ToString formats with the current culture, so the decimal separator can
                // be a comma.
                strUtcOffset = Convert.ToString(utcOffset.TotalHours);
                // The answer is the text "Yes" or "No", evaluated at the current local time.
                if (localZone.IsDaylightSavingTime(DateTime.Now))
                    strDaylightSavingsTimeInEffect = "Yes";
                else
                    strDaylightSavingsTimeInEffect = "No";
            }
            catch (Exception ex)
            {
                // The only failure path returns 1. Outputs assigned before the exception keep
                // their new values.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1; // error
            }
            // Success returns 0 and leaves strErrorMsg as the caller passed it.
            return 0;
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetFeatureInfo
        //
        // Gets OS feature info and writes it to a file.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - error message - check strErrorMsg
        //   3 - exception was thrown when performing the task - check error details in strErrorMsg
        //
        public int OSGetFeatureInfo(string strOutputFile, ref string strErrorMsg)
        {
            // The output path goes through the class's string helper. An empty result returns 1
            // before any file is opened.
            string strOutputFile_1 = Helper_FixInstallShieldString(strOutputFile);
            TextWriter tw = null;

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            if (string.IsNullOrEmpty(strOutputFile_1))
            {
                strErrorMsg = "The output file is not specified.";
                return 1; // error
            }

            try
            {
                // This creates or overwrites the file. Any exception returns 2 and nothing is
                // written.
                tw = new StreamWriter(strOutputFile_1);
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + ex.ToString();
                return 2;
            }

            // The header goes into the writer's buffer before the query, so it appears in the file
            // even if the query fails, because the catch closes the writer.
            tw.WriteLine("OS feature info.");
            tw.WriteLine("------------------------------------------\r\n");

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);

                // retrieve installed server features
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_ServerFeature");
                // Lists Win32_ServerFeature objects. If the class cannot be enumerated on this
                // system, the exception path returns 3 after closing a file that holds only the
                // headers.
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                // The section title is written before the result is checked, so an empty result
                // still produces the title followed by "No objects found."
                tw.WriteLine("Win32_ServerFeature (installed features)");
                tw.WriteLine("----------------------------------------");
                // A null collection and an empty one produce the same "No objects found." line,
                // and both still count as success.
                if (objcoll == null)
                {
                    tw.WriteLine("No objects found.");
                }
                else if (objcoll.Count == 0)
                {
                    tw.WriteLine("No objects found.");
                }
                else
                {
                    tw.WriteLine("Objects (count: " + objcoll.Count + "):");
                    // Each feature object is dumped in full with its path and properties, in the
                    // same layout as the OS report. No property is masked here.
                    foreach (ManagementObject mo in objcoll)
                    {
                        // list obj info
                        tw.WriteLine("Object path: '" + mo.Path.ToString() + "'");
                        PropertyDataCollection indexProps = mo.Properties;
                        tw.WriteLine("Properties (count: " + indexProps.Count + "):");
                        foreach (PropertyData pName in indexProps)
                        {
                            string strVal;
                            // Missing values are written as the word null.
                            if (pName.Value == null)
                            {
                                strVal = "null";
                            }
                            else
                            {
                                strVal = pName.Value.ToString();
                            }
                            // Array values appear by their type name, for example System.String[],
                            // because the raw value's ToString() is used.
                            tw.WriteLine("\tProperty: '" + pName.Name + "'. Value: '" + strVal + "' (type: '" + pName.Type.ToString() + "')");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The writer is closed before returning 3, so the partial report stays on disk.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                tw.Close();
                return 3;
            }
            // Closing flushes the buffered report, and only after that is the success message
            // written.
            tw.Close();
            strErrorMsg = "OS feature info successfully written to '" + strOutputFile_1 + "'.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSFindInstalledFeatures
        //
        // Gets OS features info and returns it to iS.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //
        public int OSFindInstalledFeatures(string strSearchStr1, string strSearchStr2, string strSearchStr3, ref string strFeatures, ref string strErrorMsg)
        {
            // Up to three optional search terms, each passed through the class's string helper.
            // Empty terms take no part in filtering.
            string strSearchStr1_1 = Helper_FixInstallShieldString(strSearchStr1);
            string strSearchStr2_1 = Helper_FixInstallShieldString(strSearchStr2);
            string strSearchStr3_1 = Helper_FixInstallShieldString(strSearchStr3);
            // Collects matches as "ID=Name|" entries. Every entry, including the last, ends with
            // "|".
            StringBuilder sb = new StringBuilder();

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // These flags are reset for every feature object, so no result carries over between
            // features.
            bool bAddFeat;
            bool bS1Found;
            bool bS2Found;
            bool bS3Found;

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_ServerFeature");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                // Each Win32_ServerFeature object is tested on its own. Objects with no Name value
                // are skipped.
                foreach (ManagementObject mo in objcoll)
                {
                    PropertyData pname = mo.Properties["Name"];
                    if ((pname != null) && (pname.Value != null))
                    {
                        string strName = pname.Value.ToString();

                        bAddFeat = false;
                        bS1Found = false;
                        bS2Found = false;
                        bS3Found = false;

                        // When all three terms are empty, every feature that has a name is
                        // accepted.
                        if (string.IsNullOrEmpty(strSearchStr1_1) && string.IsNullOrEmpty(strSearchStr2_1) &&
                            string.IsNullOrEmpty(strSearchStr3_1))
                        {
                            bAddFeat = true;
                        }
                        else
                        {
                            // An empty term counts as satisfied. Contains is ordinal and
                            // case-sensitive, so "web" does not match "Web Server".
                            if (string.IsNullOrEmpty(strSearchStr1_1) || strName.Contains(strSearchStr1_1) == true)
                            {
                                bS1Found = true;
                            }

                            if (string.IsNullOrEmpty(strSearchStr2_1) || strName.Contains(strSearchStr2_1) == true)
                            {
                                bS2Found = true;
                            }

                            if (string.IsNullOrEmpty(strSearchStr3_1) || strName.Contains(strSearchStr3_1) == true)
                            {
                                bS3Found = true;
                            }

                            // All three conditions must hold. With terms "Web", "" and "Tools",
                            // the name "Web Server Tools" is accepted but "Web Server" is not.
                            if (bS1Found == true && bS2Found == true && bS3Found == true)
                            {
                                bAddFeat = true;                
                            }
                        }

                        if (bAddFeat == true)
                        {
                            // The ID is read only after the name filter passes. A matching feature
                            // with no ID value adds no entry.
                            pname = mo.Properties["ID"];
                            if ((pname != null) && (pname.Value != null))
                            {
                                string strValue = pname.Value.ToString();
                                // A feature with ID 2 and name "Foo Bar" produces the entry "2=Foo
                                // Bar|".
                                sb.AppendFormat("{0}={1}|", strValue, strName);
                            }
                        }
                    }
                }

                // strFeatures is assigned only when at least one entry exists. Otherwise the
                // caller's value is left unchanged.
                if (sb.Length > 0)
                {
                    strFeatures = sb.ToString();
                }
            }
            catch (Exception ex)
            {
                // Any WMI failure returns 1. strFeatures has not been assigned yet at that point,
                // because assignment happens only after the loop.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1;
            }
            // Returns 0 whether or not anything matched, and does not write strErrorMsg on
            // success.
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetInstalledSubfeatures
        //
        // Gets OS features info and returns it to iS.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //
        public int OSGetInstalledSubfeatures(string strFeatureID, ref string strSubfeatures, ref string strErrorMsg)
        {
            // Collects child features as "ID=Name|" entries, each ending with "|".
            StringBuilder sb = new StringBuilder();
            // The parent ID is not checked for emptiness. A null value never equals a property's
            // text, so it matches nothing.
            string strFeatureID_1 = Helper_FixInstallShieldString(strFeatureID);

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_ServerFeature");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                foreach (ManagementObject mo in objcoll)
                {
                    // Children are found by their ParentID property. Objects without a ParentID
                    // value are skipped.
                    PropertyData pname = mo.Properties["ParentID"];
                    if ((pname != null) && (pname.Value != null))
                    {
                        // The match is an exact, case-sensitive string comparison, so "2" matches
                        // a ParentID of 2 but "02" does not.
                        if (strFeatureID_1 == pname.Value.ToString())
                        {
                            // A child is listed only if both its ID and its Name have values.
                            pname = mo.Properties["ID"];
                            if ((pname != null) && (pname.Value != null))
                            {
                                string strSFeatID = pname.Value.ToString();
                                pname = mo.Properties["Name"];
                                if ((pname != null) && (pname.Value != null))
                                {
                                    string strName = pname.Value.ToString();
                                    // A child with ID 5 and name "Foo" adds the entry "5=Foo|".
                                    sb.AppendFormat("{0}={1}|", strSFeatID, strName);
                                }
                            }
                        }
                    }
                }
                // No children still returns 0. The message is set and strSubfeatures keeps the
                // caller's value.
                if (sb.Length == 0)
                {
                    strErrorMsg = "Did not find any subfeatures.";
                }
                else
                {
                    strSubfeatures = sb.ToString();
                }
            }
            catch (Exception ex)
            {
                // A query or enumeration failure returns 1. strSubfeatures has not been assigned
                // yet at that point.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1;
            }
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSFeatureIsInstalled
        //
        // Checks if the feature with given ID is installed.
        //
        // Returns:
        //   0 - success; feature is not installed
        //   1 - feature is installed
        //   3 - exception was thrown - check error details in strErrorMsg
        //   -1 - error - check error details in strErrorMsg
        //
        public int OSFeatureIsInstalled(string strFeatureID, ref string strErrorMsg)
        {
            // Tracks whether any Win32_ServerFeature object had a matching Id.
            bool bFoundFeature = false;
            string strFeatureID_1 = Helper_FixInstallShieldString(strFeatureID);

            // An empty ID returns -1, which callers must tell apart from 0, "not installed".
            if (string.IsNullOrEmpty(strFeatureID_1))
            {
                strErrorMsg = "Feature ID is not specified.";
                return -1;
            }

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_ServerFeature");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                foreach (ManagementObject mo in objcoll)
                {
                    // Reads the Id property of each installed feature object. Objects without a
                    // value are ignored.
                    PropertyData pname = mo.Properties["Id"];
                    if ((pname != null) && (pname.Value != null))
                    {
                        // The comparison is an exact string match on the value's text. The loop
                        // has no break, so every object is scanned even after a match.
                        if (pname.Value.ToString() == strFeatureID_1)
                        {
                            bFoundFeature = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions return 3. This leaves 0 and 1 free to mean "not installed" and
                // "installed".
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            // The meaning is inverted compared with the other methods here: 1 reports that the
            // feature is installed, and 0 that it is not.
            if (bFoundFeature)
            {
                strErrorMsg = "The feature is installed.";
                return 1;   // feature is installed
            }
            else
            {
                strErrorMsg = "The feature is not installed.";
                return 0;   // feature is not installed
            }
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetFeatureInstallState
        //
        // Gets the specified feature's install state.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - exception was thrown - check error details in strErrorMsg
        //   3 - exception was thrown while reading the install state - check error details in strErrorMsg
        //
        public int OSGetFeatureInstallState(string strFeatureName, ref int iInstallState, ref string strErrorMsg)
        {
            // Set when a Win32_OptionalFeature object has a name matching the request.
            bool bFoundFeature = false;
            // Starts at 4, the value this method uses for "unknown", so any path that finds no
            // usable state reports 4.
            int iStateVal = 4;
            string strFeatureName_1 = Helper_FixInstallShieldString(strFeatureName);

            if (string.IsNullOrEmpty(strFeatureName_1))
            {
                strErrorMsg = "Feature name is not specified.";
                return 1;
            }

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);
                // Install state is read from Win32_OptionalFeature, a different class from the
                // server-feature methods above.
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_OptionalFeature");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                foreach (ManagementObject mo in objcoll)
                {
                    string strName = "";
                    // Any exception while reading the name, including a null value, leaves the
                    // name empty, so that object is skipped instead of aborting the scan.
                    try
                    {
                        strName = mo.Properties["Name"].Value.ToString();
                    }
                    catch
                    {
                        strName = "";
                    }
                    // The name match ignores case, and empty names never match, even if the
                    // request were empty.
                    if ((string.IsNullOrEmpty(strName) == false) && (string.Compare(strName, strFeatureName_1, true) == 0))
                    {
                        bFoundFeature = true;
                        try
                        {
                            // A missing InstallState property or a null value leaves the state at
                            // 4 without writing a message, so strErrorMsg keeps the caller's value
                            // in that case.
                            PropertyData pr = mo.Properties["InstallState"];
                            if (pr == null)
                            {
                                iStateVal = 4;
                            }
                            else if (pr.Value == null)
                            {
                                iStateVal = 4;
                            }
                            else if (pr.Value.ToString() == "1")
                            {
                                // States are matched on the value's text, so an integer value of 2
                                // becomes "2" and maps to state 2, disabled. States 1 to 4 are
                                // recognized.
                                iStateVal = 1;
                                strErrorMsg = "InstallState=" + iStateVal + " (enabled)";
                            }
                            else if (pr.Value.ToString() == "2")
                            {
                                iStateVal = 2;
                                strErrorMsg = "InstallState=" + iStateVal + " (disabled)";
                            }
                            else if (pr.Value.ToString() == "3")
                            {
                                iStateVal = 3;
                                strErrorMsg = "InstallState=" + iStateVal + " (absent)";
                            }
                            else if (pr.Value.ToString() == "4")
                            {
                                iStateVal = 4;
                                strErrorMsg = "InstallState=" + iStateVal + " (unknown)";
                            }
                            else
                            {
                                // Any other value is reported as 4, unknown, with the same message
                                // as a real 4.
                                iStateVal = 4;
                                strErrorMsg = "InstallState=" + iStateVal + " (unknown)";
                            }
                            // Stops at the first matching feature. Later objects with the same
                            // name are not read.
                            break;
                        }
                        catch (Exception ex)
                        {
                            // A failure while reading the state returns 3 and leaves iInstallState
                            // unchanged.
                            strErrorMsg = "Exception occurred when trying to read install status: " + ex.ToString();
                            return 3;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Query or enumeration failures return 2, and iInstallState is not assigned.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // A feature that is not found still returns 0. The caller sees state 4 together with
            // the not-found message.
            if (!bFoundFeature)
            {
                strErrorMsg = "Feature '" + strFeatureName_1 + "' info was not found.";
                iStateVal = 4;    // unknown
            }
            // iInstallState is assigned only here, so every error return leaves the caller's value
            // in place.
            iInstallState = iStateVal;
            return 0;
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetSoftwareFeatureInfo
        //
        // Gets OS software feature info and writes it to a file.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - error message - check strErrorMsg
        //   3 - exception was thrown when performing the task - check error details in strErrorMsg
        //
        public int OSGetSoftwareFeatureInfo(string strOutputFile, ref string strErrorMsg)
        {
            // The output path goes through the class's string helper. An empty result returns 1
            // before any file is opened.
            string strOutputFile_1 = Helper_FixInstallShieldString(strOutputFile);
            TextWriter tw = null;

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            if (string.IsNullOrEmpty(strOutputFile_1))
            {
                strErrorMsg = "The output file is not specified.";
                return 1; // error
            }

            try
            {
                // This creates or overwrites the file. Any exception returns 2 and nothing is
                // written.
                tw = new StreamWriter(strOutputFile_1);
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + ex.ToString();
                return 2;
            }

            tw.WriteLine("OS software feature info.");
            tw.WriteLine("------------------------------------------\r\n");
            // The flush writes the header to the file before the query starts, so it is on disk
            // while the query runs.
            tw.Flush();

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);

                // retrieve software features
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_SoftwareFeature");
                // Lists every Win32_SoftwareFeature object. Unlike the other reports, no section
                // title is written above the results.
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                // A null or empty result writes "No objects found." and still returns 0.
                if (objcoll == null)
                {
                    tw.WriteLine("No objects found.");
                }
                else if (objcoll.Count == 0)
                {
                    tw.WriteLine("No objects found.");
                }
                else
                {
                    tw.WriteLine("Objects (count: " + objcoll.Count + "):");
                    // The count line is flushed before the per-object loop, which can be long.
                    tw.Flush();
                    // Each object is dumped with its path and every property, null values written
                    // as null.
                    foreach (ManagementObject mo in objcoll)
                    {
                        // list obj info
                        tw.WriteLine("Object path: '" + mo.Path.ToString() + "'");
                        PropertyDataCollection indexProps = mo.Properties;
                        tw.WriteLine("Properties (count: " + indexProps.Count + "):");
                        foreach (PropertyData pName in indexProps)
                        {
                            string strVal;
                            if (pName.Value == null)
                            {
                                strVal = "null";
                            }
                            else
                            {
                                strVal = pName.Value.ToString();
                            }
                            // Array-valued properties print as their type name, for example
                            // System.String[].
                            tw.WriteLine("\tProperty: '" + pName.Name + "'. Value: '" + strVal + "' (type: '" + pName.Type.ToString() + "')");
                        }
                    }
                    // Flushes after the last object. The final Close also flushes.
                    tw.Flush();
                }
            }
            catch (Exception ex)
            {
                // The writer is closed before returning 3, keeping the text already written.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                tw.Close();
                return 3;
            }
            // Closing completes the file, and only after that is the success message written.
            tw.Close();
            strErrorMsg = "OS software feature info successfully written to '" + strOutputFile_1 + "'.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSGetWinInstallerProductInfo
        //
        // Gets OS Windows Installer product info and writes it to a file.
        //
        // Returns:
        //   0 - success
        //   1 - error - check error details in strErrorMsg
        //   2 - error message - check strErrorMsg
        //   3 - exception was thrown when performing the task - check error details in strErrorMsg
        //
        public int OSGetWinInstallerProductInfo(string strOutputFile, ref string strErrorMsg)
        {
            // The output path goes through the class's string helper. An empty result returns 1
            // before any file is opened.
            string strOutputFile_1 = Helper_FixInstallShieldString(strOutputFile);
            TextWriter tw = null;

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            if (string.IsNullOrEmpty(strOutputFile_1))
            {
                strErrorMsg = "The output file is not specified.";
                return 1; // error
            }

            try
            {
                // This creates or overwrites the file. Any exception returns 2 and nothing is
                // written.
                tw = new StreamWriter(strOutputFile_1);
            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred while opening output file for writing: " + ex.ToString();
                return 2;
            }

            tw.WriteLine("Windows Installer product info.");
            tw.WriteLine("------------------------------------------\r\n");
            // The header is flushed before the query runs, so the file shows progress even while
            // enumeration is still under way.
            tw.Flush();

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            // ref: http://msdn.microsoft.com/en-us/library/aa394516%28v=vs.85%29.aspx 
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\cimv2", co);

                // retrieve installed products
                ObjectQuery q = new ObjectQuery("SELECT * FROM Win32_Product");
                // Win32_Product lists products registered with Windows Installer. Enumerating it
                // can take a long time, which the flushes around it take into account.
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();

                // A null or empty result writes "No objects found." and still returns 0.
                if (objcoll == null)
                {
                    tw.WriteLine("No objects found.");
                }
                else if (objcoll.Count == 0)
                {
                    tw.WriteLine("No objects found.");
                }
                else
                {
                    tw.WriteLine("Objects (count: " + objcoll.Count + "):");
                    // The count is flushed to the file before the slow per-object loop starts.
                    tw.Flush();
                    // Each product is dumped with its object path and every property in the shared
                    // report layout.
                    foreach (ManagementObject mo in objcoll)
                    {
                        // list obj info
                        tw.WriteLine("Object path: '" + mo.Path.ToString() + "'");
                        PropertyDataCollection indexProps = mo.Properties;
                        tw.WriteLine("Properties (count: " + indexProps.Count + "):");
                        foreach (PropertyData pName in indexProps)
                        {
                            string strVal;
                            if (pName.Value == null)
                            {
                                // Missing values are written as the word null.
                                strVal = "null";
                            }
                            else
                            {
                                strVal = pName.Value.ToString();
                            }
                            // Array values print as their type name rather than their elements.
                            tw.WriteLine("\tProperty: '" + pName.Name + "'. Value: '" + strVal + "' (type: '" + pName.Type.ToString() + "')");
                        }
                    }
                    tw.Flush();
                }
            }
            catch (Exception ex)
            {
                // Closes the writer so the partial product list stays on disk, then returns 3.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                tw.Close();
                return 3;
            }
            // Closing flushes the rest of the report before the success message is set.
            tw.Close();
            strErrorMsg = "Windows Installer product info successfully written to '" + strOutputFile_1 + "'.";
            return 0;   // success
        }

        /////////////////////////////////////////////////////////////////////////////////
        //
        // OSAccountGroupIsRestricted
        //
        // Checks if the specified group is in the restricted list.
        //
        // Returns:
        //   0 - success; group is not in the list
        //   1 - group is in the list
        //   -1 - error - check error details in strErrorMsg
        //
        public int OSAccountGroupIsRestricted(string strGroup, ref string strMembers, ref string strErrorMsg)
        {
            // The group name goes through the class's string helper. An empty result returns -1
            // before WMI is queried.
            string strGroup_1 = Helper_FixInstallShieldString(strGroup);
            if (string.IsNullOrEmpty(strGroup_1))
            {
                strErrorMsg = "The group name is not specified.";
                return -1;
            }

            // Used for accessing local resources.
            ConnectionOptions co = new ConnectionOptions();
            co.Timeout = new TimeSpan(0, 0, 60);

            // ref: http://msdn.microsoft.com/en-us/library/system.management.managementscope.aspx
            try
            {
                // Reads Resultant Set of Policy data for the computer, which lives in its own
                // namespace rather than root\cimv2.
                ManagementScope scope = new ManagementScope(@"\\localhost\root\RSOP\Computer", co);
                // Each RSOP_RestrictedGroup object describes one group named in the applied
                // restricted-groups policy.
                ObjectQuery q = new ObjectQuery("SELECT * FROM RSOP_RestrictedGroup");
                ManagementObjectSearcher ms = new ManagementObjectSearcher(scope, q);
                ManagementObjectCollection objcoll = ms.Get();
                // No restricted groups at all means the requested group is reported as not
                // restricted, with a return of 0.
                if (objcoll.Count == 0)
                {
                    strErrorMsg = "The group '" + strGroup_1 + "' is not restricted.";
                    return 0;
                }
                // The loop returns as soon as a group matches, so later entries are not read.
                foreach (ManagementObject mo in objcoll)
                {
                    // Entries without a GroupName value are skipped.
                    PropertyData pname = mo.Properties["GroupName"];
                    if ((pname != null) && (pname.Value != null))
                    {
                        string strName = pname.Value.ToString();
                        // The name comparison is exact and case-sensitive, so "Administrators"
                        // does not match "administrators".
                        if (strName == strGroup_1)
                        {
                            // The message is set before the members are read, so it is already in
                            // place when 1 is returned.
                            strErrorMsg = "The group '" + strGroup_1 + "' is restricted.";

                            string strMembersList = "";
                            pname = mo.Properties["Members"];
                            if ((pname != null) && (pname.Value != null))
                            {
                                // String arrays are detected by their type-name text, the same way
                                // as in the processor methods.
                                if (string.Compare(pname.Value.ToString(), "System.String[]", true) == 0)
                                {
                                    string[] strArr = (string[])pname.Value;
                                    for (int i = 0; i < strArr.Length; i++)
                                    {
                                        // Members are joined with a trailing "|". For example,
                                        // ["A", "B"] gives "A|B|".
                                        strMembersList = strMembersList + strArr[i] + "|";
                                    }
                                }
                                else
                                {
                                    // A non-array value is copied as its plain text.
                                    strMembersList = pname.Value.ToString();
                                }
                            }
                            // strMembers is assigned only when at least one member was found. A
                            // restricted group with no members leaves the caller's value in place.
                            if (strMembersList.Length > 0)
                            {
                                strMembers = strMembersList;
                            }
                            return 1;   // group is restricted
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A query failure returns -1, the same code as an empty group name. strErrorMsg
                // holds the exception text.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return -1;
            }
            // Reached when no GroupName matched. The group counts as not restricted and the method
            // returns 0.
            strErrorMsg = "The group '" + strGroup_1 + "' is not restricted.";
            return 0;   // group is not in the list
        }
    }
}

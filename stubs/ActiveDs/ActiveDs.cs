// Stand-in for the ADSI interop assembly "ActiveDs" (Active DS type library) and its LDAP provider,
// which exist only on Windows. Only the members the tree calls (055 LdapAdminClient) are here.
// LDAPNamespaceClass.OpenDSObject binds to the entry through System.DirectoryServices (under Mono
// an LDAP client of its own); the returned object answers IADs and IADsPropertyList from the
// entry's attribute values. GetPropertyItem hands out a value only in the ADSI types that fit the
// value the directory returned (text for the string types, int, bool, long, byte[], DateTime) and
// otherwise fails with the ADSI "cannot convert" COM error, as ADSI does for a mismatched type.
using System;
using System.Collections;
using System.DirectoryServices;
using System.Runtime.InteropServices;

namespace ActiveDs
{
    public enum ADSTYPEENUM
    {
        ADSTYPE_DN_STRING = 1,
        ADSTYPE_CASE_EXACT_STRING = 2,
        ADSTYPE_CASE_IGNORE_STRING = 3,
        ADSTYPE_BOOLEAN = 6,
        ADSTYPE_INTEGER = 7,
        ADSTYPE_OCTET_STRING = 8,
        ADSTYPE_UTC_TIME = 9,
        ADSTYPE_LARGE_INTEGER = 10,
        ADSTYPE_TIMESTAMP = 17
    }

    public enum ADS_AUTHENTICATION_ENUM
    {
        ADS_USE_SSL = 2
    }

    public interface IADsOpenDSObject
    {
        object OpenDSObject(string lpszDNName, string lpszUserName, string lpszPassword, int lnReserved);
    }

    public interface IADs
    {
        string ADsPath { get; }
        void GetInfoEx(object vProperties, int lnReserved);
    }

    public interface IADsPropertyList
    {
        object GetPropertyItem(string bstrName, int lnADsType);
    }

    public interface IADsPropertyEntry
    {
        object Values { get; }
    }

    public interface IADsPropertyValue
    {
        string DNString { get; }
        string CaseExactString { get; }
        string CaseIgnoreString { get; }
        int Boolean { get; }
        int Integer { get; }
        object OctetString { get; }
        object LargeInteger { get; }
        DateTime UTCTime { get; }
    }

    /// <summary>The LDAP: namespace object of the ADSI LDAP provider.</summary>
    public class LDAPNamespaceClass : IADsOpenDSObject
    {
        public object OpenDSObject(string lpszDNName, string lpszUserName, string lpszPassword, int lnReserved)
        {
            // The ADS_AUTHENTICATION_ENUM flags have the values of AuthenticationTypes.
            DirectoryEntry entry = new DirectoryEntry(lpszDNName, lpszUserName, lpszPassword, (AuthenticationTypes)lnReserved);
            try
            {
                // Binds now, as OpenDSObject does; a failed bind surfaces here.
                string name = entry.Name;
            }
            catch (COMException)
            {
                entry.Dispose();
                throw;
            }
            catch (Exception ex)
            {
                entry.Dispose();
                throw new COMException(ex.Message, ADsObject.E_FAIL);
            }
            return new ADsObject(entry);
        }
    }

    internal class ADsObject : IADs, IADsPropertyList
    {
        internal const int E_FAIL = unchecked((int)0x80004005);
        internal const int E_ADS_CANT_CONVERT_DATATYPE = unchecked((int)0x8000500C);
        internal const int E_ADS_PROPERTY_NOT_FOUND = unchecked((int)0x8000500D);

        private readonly DirectoryEntry entry;

        internal ADsObject(DirectoryEntry entry)
        {
            this.entry = entry;
        }

        public string ADsPath
        {
            get { return entry.Path; }
        }

        public void GetInfoEx(object vProperties, int lnReserved)
        {
            ArrayList names = new ArrayList();
            foreach (object name in (IEnumerable)vProperties)
            {
                names.Add(Convert.ToString(name));
            }
            entry.RefreshCache((string[])names.ToArray(typeof(string)));
        }

        public object GetPropertyItem(string bstrName, int lnADsType)
        {
            PropertyValueCollection values = entry.Properties[bstrName];
            if (values == null || values.Count == 0)
            {
                throw new COMException("The directory property cannot be found in the cache.", E_ADS_PROPERTY_NOT_FOUND);
            }
            ADSTYPEENUM type = (ADSTYPEENUM)lnADsType;
            object[] items = new object[values.Count];
            for (int i = 0; i < items.Length; i++)
            {
                object value = values[i];
                if (!PropertyValue.Fits(type, value))
                {
                    throw new COMException("The directory datatype cannot be converted to/from a native DS datatype.", E_ADS_CANT_CONVERT_DATATYPE);
                }
                items[i] = new PropertyValue(type, value);
            }
            return new PropertyEntry(items);
        }
    }

    internal class PropertyEntry : IADsPropertyEntry
    {
        private readonly object[] values;

        internal PropertyEntry(object[] values)
        {
            this.values = values;
        }

        public object Values
        {
            get { return values; }
        }
    }

    internal class PropertyValue : IADsPropertyValue
    {
        private readonly ADSTYPEENUM type;
        private readonly object value;

        internal PropertyValue(ADSTYPEENUM type, object value)
        {
            this.type = type;
            this.value = value;
        }

        internal static bool Fits(ADSTYPEENUM type, object value)
        {
            switch (type)
            {
                case ADSTYPEENUM.ADSTYPE_DN_STRING:
                case ADSTYPEENUM.ADSTYPE_CASE_EXACT_STRING:
                case ADSTYPEENUM.ADSTYPE_CASE_IGNORE_STRING:
                    return value is string;
                case ADSTYPEENUM.ADSTYPE_BOOLEAN:
                    return value is bool;
                case ADSTYPEENUM.ADSTYPE_INTEGER:
                    return value is int;
                case ADSTYPEENUM.ADSTYPE_LARGE_INTEGER:
                    return value is long;
                case ADSTYPEENUM.ADSTYPE_OCTET_STRING:
                    return value is byte[];
                case ADSTYPEENUM.ADSTYPE_UTC_TIME:
                case ADSTYPEENUM.ADSTYPE_TIMESTAMP:
                    return value is DateTime;
            }
            return false;
        }

        private object As(ADSTYPEENUM wanted)
        {
            if (type != wanted)
            {
                throw new COMException("The directory datatype cannot be converted to/from a native DS datatype.", ADsObject.E_ADS_CANT_CONVERT_DATATYPE);
            }
            return value;
        }

        public string DNString { get { return (string)As(ADSTYPEENUM.ADSTYPE_DN_STRING); } }
        public string CaseExactString { get { return (string)As(ADSTYPEENUM.ADSTYPE_CASE_EXACT_STRING); } }
        public string CaseIgnoreString { get { return (string)As(ADSTYPEENUM.ADSTYPE_CASE_IGNORE_STRING); } }
        public int Boolean { get { return (bool)As(ADSTYPEENUM.ADSTYPE_BOOLEAN) ? -1 : 0; } }
        public int Integer { get { return (int)As(ADSTYPEENUM.ADSTYPE_INTEGER); } }
        public object OctetString { get { return As(ADSTYPEENUM.ADSTYPE_OCTET_STRING); } }
        public object LargeInteger { get { return As(ADSTYPEENUM.ADSTYPE_LARGE_INTEGER); } }
        public DateTime UTCTime { get { return (DateTime)(type == ADSTYPEENUM.ADSTYPE_TIMESTAMP ? As(ADSTYPEENUM.ADSTYPE_TIMESTAMP) : As(ADSTYPEENUM.ADSTYPE_UTC_TIME)); } }
    }
}

using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace ValvoVex.DMZ.Core
{
    public class CipherSuiteInfo
    {
        public string EnabledStatus;
        public string SuiteName;

        public CipherSuiteInfo(string senabled, string sname)
        {
            EnabledStatus = senabled;
            SuiteName = sname;
        }

        // This function will parse a string(value retrieved from registry) containing the cipher suites
        // and their enabled status, into a list of CipherSuiteInfo objects.
        // Expected string format: "Enabled_Status_1|Cipher_Name_1,Enabled_Status_2|Cipher_Name_2,..."
        // Ex: "1|AES256-SHA256,1|CAMELLIA256-SHA256,0|AES128-SHA,1|CAMELLIA256-SHA,1|DES-CBC3-SHA,
        //      1|SEED-SHA,1|DES-CBC3-MD5,1|RC2-CBC-MD5,1|EXP1024-DES-CBC-SHA,1|DES-CBC-MD5"
        public static List<CipherSuiteInfo> ParseRegistryCipherSuites(String CiphersFromRegistry)
        {
            List<CipherSuiteInfo> CipherDetails = new List<CipherSuiteInfo>();

            // A null argument throws. An empty string yields one empty entry, which is skipped, so
            // the result is an empty list.
            String[] csiArray = CiphersFromRegistry.Split(new char[] { ',' });
            foreach (String csi in csiArray)
            {
                String[] csparts = csi.Split(new char[] { '|' });  // expect 2
                // Entries without exactly one '|' are dropped silently; for example, "1|A,bad,0|B"
                // gives two entries.
                if (csparts.Length == 2)
                {
                    // Parts are not trimmed or parsed. A space after a comma stays in
                    // EnabledStatus, and the status remains a string such as "1".
                    CipherDetails.Add(new CipherSuiteInfo(csparts[0], csparts[1]));
                }
            }

            return CipherDetails;
        }
    }
}

/*
 * Derives a readable name for a certificate's subject or issuer and records certificate store
 * changes in an audit table. ExtractSubjectNameFromCert and ExtractIssuerNameFromCert pass the
 * distinguished name and the matching alternative-name extension, as text, to ExtractNameFromCert.
 * That method tries CN, OU, O and E, then the RFC822 name from the extension, then the first field
 * of the name, and all of this parsing goes through ExtractFieldFromSubject. Audit stands apart
 * and needs an open primary database connection.
 */
using System;
using System.Management;
using System.ServiceProcess;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace ValvoVex.DMZ.Core
{
    public static class CertUtility
    {
        /// <summary>
        /// Scans name=value pairs separated by ',', ';' or '+' and returns the value of the first
        /// pair whose name matches field case-insensitively, or the first value when field is null
        /// or empty; no match gives an empty string. For field "O" and subject CN=Web Server,
        /// O="Shop, Ltd", the first pair yields Web Server and does not match, the second is quoted
        /// so its comma is skipped, and Shop, Ltd is returned without quotes.
        /// </summary>
        public static string ExtractFieldFromSubject(string subject,string field)
		{
			string value=String.Empty;
            string sfield = String.Empty, sval = String.Empty;
            string delim = ",;+";

			for(string s=subject;s!=String.Empty;)
			{
                var i = s.IndexOf('=');
				if(i<0)
				{
					break;
				}
                if(i==0)
				{
					sfield=String.Empty;
				}
				else
				{
					sfield=s.Substring(0,i).Trim();
					// The field name is whatever follows the last delimiter before '=', so
					// leftover text from the previous pair is dropped.
					var j = sfield.LastIndexOfAny(delim.ToCharArray());
					if(j>=0)
					{
						if(j==sfield.Length-1)
						{
							sfield=String.Empty;
						}
						else
						{
							sfield=sfield.Substring(j+1).Trim();
						}
					}
				}
				if(i==s.Length-1)
				{
					s=String.Empty;
				}
				else
				{
					s=s.Substring(i+1).Trim();
				}
				
				var q = s.StartsWith("\"");
				var k = q;
				bool brk = false;
				var sc = s.ToCharArray();
				// A backslash skips the next character and a quote ends the quoted part; after
				// that the first delimiter ends the value and the rest of s is kept for the next
				// pair.
				for(int l=q?1:0;l<s.Length;l++)
				{
					var c = sc[l];
					if(c=='\\')
					{
						l++;
					}
					else if(c=='"')
					{
						k=false;
					}
					else if(!k&&delim.IndexOf(c)>=0)
					{
						sval=s.Substring(0,l).Trim();
						if(l==s.Length-1)
						{
							s=String.Empty;
						}
						else
						{
							s=s.Substring(l+1);
						}
						brk=true;
						break;
					}
				}
				if(!brk)
				{
					sval=s.Trim();
					s=String.Empty;
				}
				// Removes the opening quote and the value's last character, which is the closing
				// quote when the quoted text ran to the end of the value.
				if(q&&sval.Length>1)
				{
					sval=sval.Substring(1,sval.Length-2);
				}
				if(String.IsNullOrEmpty(field)||field.ToLower()==sfield.ToLower())
				{
					value=sval;
					break;
				}
			}
			return value;
		}

        private static string ExtractNameFromSubject(string subject)
        {
            var name = ExtractFieldFromSubject(subject, "CN");
            if (!String.IsNullOrEmpty(name))
            {
                return name;
            }
            name = ExtractFieldFromSubject(subject, "OU");
            if (!String.IsNullOrEmpty(name))
            {
                return name;
            }
            name = ExtractFieldFromSubject(subject, "O");
            if (!String.IsNullOrEmpty(name))
            {
                return name;
            }
            name = ExtractFieldFromSubject(subject, "E");
            return name;
        }

        /// <summary>
        /// Returns the first extension with the given OID, rendered on one line by
        /// AsnEncodedData.Format, or an empty string when the certificate has none.
        /// </summary>
        private static string ExtractExtensionAsnFromCert(X509Certificate2 cert, string extOid)
        {
            var exten = cert.Extensions.GetEnumerator();
            while (exten.MoveNext())
            {
                var c = exten.Current;
                if(c.Oid.Value==extOid)
                {
                    var so = new AsnEncodedData(c.Oid, c.RawData);
                    return so.Format(false);
                }
            }
            return string.Empty;
        }

        private static string ExtractNameFromCert(string subject,string altSubject)
        {
            var name = ExtractNameFromSubject(subject);
            if (!String.IsNullOrEmpty(name))
            {
                return name;
            }
            // The formatted alternative name is parsed with the same name=value rules, so this
            // lookup depends on Format labelling e-mail entries as RFC822 Name.
            name = ExtractFieldFromSubject(altSubject, "RFC822 Name");
            if (!String.IsNullOrEmpty(name))
            {
                return name;
            }
            name = ExtractFieldFromSubject(subject, null);
            return name;
        }

        public static string ExtractIssuerNameFromCert(X509Certificate2 cert)
        {
            var subject = cert.IssuerName.Name;
            var altsub = ExtractExtensionAsnFromCert(cert, "2.5.29.18");
            return ExtractNameFromCert(subject,altsub);
        }

        public static string ExtractSubjectNameFromCert(X509Certificate2 cert)
        {
            var subject = cert.SubjectName.Name;
            var altsub = ExtractExtensionAsnFromCert(cert, "2.5.29.17");
            return ExtractNameFromCert(subject, altsub);
        }

        /// <summary>
        /// Returns silently when there is no open primary connection; every text value is escaped
        /// before it goes into the quoted INSERT, and the timestamp comes from the database.
        /// </summary>
        public static void Audit(string storename, string thumbprint, string certdata, string operation)
        {
            var dbConn = DbConn.PrimaryConn;
            if(dbConn==null||!dbConn.IsOpen)
            {
                return;
            }
            storename = dbConn.EscapeValue(storename);
            // An empty store name, checked after escaping, is recorded as RootCert.
            if (storename == String.Empty)
            {
                storename = "RootCert";
            }
            thumbprint = dbConn.EscapeValue(thumbprint);
            // Non-empty certificate data is encrypted through EncryptUtility and then escaped;
            // empty data is stored as an empty string.
            certdata = certdata.Length > 0 ? dbConn.EscapeValue(EncryptUtility.Encrypt(certdata,"EXPORT-KEY-PLACEHOLDER")) : string.Empty;
            operation = dbConn.EscapeValue(operation);
            var nodeid = SystemSettings.NodeID.ToString();

            string auditSql = String.Format(@"INSERT INTO wwwcertaudit (StoreName, Thumbprint, CertData, AuditOperation, Stamp, NodeID) VALUES ('{0}','{1}','{2}','{3}',CURRENT_TIMESTAMP,{4})",storename,thumbprint,certdata,operation,nodeid);
            // A failed insert is only logged as a warning; the caller is not told.
            if (!dbConn.DoExec(auditSql, null))
            {
                LogUtility.Log(LogLev.Warning, "ValvoVexTech.Utility:CertUtility:Audit could not write to the database, " +
                    "this could result in configuration sync issues: "+operation+" "+storename+" - "+thumbprint);
                return;
            }
        }

    }

}

/*
 * Holds the decoded contents of a license key (product number and a list of FeatureInfo entries)
 * and renders them as text. It also defines the bit widths of the key's fields and the characters
 * a key may use. ToString gives a compact one-line summary. ToStringFancy picks a feature-name
 * table by product number and groups features under an "Expiring" heading per date. Limits are
 * stored as codes and decoded through LimitEncoding before display.
 */
using System;

namespace ValvoVex.Licensing
{
 /// <summary>
 /// LicenseKeyInfo is the class to hold information about a license key
 /// For now it contains only a list of features contained in the key,
 /// but it could be greatly expanded to hold more info.
 /// </summary>

public class LicenseKeyInfo
{
    // Defines for bits per field in the license key
    public const int LICBITS_HASH = 16;
    public const int LICBITS_PRODNUM = 6;
    public const int LICBITS_YEAR = 6;
    public const int LICBITS_MONTH = 4;
    public const int LICBITS_DAY = 4;
    public const int LICBITS_EVALVSPROD = 1;
    public const int LICBITS_BITMASK = 4;

    public const int LICBITS_LIMIT_PREFIX = 1;
    /// <summary>
    /// A 5-bit field allows 32 distinct limit codes; LimitEncoding maps them to actual limits.
    /// </summary>
    public const int LICBITS_LIMIT = 5;	// 2**5 = 32
    public const int LICBITS_END_OF_GROUP = 2;

    /// <summary>
    /// The four end-of-group codes 0 to 3 are exactly the values that fit in LICBITS_END_OF_GROUP's
    /// 2 bits.
    /// </summary>
    public const int LIC_ENDGROUP_NEXTGROUP	= 0;
    public const int LIC_ENDGROUP_ANOTHER_EVALVSPROD = 1;
    public const int LIC_ENDGROUP_ANOTHER_DATE = 2;
    public const int LIC_ENDGROUP_ENDKEY = 3;


    public const int BITS_PER_ALPHA_GROUP = 23;




    // Keep the legal characters in one place
    public const string LEGAL_CHARS = "ABCDEFGHIJKLMNPQRSTUVWXYZ";
    /// <summary>
    /// Must equal LEGAL_CHARS.Length; the string has 25 letters because it omits O.
    /// </summary>
    public const int N_LEGAL_CHARS = 25;

    private int m_ProductNum;

    /// <summary>
    /// Expected to hold only FeatureInfo objects, since GetFeature casts each entry and any other
    /// type throws InvalidCastException.
    /// </summary>
    public System.Collections.ArrayList m_FeatureAry;

    public LicenseKeyInfo()
    {
	m_FeatureAry = new System.Collections.ArrayList();
    }

    public int FeatureCount()
    {
	// The list is a public field and can be set to null from outside, so a null list counts as
	// zero features.
	if (null == m_FeatureAry) { return 0; }
	return m_FeatureAry.Count;
    }

    public FeatureInfo GetFeature(int feat_idx)
    {
	// An index outside 0..FeatureCount()-1 throws ArgumentOutOfRangeException from ArrayList.
	return (FeatureInfo)(m_FeatureAry[feat_idx]);
    }

    public override string ToString()
    {
	string outstr = "Product "+m_ProductNum+"; ";
	for (int i=0; i < FeatureCount(); i++)
	{
	    FeatureInfo fi = GetFeature(i);
	    string onestr = fi.FeatDate+" "+(fi.FeatProduction ? "prod " : "eval ")+"feat "+fi.FeatNum+" limit "+LimitEncoding.EncodedToLimit(fi.FeatLimitCode)+", ";
	    outstr = outstr + onestr;
	}
	return outstr;
    }

    protected string ToStringOneFeatureCentral(FeatureInfo FInfo)
    {
	string outstr = "    ";
	int lim = LimitEncoding.EncodedToLimit(FInfo.FeatLimitCode);
	string limstr;
	/* Weird, but makes it line up. */
	if (-1 == lim) { limstr = "enabled";   }
	else if (Int32.MaxValue == lim) { limstr = "unlimited"; }
	else { limstr = lim.ToString();         }
	// Right-aligns the limit in 9 characters, so a limit of 5 becomes eight spaces followed by
	// "5".
	while (limstr.Length < 9)
	{
	    limstr = " "+limstr;
	}
	outstr = outstr + limstr + " ";

	int featnum = FInfo.FeatNum;
	string featstr = "Unknown";
	if (1 == featnum) {	featstr = "File Transfer";	}
	else if (2 == featnum) {featstr = "Failover";		}
	else if (3 == featnum) {featstr = "PGP Keys";		}
	else if (4 == featnum) {featstr = "AS1, AS2, and AS3";	}
	else if (5 == featnum) {featstr = "ValvoVex Central API";	}
	else if (6 == featnum) {featstr = "Hosts";		}
	else if (7 == featnum) {featstr = "Tasks";		}
	else if (8 == featnum) {featstr = "Backup Hosts";	}
	else if (9 == featnum) {featstr = "Account Management";	}
	else if (10 == featnum) {featstr = "Advanced Tasks";	}
	else if (11 == featnum) {featstr = "Custom Scripting";	}
	// Left-aligns the feature name in 24 characters so the production/evaluation column lines up.
	while (featstr.Length < 24)
	{
	    featstr = featstr+" ";
	}
	outstr = outstr + featstr + " ";
	outstr = outstr + (FInfo.FeatProduction ? "production " : "evaluation ");
	outstr = outstr + "\r\n";
	return outstr;
    }

    public string ToStringFancy()
    {
	string str = "";
	string disp_date = "";
	if (1 == m_ProductNum)
	{
	    str = "This ValvoVex Transfer license key has the following features:\r\n";
	    for (int i = 0; i < FeatureCount(); i++)
	    {
		FeatureInfo fi = GetFeature(i);
		string tstr = fi.FeatDate.ToString();
		// A heading is written only when the date text differs from the previous feature's.
		// Consecutive features with the same date therefore share one heading.
		if (tstr != disp_date)
		{
		    str = str+"  Expiring "+tstr+":\r\n";
		    disp_date = tstr;
		}
		str = str + "    ";
		int lim = LimitEncoding.EncodedToLimit(fi.FeatLimitCode);
		string limstr;
		/* Weird, but makes it line up. */
		if (-1 == lim) { limstr = "enabled";   }
		else { limstr = lim.ToString(); while (limstr.Length < 7) { limstr = " "+limstr; }  }
		str = str + limstr + " ";
		int num = fi.FeatNum;
		string strfeat = "Unknown";
		if (1 == num) {	strfeat = "Organizations";      }
		else if (2 == num) {  strfeat = "ValvoVex API";		}
		else if (3 == num) {  strfeat = "External Authentication";	}
		else if (4 == num) {  strfeat = "Secure Messaging";		}
		else if (5 == num) {  strfeat = "SSH/FTP";			}
		else if (8 == num) {  strfeat = "Content Scanning";}
		else if (6 == num) {  strfeat = "Resilient Web nodes";		}
		else if (7 == num) {  strfeat = "Languages";		}
		else if (9 == num) {  strfeat = "Files and Folders";		}
		else if (14 == num) { strfeat = "Secure Folder Sharing";		}
		else if (10 == num) { strfeat = "User Bands";      }
		while (strfeat.Length < 24)
		{
		    strfeat = strfeat + " ";
		}
		str = str + strfeat + " ";
		str = str + (fi.FeatProduction ? "production " : "evaluation ");
		str = str + "\r\n";
	    }
	}
	else if (2 == m_ProductNum)
	{
	    str = "This ValvoVex Central license key has the following features:\r\n";
	    for (int i = 0; i < FeatureCount(); i++)
	    {
		FeatureInfo fi = GetFeature(i);
		string tstr = fi.FeatDate.ToString();
		if (tstr != disp_date)
		{
		    str = str+"  Expiring "+tstr+":\r\n";
		    disp_date = tstr;
		}
		str = str + ToStringOneFeatureCentral(fi);
		// Feature 1 also lists features 6 through 11 under the same date and production flag.
		// Because the limit code set for feature 7 is never reset, features 8 to 11 also show
		// "unlimited".
		if (1 == fi.FeatNum)
		{
		    fi.FeatNum = 6;
		    fi.FeatLimitCode = LimitEncoding.LimitToEncoded(Int32.MaxValue);
		    str = str + ToStringOneFeatureCentral(fi);
		    fi.FeatNum = 7;
		    fi.FeatLimitCode = LimitEncoding.LimitToEncoded(Int32.MaxValue);
		    str = str + ToStringOneFeatureCentral(fi);
		    fi.FeatNum = 8;
		    str = str + ToStringOneFeatureCentral(fi);
		    fi.FeatNum = 9;
		    str = str + ToStringOneFeatureCentral(fi);
		    fi.FeatNum = 10;
		    str = str + ToStringOneFeatureCentral(fi);
		    fi.FeatNum = 11;
		    str = str + ToStringOneFeatureCentral(fi);
		}
	    }
	}
	else if (3 == m_ProductNum)
	{
	    // Product 3 uses the same heading and name table as product 2, but without the extra rows
	    // for feature 1.
	    str = "This ValvoVex Central license key has the following features:\r\n";
	    for (int i = 0; i < FeatureCount(); i++)
	    {
		FeatureInfo fi = GetFeature(i);
		string tstr = fi.FeatDate.ToString();
		if (tstr != disp_date)
		{
		    str = str+"  Expiring "+tstr+":\r\n";
		    disp_date = tstr;
		}
		str = str + ToStringOneFeatureCentral(fi);
	    }
	}
	else
	{
	    // No features are listed for an unrecognised product number.
	    str = "This key is for an unknown product.";
	}
	return str;

    }

    public int ProductNum
    {
	get { return m_ProductNum;}
	set { m_ProductNum=value;}
    }	

}
}

using System;

namespace ValvoVex.Licensing
{
    /// <summary>
    /// One feature of a license key: its number, expiry date, evaluation or production flag and
    /// its 5-bit limit code (see LimitEncoding).
    /// </summary>
    public class FeatureInfo
    {
	private int m_FeatNum;
	private int m_FeatLimitCode;
	private DateTime m_FeatDate;
	private bool m_FeatProduction;

	public int FeatNum
	{
	    get { return m_FeatNum; }
	    set { m_FeatNum = value; }
	}

	public int FeatLimitCode
	{
	    get { return m_FeatLimitCode; }
	    set { m_FeatLimitCode = value; }
	}

	public DateTime FeatDate
	{
	    get { return m_FeatDate; }
	    set { m_FeatDate = value; }
	}

	public bool FeatProduction
	{
	    get { return m_FeatProduction; }
	    set { m_FeatProduction = value; }
	}
    }
}

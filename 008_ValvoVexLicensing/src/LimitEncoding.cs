using System;

namespace ValvoVex.Licensing
{
    /// <summary>
    /// Maps the 5-bit limit code of a license key feature (LicenseKeyInfo.LICBITS_LIMIT) to the
    /// limit it stands for and back. -1 means the feature is enabled with no count; Int32.MaxValue
    /// means unlimited.
    /// </summary>
    public static class LimitEncoding
    {
	private static readonly int[] Limits = {
	    -1, 1, 2, 3, 4, 5, 10, 15, 20, 25, 30, 40, 50, 75, 100, 150,
	    200, 250, 300, 400, 500, 750, 1000, 1500, 2000, 2500, 5000, 7500, 10000, 25000, 50000, Int32.MaxValue };

	/// <summary>
	/// The limit for a code in 0..31; other codes throw ArgumentOutOfRangeException.
	/// </summary>
	public static int EncodedToLimit(int code)
	{
	    if (code < 0 || code >= Limits.Length) { throw new ArgumentOutOfRangeException("code"); }
	    return Limits[code];
	}

	/// <summary>
	/// The code of a limit; a limit with no code of its own throws ArgumentOutOfRangeException.
	/// </summary>
	public static int LimitToEncoded(int limit)
	{
	    int code = Array.IndexOf(Limits, limit);
	    if (code < 0) { throw new ArgumentOutOfRangeException("limit"); }
	    return code;
	}
    }
}

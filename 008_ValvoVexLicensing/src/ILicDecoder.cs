using ValvoVex.Crypto;

namespace ValvoVex.Licensing {
    /// <summary>
    /// Interface to describe and check licensed features
    /// </summary>
    public interface ILicDecoder
    {
	string ErrorCodeToDesc(int ErrCode);
	/// <summary>
	/// Returns an error code that ErrorCodeToDesc can describe; results come back through the ref
	/// arguments.
	/// </summary>
	int CheckFeature(int feature, ref int Limit, ref int DaysLeft, ref bool Production, ref string Serial);
	int CheckFeature(int feature, ref int Limit, ref int DaysLeft);
    }
}

using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// MatchAllMask is an IAddressMask that will always return true when
    /// matched against any string.  This is different from blank or null
    /// values.
    /// </summary>
    public class MatchAllMask : IAddressMask
    {
        #region Methods

        /// <summary>
        /// The argument is ignored, so null and empty strings match as well.
        /// </summary>
        public bool IsMatch(string Address)
        {
            return true;
        }

        #endregion
    }
}

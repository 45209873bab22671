using ValvoVex.DMZ.Core;

using System;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// AddressMask is class that can be used to get an IAddressMask interface using
    /// a string value.
    /// </summary>
    public static class AddressMask
    {
        #region Methods

        /// <summary>
        /// Parses the specified string to return the IAddressMask object
        /// represented by the string.
        /// </summary>
        /// <param name="Mask"></param>
        /// <returns></returns>
        public static IAddressMask Parse(string Mask)
        {
            // Only the exact string "*" matches everything. "*.*.*.*" is not caught here and
            // becomes a full IPv4 range instead.
            if (Mask is @"*")
            {
                return new MatchAllMask();
            }
            else
            {
                var Range = (IPAddressRange)null;
                if (IPAddressRange.TryParse(Mask, out Range))
                    return Range;
                else
                    return new HostnameMask(Mask);
            }
        }

        #endregion
    }

}

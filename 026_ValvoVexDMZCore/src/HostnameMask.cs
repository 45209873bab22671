using ValvoVex.DMZ.Core;
using System;
using System.Text.RegularExpressions;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// HostnameMask is an IAddressMask that can be used to evaluate
    /// a hostname supplied as a string against a pattern which may
    /// include wildcards (i.e. '*' matches any string; the '?' wildcard
    /// is not supported by ValvoVex DMZ, however).
    /// </summary>
    public class HostnameMask : IAddressMask
    {
        Regex r;

        /// <summary>
        /// Constructor. The Mask argument is a pattern that may include
        /// wildcards.  The Mask pattern is evaluated in a case-insensitive
        /// manner when used containing any instances of the '*' asterisk
        /// wildcard.
        /// </summary>
        /// <param name="Mask"></param>
        public HostnameMask(string Mask)
        {
            // Regex.Escape would turn '*' into an escaped literal. Each asterisk is therefore
            // swapped for a marker that escaping leaves unchanged, and the marker becomes \w*
            // afterwards.
            Mask = Mask.Replace(@"*", @"@@@ASTERISK@@@");
            // \w* matches only letters, digits and underscores, so one wildcard does not span '.'
            // or '-'. The regex is anchored and must match the whole host name.
            r = new Regex(@"\A" + Regex.Escape(Mask)
                .Replace(@"@@@ASTERISK@@@", @"\w*") + @"\z", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Evaluates the supplied Hostname argument, a string, against the
        /// pattern provided in the constructor.  The pattern may utilize one
        /// or more instances of the wildcard '*' which is considered matching
        /// any string.  The evaluation is case-insensitive.
        /// </summary>
        /// <param name="Hostname"></param>
        /// <returns></returns>
        public bool IsMatch(string Hostname)
        {
            return r.IsMatch(Hostname);
        }
    }
}

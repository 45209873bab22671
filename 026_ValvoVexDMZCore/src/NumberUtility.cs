using System.Globalization;

namespace ValvoVex.DMZ.Core
{
    public static class NumberUtility
    {
        /// <summary>True when the text is a whole number that fits in an Int32.</summary>
        public static bool IsInt32(string value)
        {
            return int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out _);
        }
    }
}

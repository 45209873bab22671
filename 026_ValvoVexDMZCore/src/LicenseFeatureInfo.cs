using System;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// One licensed feature as the licence decoders report it: its number, a description, whether
    /// it is licensed (and how), when it expires and the serial it was licensed under.
    /// </summary>
    public class LicenseFeatureInfo
    {
        public LicenseFeatureInfo(int feature)
        {
            Feature = feature;
            Status = LicenseFeatureStatus.Disabled;
            Description = string.Empty;
            Serial = string.Empty;
        }

        public int Feature { get; private set; }

        public string Description { get; set; }

        public LicenseFeatureStatus Status { get; set; }

        public DateTime Expiration { get; set; }

        public string Serial { get; set; }
    }
}

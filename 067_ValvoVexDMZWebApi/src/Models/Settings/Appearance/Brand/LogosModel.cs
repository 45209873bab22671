namespace ValvoVex.DMZ.WebApi.Models.Settings.Appearance.Brand
{
    /// <summary>
    /// Represents the logos section of the Brand api
    /// </summary>
    public class LogosModel
    {
        /// <summary>
        /// The file name for the top left logo as uploaded through the files api
        /// </summary>
        public string LeftLogoFilename { get; set; }

        /// <summary>
        /// The file name for the top right logo as uploaded through the files api
        /// </summary>
        public string RightLogoFilename { get; set; }

        /// <summary>
        /// The file name for the background logo as uploaded through the files api
        /// </summary>
        public string BackgroundLogoFilename { get; set; }

        /// <summary>
        /// Flag to set if the user wants to use custom notification branding
        /// </summary>
        public bool UseCustomNotifBranding { get; set; }
    }
}

/*
 * Branding logo file names for the left, right and background positions, plus a custom
 * notification branding flag.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand
{
    public class LogosDto
    {
        public string LeftLogoFilename { get; set; }
        public string RightLogoFilename { get; set; }
        public string BackgroundLogoFilename { get; set; }
        public bool UseCustomNotifBranding { get; set; }
    }

}

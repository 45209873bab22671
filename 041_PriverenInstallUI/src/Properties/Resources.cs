using System.Drawing;
using System.Drawing.Imaging;
using System.Text.RegularExpressions;

namespace Priveren.InstallUI.Properties
{
    /// <summary>
    /// The dialogs' images. The image files are not in the tree, so each one is a blank
    /// (transparent) placeholder made on first use, sized as its name says (I_Failed_20: 20x20,
    /// PriverenValvoVex_142x60: 142x60, I_Close_16px_hover: 16x16; others 32x32).
    /// </summary>
    internal static class Resources
    {
        private static readonly System.Collections.Generic.Dictionary<string, Bitmap> images = new System.Collections.Generic.Dictionary<string, Bitmap>();

        private static Bitmap Placeholder(string name)
        {
            lock (images)
            {
                if (!images.TryGetValue(name, out Bitmap image))
                {
                    int width = 32, height = 32;
                    Match m = Regex.Match(name, @"_(\d+)x(\d+)");
                    if (m.Success)
                    {
                        width = int.Parse(m.Groups[1].Value);
                        height = int.Parse(m.Groups[2].Value);
                    }
                    else if ((m = Regex.Match(name, @"_(\d+)(px)?(_|$)")).Success)
                    {
                        width = height = int.Parse(m.Groups[1].Value);
                    }
                    image = new Bitmap(width, height, PixelFormat.Format32bppArgb);
                    images[name] = image;
                }
                return image;
            }
        }

        internal static Bitmap FailoverScenario1Primary => Placeholder("FailoverScenario1Primary");

        internal static Bitmap FailoverScenario1Secondary => Placeholder("FailoverScenario1Secondary");

        internal static Bitmap FailoverScenario2Database => Placeholder("FailoverScenario2Database");

        internal static Bitmap FailoverScenario2Primary => Placeholder("FailoverScenario2Primary");

        internal static Bitmap FailoverScenario2Secondary => Placeholder("FailoverScenario2Secondary");

        internal static Bitmap HeaderBackgroundFill_758x48 => Placeholder("HeaderBackgroundFill_758x48");

        internal static Bitmap I_Close_16px_hover => Placeholder("I_Close_16px_hover");

        internal static Bitmap I_Close_16px_normal => Placeholder("I_Close_16px_normal");

        internal static Bitmap I_Close_16px_press => Placeholder("I_Close_16px_press");

        internal static Bitmap I_Complete_Blue_14px => Placeholder("I_Complete_Blue_14px");

        internal static Bitmap I_Complete_Green_14px => Placeholder("I_Complete_Green_14px");

        internal static Bitmap I_CompletewErrors_20 => Placeholder("I_CompletewErrors_20");

        internal static Bitmap I_Failed_20 => Placeholder("I_Failed_20");

        internal static Bitmap I_Failed_48 => Placeholder("I_Failed_48");

        internal static Bitmap I_Folder_32 => Placeholder("I_Folder_32");

        internal static Bitmap I_IIS_20 => Placeholder("I_IIS_20");

        internal static Bitmap I_Info_20px => Placeholder("I_Info_20px");

        internal static Bitmap I_Info_48px => Placeholder("I_Info_48px");

        internal static Bitmap I_Modify_48px => Placeholder("I_Modify_48px");

        internal static Bitmap I_Repair_48px => Placeholder("I_Repair_48px");

        internal static Bitmap I_SuccessGreen_20 => Placeholder("I_SuccessGreen_20");

        internal static Bitmap I_Success_48 => Placeholder("I_Success_48");

        internal static Bitmap I_Uninstall_48px => Placeholder("I_Uninstall_48px");

        internal static Bitmap I_Warning_20 => Placeholder("I_Warning_20");

        internal static Bitmap InstallLeftNavComplete => Placeholder("InstallLeftNavComplete");

        internal static Bitmap InstallLeftNavNext => Placeholder("InstallLeftNavNext");

        internal static Bitmap PriverenGateway_142x60 => Placeholder("PriverenGateway_142x60");

        internal static Bitmap PriverenValvoVex_142x60 => Placeholder("PriverenValvoVex_142x60");

        internal static Bitmap WUGInstallFailState1_v2 => Placeholder("WUGInstallFailState1_v2");

        internal static Bitmap WUGInstallFailState2_v2 => Placeholder("WUGInstallFailState2_v2");

        internal static Bitmap WUG_Distributed => Placeholder("WUG_Distributed");

        internal static Bitmap WUG_Distributed_Central => Placeholder("WUG_Distributed_Central");

        internal static Bitmap WUG_Distributed_Failover => Placeholder("WUG_Distributed_Failover");

        internal static Bitmap WUG_Distributed_Remote => Placeholder("WUG_Distributed_Remote");

        internal static Bitmap WUG_Failover => Placeholder("WUG_Failover");

        internal static Bitmap WUG_Failover_Primary => Placeholder("WUG_Failover_Primary");

        internal static Bitmap WUG_Failover_Secondary => Placeholder("WUG_Failover_Secondary");

        internal static Bitmap WUG_Standalone => Placeholder("WUG_Standalone");

        internal static Bitmap error_24 => Placeholder("error_24");

        internal static Bitmap failed_64 => Placeholder("failed_64");

        internal static Bitmap info_24 => Placeholder("info_24");

        internal static Bitmap loading_spin_21_gif => Placeholder("loading_spin_21_gif");

        internal static Bitmap logo_ValvoVexAutomation_144x60 => Placeholder("logo_ValvoVexAutomation_144x60");

        internal static Bitmap logo_ValvoVexTransfer_144x60 => Placeholder("logo_ValvoVexTransfer_144x60");

        internal static Bitmap logo_WS_FTP_142x60 => Placeholder("logo_WS_FTP_142x60");

        internal static Bitmap logo_WUG_144x60 => Placeholder("logo_WUG_144x60");

        internal static Bitmap passed_64 => Placeholder("passed_64");

        internal static Bitmap success_24 => Placeholder("success_24");

        internal static Bitmap warning_24 => Placeholder("warning_24");
    }
}

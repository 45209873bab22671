/*
 * Builds the set of content scanners used during file transfers from the system's scan settings.
 * GetFileScanners reads at most two settings entries, each only when feature 8 is valid and both
 * the setting and the matching per-user flag are enabled. It then turns each entry into a scanner
 * object. The result is materialized with ToList, so settings are read once, at that call, rather
 * than each time the collection is enumerated.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Files.Scanning
{
    public class FileScannerCollectionFactory : IFileScannerCollectionFactory
    {
        private SILEngine _engine;
        private readonly SILCurrentUser _currentUser;
        private readonly SILUtility _utility;

        public FileScannerCollectionFactory(SILEngine engine, SILCurrentUser currentUser, SILUtility utility)
        {
            _engine = engine;
            _currentUser = currentUser;
            _utility = utility;
        }

        // Scanners and data will be required to complete any transfers in progress so they must be constructed before any operations are complete
        public ICollection<IFileScanner> GetFileScanners()
        {
            return GetScannerSettings()
                .Select(GetScanner).Where(x => x != null).ToList();
        }

        /// <summary>
        /// An iterator, so nothing is read until it is enumerated. When the feature check fails it
        /// yields nothing, and GetFileScanners returns an empty list.
        /// </summary>
        private IEnumerable<CScanSettings> GetScannerSettings()
        {
            if (_utility.FeatureIsValid(8))
            {
                CScanSettings avScanSettings = SILGlobals.GetCScanSettings(_engine.sysEngine, false, false);
                if (avScanSettings.Enabled && _currentUser.InstAVEnable.IntToBool())
                {
                    yield return avScanSettings;
                }

                // Same lookup as above with only the last argument changed; this entry is gated by
                // InstDLPEnable instead of InstAVEnable, so either, both or neither entry can be
                // yielded.
                CScanSettings dlpScanSettings = SILGlobals.GetCScanSettings(_engine.sysEngine, false, true);
                if (dlpScanSettings.Enabled && _currentUser.InstDLPEnable.IntToBool())
                {
                    yield return dlpScanSettings;
                }
            }
        }

        private static IFileScanner GetScanner(CScanSettings settings)
        {
            // Megabytes to bytes in long arithmetic: 5 MB gives 5,242,880, and 4096 MB gives
            // 4,294,967,296, which would overflow int.
            var maxBytes = settings.MaxFileMB * 1024L * 1024L;
            // Type 1 gets a dedicated scanner class and returns here, so on this path
            // GetScannerType and GetScannerDefaultEngineName only ever see other types.
            if (settings.CSType == 1)
            {
                return new McAfeeVsesIcapFileScanner(settings.CSName, settings.ServerURL, maxBytes, settings.Allow204,
                    settings.ConnTimeoutSecs, settings.MaxAttempts, settings.SendTimeoutSecs, settings.RecvTimeoutSecs);
            }

            return new IcapFileScanner(settings.CSName, GetScannerType(settings),
                settings.ServerURL, maxBytes, settings.Allow204, settings.ConnTimeoutSecs, settings.MaxAttempts,
                settings.SendTimeoutSecs, settings.RecvTimeoutSecs, GetScannerDefaultEngineName(settings));
        }

        /// <summary>
        /// Types 1 to 5 are antivirus and 10 to 12 data leakage prevention; any other code, such as
        /// 7, is Undefined.
        /// </summary>
        private static FileScanType GetScannerType(CScanSettings settings)
        {
            switch (settings.CSType)
            {
                case 1:
                case 2:
                case 3:
                case 4:
                case 5:
                    return FileScanType.AntiVirus;
                case 10:
                case 11:
                case 12:
                    return FileScanType.DataLeakagePrevention;
                default:
                    return FileScanType.Undefined;
            }
        }

        /// <summary>
        /// Fixed display names per type code. Type 12 has a scan type above but no name here, so
        /// it, like any unlisted code, gets an empty string.
        /// </summary>
        private static string GetScannerDefaultEngineName(CScanSettings settings)
        {
            switch (settings.CSType)
            {
                case 1:
                    return "McAfee VirusScan Enterprise for Storage";
                case 2:
                    return "McAfee Web Gateway";
                case 3:
                    return "Sophos Virus-Scan SAVDI/ICAP";
                case 4:
                    return "Symantec Protection Engine";
                case 5:
                    return "Trend Micro InterScan Web Security Virtual Appliance";
                case 10:
                    return "RSA Data Loss Prevention (DLP)";
                case 11:
                    return "Symantec DLP Suite";
                default:
                    return string.Empty;
            }
        }
    }
}

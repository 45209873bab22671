/*
 * Defines a streaming scan contract: BeginScan with a file name, ContinueScan for each buffer
 * slice, then FinishScan to get the FileScanResult. IsScanComplete reports whether the scan is
 * done. A factory supplies the collection of scanners to run. FileScanType is serialised through
 * JoinedNamesEnumConverter and names three scan kinds, with many aliases.
 */
namespace ValvoVex.DMZ.Application.Contracts.Files.Scanning
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum FileScanType
    {
        /// <summary>
        /// Only 0, 1 and 2 exist; every alias maps onto one of them, so DRM_SCAN and CustomScan
        /// both equal DLP (2).
        /// </summary>
        Unknown,
        AntiVirus,
        DLP,

        // Names other parts use for the same values.
        Undefined = Unknown,
        Content = AntiVirus,
        AntivirusScan = AntiVirus,
        MALWARE_SCAN = AntiVirus,
        DataLoss = DLP,
        DataLeakagePrevention = DLP,
        DLP_SCAN = DLP,
        DRM_SCAN = DLP,
        CustomScan = DLP
    }

    public interface IFileScanner
    {
        bool IsScanComplete { get; }
        void BeginScan(string filename);

        /// <summary>
        /// Passes count bytes of buffer starting at offset, so one buffer can be reused across
        /// calls.
        /// </summary>
        void ContinueScan(byte[] buffer, int offset, int count);

        FileScanResult FinishScan();
    }

    public interface IFileScannerCollectionFactory
    {
        System.Collections.Generic.ICollection<IFileScanner> GetFileScanners();
    }
}

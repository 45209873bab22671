/*
 * Outcome of one scan of a file: the scanner and scan type, whether the scan completed or found a
 * violation, and any error code.
 */
namespace ValvoVex.DMZ.Application.Contracts.Files.Scanning
{
    public class FileScanResult
    {
        public FileScanType ScanType { get; set; }

        public string ScannerId { get; set; }

        public string ScannerName { get; set; }

        public bool ScanCompleted { get; set; }

        public bool HasViolation { get; set; }

        public int ErrorCode { get; set; }

        public string ErrorDescription { get; set; }
    }
}

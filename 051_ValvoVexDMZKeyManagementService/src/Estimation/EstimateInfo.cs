/*
 * Result of one estimator: the counts and conversion rates it measured or assumed, plus its time
 * estimate in whole seconds. Any field an estimator does not set stays zero.
 */
namespace ValvoVex.DMZ.KeyManagementService.Estimation
{
    public class EstimateInfo
    {
        public int EstimatedSeconds { get; set; }

        public int TotalEncryptedFiles { get; set; }

        public long TotalEncryptedFileBytes { get; set; }

        public int TotalEncryptedDatabaseFields { get; set; }

        public double FieldsPerSecondConversionRate { get; set; }

        public double BytesPerSecondConversionRate { get; set; }
    }
}

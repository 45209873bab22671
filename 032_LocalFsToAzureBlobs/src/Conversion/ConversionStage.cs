namespace LocalFsToAzureBlobs.Conversion
{

    // Workflow steps
    internal enum ConversionStage
    {
        Start, // Initialization
        StopSvcs, // Stop ValvoVex Transfer services
        Copy, // Copy files
        Verify, // Verify copy
        Registry, // Update registry
        StartSvcs, // Start ValvoVex Transfer services
        Complete // Complete
    }
}

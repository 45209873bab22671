namespace ValvoVex.DB
{
    /// <summary>
    /// Supplies the engine-specific worker that DatabaseInitializer runs on.
    /// </summary>
    public interface IDatabaseInitializerWorkerFactory
    {
        IDatabaseInitializerWorker GetWorkerInstance();
    }
}

/*
 * Contract for auditing the deletion and storing of web files, each given by path.
 */
namespace ValvoVex.DMZ.Application.Contracts.WebFarm
{
    public interface IChangeAuditService
    {
        void AuditWebFileDelete(string filePath);

        void AuditWebFileStore(string filePath);
    }
}

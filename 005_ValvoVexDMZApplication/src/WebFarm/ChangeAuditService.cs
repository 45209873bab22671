/*
 * Records deletion and storage of web files by passing each path unchanged to the matching static
 * FileUtility audit method.
 */
using ValvoVex.DMZ.Application.Contracts.WebFarm;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.Application.WebFarm
{
    public class ChangeAuditService : IChangeAuditService
    {
        public void AuditWebFileDelete(string filePath)
        {
            FileUtility.AuditWWWDelete(filePath);
        }

        public void AuditWebFileStore(string filePath)
        {
            FileUtility.AuditWWWStore(filePath);
        }
    }
}

/*
 * Four independent flags, one each for create, read, update and delete.
 */
namespace ValvoVex.DMZ.Application.Contracts;

public class CrudPermissions
{
    public bool CanCreate { get; set; }
    public bool CanRead { get; set; }
    public bool CanUpdate { get; set; }
    public bool CanDelete { get; set; }
}

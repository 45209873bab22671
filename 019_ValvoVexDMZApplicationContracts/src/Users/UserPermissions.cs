/*
 * Create, read, update and delete flags plus a clone flag.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserPermissions : CrudPermissions
{
    public bool CanClone { get; set; }
}

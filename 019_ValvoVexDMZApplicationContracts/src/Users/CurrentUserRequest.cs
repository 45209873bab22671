/*
 * Empty request type; it carries no data beyond its type.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users;

public class CurrentUserRequest : Infrastructure.CQRS.IRequest
{

}

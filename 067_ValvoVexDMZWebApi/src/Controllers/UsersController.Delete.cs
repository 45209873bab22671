using System.Net;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    public partial class UsersController
    {
        /// <summary>
        /// Deletes the user (the target of the user delete link).
        /// </summary>
        [HttpDelete]
        [Route("{Id}", Name = "UserDelete")]
        public IHttpActionResult DeleteUser([FromUri] UserRequest request)
        {
            var handler = (IRequestHandler<UserRequest, HasErrorResult>)Configuration.DependencyResolver.GetService(typeof(IRequestHandler<UserRequest, HasErrorResult>));
            var result = handler.Handle(request);
            return _resultConverter.Convert(this, result, () => StatusCode(HttpStatusCode.NoContent));
        }
    }
}

using System.Net;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    public partial class FoldersController
    {
        /// <summary>
        /// Deletes the folder (the target of the folder delete link and of the subfolder delete
        /// redirect).
        /// </summary>
        [HttpDelete]
        [Route("{Id}", Name = "FolderDelete")]
        public IHttpActionResult Delete([FromUri] FolderRequest request)
        {
            var handler = (IRequestHandler<FolderRequest, HasErrorResult>)Configuration.DependencyResolver.GetService(typeof(IRequestHandler<FolderRequest, HasErrorResult>));
            var result = handler.Handle(request);
            return _resultConverter.Convert(this, result, () => StatusCode(HttpStatusCode.NoContent));
        }
    }
}

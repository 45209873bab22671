/*
 * Exposes file operations over a versioned HTTP route: listing, details, download, copy, move,
 * update, delete, attaching, per-user "new" states and public links. Every action follows the same
 * path. It binds or builds a request object from the route, query string or body and passes it to
 * the single injected handler for that operation. It then gives the handler's result to the result
 * converter, together with a projection that AutoMapper uses to turn the returned DTOs into API
 * models. The controller's only state is the set of readonly dependencies that the constructor
 * receives, so actions don't depend on each other or on call order.
 */
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using AutoMapper;
using Microsoft.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Files;
using ValvoVex.DMZ.WebApi.Models.PublicLinks;

namespace ValvoVex.DMZ.WebApi.Controllers
{
    /// <summary>
    /// These class-level attributes apply to every action: API version 1.0, the
    /// "api/v{version}/files" prefix in front of each route, and declared 500 and 403 error
    /// responses. Some actions add further statuses of their own.
    /// </summary>
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/files")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class FilesController : ApiController
    {
        /// <summary>
        /// Each field is a handler closed over one request/result pair. The handler is chosen
        /// purely by these generic arguments, so the container must register each pairing
        /// separately.
        /// </summary>
        private readonly IRequestHandler<FileRequest, FileDetailsResult> _fileDetailsQuery;
        private readonly IRequestHandler<GetFileListRequest, GetFileListResult> _fileListQuery;
        private readonly IRequestHandler<FileCopyRequest, FileDetailsResult> _fileCopyHandler;
        private readonly IRequestHandler<FileMoveRequest, FileDetailsResult> _fileMoveHandler;
        /// <summary>
        /// Download is the only operation that uses a dedicated handler interface instead of the
        /// generic IRequestHandler.
        /// </summary>
        private readonly IFileDownloadRequestHandler<FileDownloadRequest, DownloadFileResult> _fileDownloadHandler;
        private readonly IRequestHandler<UpdateFileRequest, FileDetailsResult> _updateFileHandler;
        private readonly IRequestHandler<FileIsNewForUserPagedRequest, FileIsNewForUsersResult> _fileIsNewForUserQuery;
        private readonly IRequestHandler<SetIsNewForUserRequest, FileIsNewForUserResult> _setFileIsNewHandler;
        private readonly IRequestHandler<CreateFilePublicLinkRequest, FilePublicLinkResult> _createFilePublicLinkHandler;
        private readonly IRequestHandler<DeleteFilePublicLinkRequest, Application.Contracts.Result.HasErrorResult> _deleteFilePublicLinkHandler;
        /// <summary>
        /// This shares the FileRequest request type with _fileDetailsQuery and differs only in its
        /// result type. Swapping the two registrations would turn a details lookup into a delete.
        /// </summary>
        private readonly IRequestHandler<FileRequest, Application.Contracts.Result.HasErrorResult> _fileDeleteHandler;
        private readonly IRequestHandler<FileAsAttachmentRequest, FileDetailsResult> _addFileAsAttachmentHandler;
        private readonly IRequestHandler<GetFilePublicLinkListRequest, GetFilePublicLinkListResult> _getFilePublicLinkListHandler;
        private readonly IRequestHandler<GetFilePublicLinkDetailsRequest, FilePublicLinkResult> _getFilePublicLinkDetailsHandler;
        private readonly IRequestResultConverter _resultConverter;

        /// <summary>
        /// The constructor only stores its arguments. The parameter order differs from the field
        /// order, so match arguments by name when editing it.
        /// </summary>
        public FilesController(
            IRequestHandler<FileRequest, FileDetailsResult> fileDetailsQuery,
            IFileDownloadRequestHandler<FileDownloadRequest, DownloadFileResult> fileDownloadHandler,
            IRequestHandler<GetFileListRequest, GetFileListResult> fileListQuery,
            IRequestHandler<FileCopyRequest, FileDetailsResult> fileCopyHandler,
            IRequestHandler<FileMoveRequest, FileDetailsResult> fileMoveHandler,
            IRequestHandler<UpdateFileRequest, FileDetailsResult> updateFileHandler,
            IRequestHandler<FileRequest, Application.Contracts.Result.HasErrorResult> fileDeleteHandler,
            IRequestHandler<FileAsAttachmentRequest, FileDetailsResult> addFileAsAttachmentHandler,
            IRequestHandler<SetIsNewForUserRequest, FileIsNewForUserResult> setFileIsNewHandler,
            IRequestHandler<FileIsNewForUserPagedRequest, FileIsNewForUsersResult> fileIsNewForUserQuery,
            IRequestHandler<DeleteFilePublicLinkRequest, Application.Contracts.Result.HasErrorResult> deleteFilePublicLinkHandler,
            IRequestHandler<CreateFilePublicLinkRequest, FilePublicLinkResult> createFilePublicLinkHandler,
            IRequestHandler<GetFilePublicLinkListRequest, GetFilePublicLinkListResult> getFilePublicLinkListHandler,
            IRequestHandler<GetFilePublicLinkDetailsRequest, FilePublicLinkResult> getFilePublicLinkDetailsHandler,
            IRequestResultConverter resultConverter)
        {
            _fileDetailsQuery = fileDetailsQuery;
            _fileDownloadHandler = fileDownloadHandler;
            _fileListQuery = fileListQuery;
            _fileCopyHandler = fileCopyHandler;
            _fileMoveHandler = fileMoveHandler;
            _updateFileHandler = updateFileHandler;
            _fileDeleteHandler = fileDeleteHandler;
            _resultConverter = resultConverter;
            _deleteFilePublicLinkHandler = deleteFilePublicLinkHandler;
            _createFilePublicLinkHandler = createFilePublicLinkHandler;
            _addFileAsAttachmentHandler = addFileAsAttachmentHandler;
            _setFileIsNewHandler = setFileIsNewHandler;
            _fileIsNewForUserQuery = fileIsNewForUserQuery;
            _getFilePublicLinkListHandler = getFilePublicLinkListHandler;
            _getFilePublicLinkDetailsHandler = getFilePublicLinkDetailsHandler;
        }

        [ResponseType(typeof(PagedModel<SimpleFileResourceModel>))]
        [Route("", Name = "FileList")]
        public IHttpActionResult Get([FromUri] GetFileListRequest request)
        {
            // Model binding can yield null when no query values are bound. A default request is
            // substituted so that the handler always receives an object.
            request = request ?? new GetFileListRequest();
            var result = _fileListQuery.Handle(request);
            // ConvertPaged gets the result, a selector for its item collection and a per-item
            // mapper from FileDto to the list model.
            return _resultConverter.ConvertPaged(this, result, r => r.Files, Mapper.Map<FileDto, SimpleFileResourceModel>);
        }

        [ResponseType(typeof(FileDetailsModel))]
        [Route("{Id}", Name = "FileDetails")]
        public IHttpActionResult Get([FromUri] FileRequest request)
        {
            // The route Id binds into FileRequest's Id property. Unlike the list action, this
            // request is passed on without a null fallback.
            var result = _fileDetailsQuery.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<FileDto, FileDetailsModel>(r.File));
        }

        [HttpGet]
        [Route("{Id}/download", Name = "FileDownload")]
        public IHttpActionResult Download([FromUri] FileRequest request)
        {
            // The route Id is copied into a new download request, and its second constructor
            // argument is fixed to false for this endpoint.
            var downloadRequest = new FileDownloadRequest(request.Id, false);
            var downloadResult = _fileDownloadHandler.Handle(downloadRequest);
            // The response body is built from downloadResult.Content as a raw octet stream. It is
            // supplied as a factory, so the converter decides whether to invoke it.
            return _resultConverter.Convert(this, downloadResult, () => new FileContentResult(downloadResult.Content, WebApiConstants.MediaTypeOctetStream));
        }

        [HttpPost]
        [Route("{Id}/copy", Name = "FileCopy")]
        [ResponseType(typeof(FileDetailsModel))]
        [TransferErrorResponse(HttpStatusCode.Conflict)]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        public IHttpActionResult Copy(string Id, [FromBody] FileCopyMoveModel body)
        {
            // The source file comes from the route and the target folder from the body. Id is set
            // via the initializer because the constructor takes only the destination.
            var request = new FileCopyRequest(body.DestinationFolderId) { Id = Id };
            var result = _fileCopyHandler.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<FileDto, FileDetailsModel>(r.File));
        }

        [HttpPost]
        [Route("{Id}/move", Name = "FileMove")]
        [ResponseType(typeof(FileDetailsModel))]
        [TransferErrorResponse(HttpStatusCode.Conflict)]
        [TransferErrorResponse(HttpStatusCode.NotFound)]
        public IHttpActionResult Move(string Id, [FromBody] FileCopyMoveModel body)
        {
            // This mirrors Copy but uses the move handler. On success both return the resulting
            // file's details, mapped to FileDetailsModel.
            var request = new FileMoveRequest(body.DestinationFolderId) { Id = Id };
            var result = _fileMoveHandler.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<FileDto, FileDetailsModel>(r.File));
        }

        [HttpPatch]
        [Route("{Id}", Name = "FileUpdate")]
        [ResponseType(typeof(FileDetailsModel))]
        public IHttpActionResult Patch(string Id, [FromBody] FilePatchModel body)
        {
            // The body is mapped first and Id is assigned afterwards. That way the route Id wins
            // over anything the mapping may have put into the request.
            var request = Mapper.Map<FilePatchModel, UpdateFileRequest>(body);
            request.Id = Id;
            var result = _updateFileHandler.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<FileDto, FileDetailsModel>(r.File));
        }

        [HttpDelete]
        [Route("{Id}", Name = "FileDelete")]
        public IHttpActionResult Delete([FromUri] FileRequest request)
        {
            // The same FileRequest binding as the details action feeds the delete handler. On
            // success the converter uses the controller's Deleted() response instead of a mapped
            // body.
            var result = _fileDeleteHandler.Handle(request);
            return _resultConverter.Convert(this, result, () => this.Deleted());
        }

        [HttpPost]
        [Route("{Id}/attachments", Name = "CreateAttachment")]
        [ResponseType(typeof(FileDetailsModel))]
        public IHttpActionResult CreateAttachment(string Id)
        {
            // Only the route Id is needed to add the file as an attachment. No body is read.
            var request = new FileAsAttachmentRequest(Id);
            var result = _addFileAsAttachmentHandler.Handle(request);
            return _resultConverter.Convert(this, result, r => Mapper.Map<FileDto, FileDetailsModel>(r.File));
        }

        [HttpGet]
        [ResponseType(typeof(PagedModel<FileIsNewForUserModel>))]
        [Route("{Id}/newstates", Name = "GetFileIsNewForUsers")]
        public IHttpActionResult GetFileIsNewForUsers([FromUri] FileIsNewForUserPagedRequest request)
        {
            // The route Id plus any paging values from the query string bind into
            // FileIsNewForUserPagedRequest. The per-user states come back as a paged collection.
            var result = _fileIsNewForUserQuery.Handle(request);
            return _resultConverter.ConvertPaged(this, result, f => f.FileIsNewForUsers, Mapper.Map<FileIsNewForUserDto, FileIsNewForUserModel>);
        }

        [HttpPost]
        [Route("{Id}/newstates", Name = "SetFileIsNewForUser")]
        [ResponseType(typeof(FileIsNewForUserModel))]
        public IHttpActionResult SetIsNewForUser(string Id, [FromBody] FileSetIsNewForUserModel body)
        {
            // Body fields are mapped into the request first, and then Id and IsNew are
            // overwritten. So this endpoint always sets the state to new, whatever the body
            // implies.
            var request = Mapper.Map<FileSetIsNewForUserModel, SetIsNewForUserRequest>(body);
            request.Id = Id;
            request.IsNew = true;
            var result = _setFileIsNewHandler.Handle(request);
            // The single updated state is mapped to FileIsNewForUserModel for the response.
            return _resultConverter.Convert(this, result, f => Mapper.Map<FileIsNewForUserDto, FileIsNewForUserModel>(f.FileIsNewForUser));
        }

        /// <summary>
        /// Both route segments bind into GetFilePublicLinkDetailsRequest. The
        /// IgnoreApiDocumentUnlessFeature attribute on this and the other public-link actions ties
        /// their API documentation to the named feature.
        /// </summary>
        [HttpGet]
        [Route("{Id}/publiclinks/{FilePublicLinkId}", Name = "GetFilePublicLinkDetails")]
        [ResponseType(typeof(FilePublicLinkDetailsModel))]
        [IgnoreApiDocumentUnlessFeature("PublicDownloadLinkFeature")]
        public IHttpActionResult GetFilePublicLinkDetails([FromUri] GetFilePublicLinkDetailsRequest request)
        {
            var result = _getFilePublicLinkDetailsHandler.Handle(request);
            return _resultConverter.Convert(this, result, f => Mapper.Map<FilePublicLinkDto, FilePublicLinkDetailsModel>(f.FilePublicLink));
        }

        [HttpGet]
        [Route("{Id}/publiclinks", Name = "GetFilePublicLinkList")]
        [ResponseType(typeof(PagedModel<SimpleFilePublicLinkModel>))]
        [IgnoreApiDocumentUnlessFeature("PublicDownloadLinkFeature")]
        public IHttpActionResult GetFilePublicLinkList([FromUri] GetFilePublicLinkListRequest request)
        {
            // The query-bound request goes to the list handler. Each FilePublicLinkDto is mapped
            // to the simpler list model, not to the details model.
            var result = _getFilePublicLinkListHandler.Handle(request);
            return _resultConverter.ConvertPaged(this, result, r => r.FilePublicLinks, Mapper.Map<FilePublicLinkDto, SimpleFilePublicLinkModel>);
        }

        [HttpPost]
        [Route("{Id}/publiclinks", Name = "CreateFilePublicLinks")]
        [ResponseType(typeof(FilePublicLinkDetailsModel))]
        [IgnoreApiDocumentUnlessFeature("PublicDownloadLinkFeature")]
        public IHttpActionResult CreatePublicLink(string Id, [FromBody] CreateFilePublicLinkModel body)
        {
            // The body is mapped into the create request, and then FileId is assigned from the
            // route. The link therefore always belongs to the file addressed in the URL.
            var request = Mapper.Map<CreateFilePublicLinkModel, CreateFilePublicLinkRequest>(body);
            request.FileId = Id;
            var result = _createFilePublicLinkHandler.Handle(request);
            // A successful create returns the new link as FilePublicLinkDetailsModel, the same
            // shape as the details endpoint.
            return _resultConverter.Convert(this, result, f => Mapper.Map<FilePublicLinkDto, FilePublicLinkDetailsModel>(f.FilePublicLink));
        }

        [HttpDelete]
        [Route("{Id}/publiclinks/{LinkId}", Name = "DeleteFilePublicLink")]
        [IgnoreApiDocumentUnlessFeature("PublicDownloadLinkFeature")]
        public IHttpActionResult DeletePublicLink([FromUri] DeleteFilePublicLinkRequest request)
        {
            // The file Id and LinkId route values both bind into DeleteFilePublicLinkRequest. As
            // with file deletion, success yields the Deleted() response.
            var result = _deleteFilePublicLinkHandler.Handle(request);
            return _resultConverter.Convert(this, result, () => this.Deleted());
        }
    }
}

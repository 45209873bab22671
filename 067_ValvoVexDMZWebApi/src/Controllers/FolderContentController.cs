/*
 * Serves the folder endpoints under api/v{version}/folders: multipart file upload (whole file or
 * start of a resumable session), chunked PUT uploads for resumable sessions, paged listings of
 * folder content, files and subfolders, subfolder creation, and redirects to the file and folder
 * controllers for details, download and delete. Listing and creation actions pass a request to an
 * injected handler. The result converter then gets that handler's result with a DTO-to-model
 * mapping and a delegate that builds the success response. Upload actions stream the body into a
 * handler and afterwards read the outcome from that same handler, so the handler holds state
 * between streaming and GetResult.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using System.Web.Http.Results;

using AutoMapper;

using Microsoft.Web.Http;

using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Content;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Collection;
using ValvoVex.DMZ.WebApi.Models.Files;
using ValvoVex.DMZ.WebApi.Models.Folders;

using Swagger.Net.Annotations;


namespace ValvoVex.DMZ.WebApi.Controllers
{
    [ApiVersion("1.0")]
    [RoutePrefix("api/v{version:apiVersion}/folders")]
    [TransferErrorResponse(HttpStatusCode.InternalServerError)]
    [TransferErrorResponse(HttpStatusCode.Forbidden)]
    public class FolderContentController : ApiController
    {
        private readonly IRequestHandler<FolderAddRequest, FolderDetailsResult> _addFolderHandler;
        private readonly IRequestHandler<FolderContentRequest, GetFolderContentResult> _folderContentQuery;
        private readonly IRequestHandler<GetSubfilesListRequest, GetSubfilesListResult> _subfilesQuery;
        private readonly IRequestHandler<GetSubfoldersListRequest, GetSubfoldersListResult> _subfoldersQuery;
        private readonly IBufferlessContentProvider _bufferlessContentProvider;
        /// <summary>
        /// Both multipart upload handlers share the request type but differ in result. One stores
        /// the whole file; the other opens a resumable session that later PUT chunks continue.
        /// </summary>
        private readonly IFileUploadRequestHandler<FolderRequest, FileDetailsResult> _folderFileUploadHandler;
        private readonly IFileUploadRequestHandler<FolderRequest, ResumableFileUploadResult> _resumableUploadFileInitHandler;

        /// <summary>
        /// Handles each PUT chunk of a resumable session. It hands out a stream for the chunk body,
        /// is scanned after the write, and then reports the file once complete.
        /// </summary>
        private readonly IResumableFileUploadRequestHandler<FolderUploadFilePartRequest, FileDetailsResult> _resumableUploadFilePartHandler;
        private readonly IRequestResultConverter _resultConverter;
        private readonly IApiLinkBuilder _linkBuilder;

        public FolderContentController(
            
            IRequestHandler<FolderContentRequest, GetFolderContentResult> folderContentQuery,
            IRequestHandler<FolderAddRequest, FolderDetailsResult> addFolderHandler,
            IRequestHandler<GetSubfilesListRequest, GetSubfilesListResult> subfilesQuery,
            IRequestHandler<GetSubfoldersListRequest, GetSubfoldersListResult> subfoldersQuery,
            IFileUploadRequestHandler<FolderRequest, ResumableFileUploadResult> resumableUploadFileInitHandler,
            IResumableFileUploadRequestHandler<FolderUploadFilePartRequest, FileDetailsResult> resumableUploadFilePartHandler,
            IBufferlessContentProvider bufferlessContentProvider,
            IFileUploadRequestHandler<FolderRequest, FileDetailsResult> folderFileUploadHandler,
            IApiLinkBuilder linkBuilder,
            IRequestResultConverter resultConverter)
        {
            _folderContentQuery = folderContentQuery;
            _addFolderHandler = addFolderHandler;
            _subfilesQuery = subfilesQuery;
            _subfoldersQuery = subfoldersQuery;
            _resumableUploadFileInitHandler = resumableUploadFileInitHandler;
            _resumableUploadFilePartHandler = resumableUploadFilePartHandler;
            _bufferlessContentProvider = bufferlessContentProvider;
            _folderFileUploadHandler = folderFileUploadHandler;
            _linkBuilder = linkBuilder;
            _resultConverter = resultConverter;
        }

        [Route("{Id}/files", Name = "FolderUploadFile")]
        [ResponseType(typeof(ResumableFileUploadModel))]
        [SwaggerResponse(HttpStatusCode.Created, Type = typeof(FileDetailsModel))]
        [TransferErrorResponse((HttpStatusCode) 422)]
        [HttpPost]
        public async Task<IHttpActionResult> UploadFile([FromUri] FolderUploadFileRequest request)
        {
            // A non-multipart body is rejected with a validation error before any handler runs,
            // and that error goes through the same converter as handler results.
            var content = _bufferlessContentProvider.GetContent(Request);
            if (!content.IsMimeMultipartContent())
            {
                var errorResult = new HasErrorResult();
                errorResult.SetError(ErrorType.Validation, "Invalid content type.");
                return _resultConverter.Convert(this, errorResult, r => r, model => Created(string.Empty, model));
            }

            // The upload type is matched case-insensitively, so "Resumable" also starts a session.
            // Any other value falls through to the whole-file upload below.
            if (request.UploadType.Equals("resumable", StringComparison.OrdinalIgnoreCase))

            {
                
                // ReadAsMultipartAsync drives this provider, which is bound to the init handler.
                // The outcome is read from that handler with GetResult, so GetResult must come
                // after the read completes.
                var resumpleUploadStreamProvider = new FileUploadMultipartStreamProvider<FolderUploadFileRequest, ResumableFileUploadResult>(
                    request, _resumableUploadFileInitHandler);
                try
                {
                    await content.ReadAsMultipartAsync(resumpleUploadStreamProvider);
                    var addFileResult = _resumableUploadFileInitHandler.GetResult();
                    return _resultConverter.Convert(this, addFileResult,
                        r => Mapper.Map<ResumableFileUploadDto, ResumableFileUploadModel>(r
                            .ResumableFileUpload),
                        model => Ok(model));
                }
                catch (Exception ex)
                {
                    // Any exception from reading or converting becomes a validation error carrying
                    // the exception message, returned as a result instead of being thrown to the
                    // host.
                    var errorResult = new ResumableFileUploadResult();
                    errorResult.SetError(ErrorType.Validation, $"Error processing request: {ex.Message}");
                    return _resultConverter.Convert(this, errorResult,
                        r => Mapper.Map<ResumableFileUploadDto, ResumableFileUploadModel>(r
                            .ResumableFileUpload),
                        model => Ok(model));
                }
            }

            // A whole-file upload answers 201 Created with an empty location and the mapped file
            // details.
            var streamProvider =
                new FileUploadMultipartStreamProvider<FolderUploadFileRequest, FileDetailsResult>(request,
                    _folderFileUploadHandler);
            try {

                await content.ReadAsMultipartAsync(streamProvider);
                    var uploadResult = _folderFileUploadHandler.GetResult();
                    return _resultConverter.Convert(this, uploadResult,
                        r => Mapper.Map<FileDto, FileDetailsModel>(r
                            .File),
                        model => Created(string.Empty, model));
                
                }
            
            catch (Exception ex)
            {
                // As in the resumable branch, failures are turned into a validation result rather
                // than propagated.
                var errorResult = new FileDetailsResult();
                errorResult.SetError(ErrorType.Validation, $"Error processing request: {ex.Message}");
                return _resultConverter.Convert(this, errorResult,
                    r => Mapper.Map<FileDto, FileDetailsModel>(r
                        .File),
                    model => Created(string.Empty, model));
            }
        }

        [Route("{Id}/files", Name = "FolderUploadFilePart")]
        [ApiExplorerSettings(IgnoreApi = true)]
        [HttpPut]
        public async Task<IHttpActionResult> UploadFilePart([FromUri] FolderUploadFilePartRequest request)
        {
            // The optional X-File-Hash header supplies the chunk's hash. Only the first value is
            // used, and the field is left unset when the header is absent.
            if (Request.Headers.TryGetValues("X-File-Hash", out var hashValues))
            {
                request.FileHash = hashValues.First();
            }

            var content = _bufferlessContentProvider.GetContent(Request);

            // Content-Length, when present, becomes the chunk size, e.g. a 1 MiB chunk gives
            // 1048576.
            if (content.Headers.ContentLength != null)
            {
                request.ChunkSize = content.Headers.ContentLength.Value;
            }

            // A header such as "bytes 0-1048575/5242880" parses to From 0, To 1048575, Length
            // 5242880. If parsing fails, TryParse yields null and UploadRange is set to null.
            if (content.Headers.TryGetValues("Content-Range", out var rangeValues))
            {
                ContentRangeHeaderValue.TryParse(rangeValues.First(), out var result);
                request.UploadRange = result;
            }

            // The handler chooses where the chunk goes. Stream.Null means there is nothing to
            // write, so the copy is skipped. The using block closes the stream before the scan
            // runs.
            using (var stream = _resumableUploadFilePartHandler.GetUploadStream(request))
            {
                if (stream != Stream.Null)
                {
                    await Request.Content.CopyToAsync(stream);
                }
            }

            // The scan runs after every chunk, including chunks that did not complete the file.
            await _resumableUploadFilePartHandler.ScanAsync();

            var addFileResult = _resumableUploadFilePartHandler.GetResult();

            // A null File means the session still expects more data, so the reply is status 308.
            // Once the last chunk completes the file, the reply is 201 Created with the file
            // model.
            return addFileResult.File == null
                ? _resultConverter.Convert(this, addFileResult,
                    r => r,
                    r => new ResponseMessageResult(Request.CreateResponse((HttpStatusCode) 308)))
                : _resultConverter.Convert(this, addFileResult,
                    r => Mapper.Map<FileDto, FileDetailsModel>(r
                        .File),
                    model => Created(string.Empty, model)
                );
        }

        /// <summary>
        /// Both GetFilesInFolder overloads are told apart only by their routes, "content" and
        /// "files". ConvertPaged picks the collection from the result and maps each item.
        /// </summary>
        [Route("{Id}/content", Name = "Content")]
        [ResponseType(typeof(PagedModel<FolderContentItemModel>))]
        [HttpGet]
        public IHttpActionResult GetFilesInFolder([FromUri] FolderContentRequest request)
        {
            var result = _folderContentQuery.Handle(request);
            return _resultConverter.ConvertPaged(this, result, f => f.Content,
                Mapper.Map<FolderContentItemDto, FolderContentItemModel>
            );
        }

        /// <summary>
        /// This GET shares the "{Id}/files" template with the POST and PUT uploads, and the HTTP
        /// verb selects the action.
        /// </summary>
        [Route("{Id}/files", Name = "Subfiles")]
        [ResponseType(typeof(PagedModel<SimpleFileResourceModel>))]
        [HttpGet]
        public IHttpActionResult GetFilesInFolder([FromUri] GetSubfilesListRequest request)
        {
            var result = _subfilesQuery.Handle(request);
            return _resultConverter.ConvertPaged(this, result, f => f.Files,
                Mapper.Map<FileDto, SimpleFileResourceModel>);
        }

        [Route("{folderId}/files/{fileId}", Name = "SubfileDetails")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.Found)]
        [HttpGet]
        public IHttpActionResult GetFileInFolderDetails(int folderId, string fileId)
        {
            // Details are not served here. The client is redirected to the FilesController Get
            // link built for the file id.
            var location =
                _linkBuilder.GetLink<FilesController>(c => c.Get(new FileRequest(fileId)));
            return Redirect(location);
        }

        [Route("{folderId}/files/{fileId}/download", Name = "SubfileDownload")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.Found)]
        [TransferErrorResponse((HttpStatusCode) 422)]
        [HttpGet]
        public IHttpActionResult DownloadFileInFolder(int folderId, string fileId)
        {
            // Downloads are delegated the same way, by redirecting to the FilesController Download
            // link for the file id.
            var location =
                _linkBuilder.GetLink<FilesController>(c => c.Download(new FileRequest(fileId)));
            return Redirect(location);
        }

        [Route("{Id}/subfolders", Name = "Subfolders")]
        [ResponseType(typeof(PagedModel<SimpleFolderModel>))]
        [HttpGet]
        public IHttpActionResult GetSubFoldersInFolder([FromUri] GetSubfoldersListRequest request)
        {
            // Subfolders are returned as a paged model, each folder mapped to SimpleFolderModel.
            var result = _subfoldersQuery.Handle(request);
            return _resultConverter.ConvertPaged(this, result, r => r.Folders,
                Mapper.Map<SimpleFolderModel>);
        }

        /// <summary>
        /// With no verb attribute, Web API's naming convention maps this Post method to HTTP POST.
        /// </summary>
        [Route("{Id}/subfolders", Name = "FolderAdd")]
        [ResponseType(typeof(FolderDetailsModel))]
        public IHttpActionResult Post(int Id, AddFolderModel body)
        {
            // The parent id is set first, then the body's fields are mapped onto that same
            // request, and Mapper.Map returns the filled destination.
            var request = new FolderAddRequest(Id);
            request = Mapper.Map(body, request);
            // On success the new folder is mapped to FolderDetailsModel and returned as 201
            // Created with an empty location.
            var result = _addFolderHandler.Handle(request);
            return _resultConverter.Convert(this, result,
                r => Mapper.Map<FolderDetailsModel>(r.Folder),
                model => Created(string.Empty, model));
        }

        [Route("{parentId}/subfolders/{subfolderId}", Name = "SubfolderDetails")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.Found)]
        [HttpGet]
        public IHttpActionResult GetSubFolderDetails(int parentId, int subfolderId)
        {
            // Subfolder details are served by FoldersController; this action answers only with a
            // redirect built for the subfolder id.
            var location =
                _linkBuilder.GetLink<FoldersController>(fc => fc.Get(new FolderRequest(subfolderId)));
            return Redirect(location);
        }

        [Route("{parentId}/subfolders/{subfolderId}", Name = "SubfolderDelete")]
        [SwaggerResponseRemoveDefaults]
        [SwaggerResponse(HttpStatusCode.Found)]
        [HttpDelete]
        public IHttpActionResult DeleteSubFolder(int parentId, int subfolderId)
        {
            // Deletion is also a redirect, pointing at the FoldersController Delete link for the
            // subfolder id, so the client must issue the follow-up request itself.
            var location =
                _linkBuilder.GetLink<FoldersController>(fc => fc.Delete(new FolderRequest(subfolderId)));
            return Redirect(location);
        }
    }
}

/*
 * Exposes package operations over versioned HTTP routes. Each action turns the incoming request
 * into a handler request, passes it to one injected handler, and gives the result to the shared
 * result converter. Along with the result it passes an AutoMapper projection that builds the
 * response model from the package data. Creating a package is split by package type between the
 * save handler and the send handler, while reading, listing, patching and requirement lookup each
 * have their own handler. Attachment upload is not processed here: it resolves the folder upload
 * route through the link builder and transfers the current request there.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Requirements;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;
using ValvoVex.DMZ.WebApi.Infrastructure.Swagger;
using ValvoVex.DMZ.WebApi.Models.Files;
using ValvoVex.DMZ.WebApi.Models.Packages;
using Microsoft.Web.Http;
using Swagger.Net.Annotations;
using System.Net;
using System.Web;
using System.Web.Http;
using System.Web.Http.Description;
using ValvoVex.DMZ.WebApi.Models.Collection;
using AutoMapper;
using System;

namespace ValvoVex.DMZ.WebApi.Controllers
{
  /// <summary>
  /// Web API for sending Packages
  /// </summary>
  [ApiVersion("1.0")]
  [RoutePrefix("api/v{version:apiVersion}/packages")]
  [TransferErrorResponse(HttpStatusCode.InternalServerError)]
  [TransferErrorResponse(HttpStatusCode.Forbidden)]
  public class PackagesController : ApiController
  {
    /// <summary>
    /// Each handler field serves exactly one action below, so replacing a handler changes only the
    /// route that uses it.
    /// </summary>
    private readonly IRequestHandler<PackageSendRequest, PackageDetailsResult> _sendPackageHandler;
    private readonly IRequestHandler<PackageSaveRequest, PackageDetailsResult> _savePackageHandler;
    private readonly IRequestHandler<PackageRequest, HasErrorResult> _packageDeleteHandler;
    private readonly IRequestHandler<PackageActionRequest, PackageDetailsResult> _packageDetailsQuery;
    private readonly IRequestHandler<UpdatePackageRequest, PackageDetailsResult> _packageUpdateHandler;
    private readonly IRequestHandler<PackageListRequest, PackageListResult> _packageListQuery;
    private readonly IRequestHandler<PackageRequirementsRequest, PackageRequirementsResult> _packageRequirementsHandler;
    private readonly IApiLinkBuilder _linkBuilder;
    private readonly IRequestHandler<AttachmentRequest, HasErrorResult> _attachmentDeleteHandler;
    private readonly IRequestResultConverter _resultConverter;
    
    /// <summary>
    /// PackagesController cosntructor
    /// </summary>
    /// <param name="resultConverter"></param>
    /// <param name="sendPackageHandler"></param>
    /// <param name="packageDeleteHandler"></param>
    /// <param name="packageDetailsQuery"></param>
    /// <param name="attachmentDeleteHandler"></param>
    /// <param name="linkBuilder"></param>
    /// <param name="packageUpdateHandler"></param>
    /// <param name="savePackageHandler"></param>
	/// <param name="packageListQuery"></param>
	/// <param name="packageRequirementsHandler"></param>
	public PackagesController(IRequestResultConverter resultConverter,
      IRequestHandler<PackageSendRequest, PackageDetailsResult> sendPackageHandler,
      IRequestHandler<PackageRequest, HasErrorResult> packageDeleteHandler,
      IRequestHandler<PackageActionRequest, PackageDetailsResult> packageDetailsQuery,
      IRequestHandler<AttachmentRequest, HasErrorResult> attachmentDeleteHandler,
      IApiLinkBuilder linkBuilder,
      IRequestHandler<UpdatePackageRequest, PackageDetailsResult> packageUpdateHandler,
      IRequestHandler<PackageSaveRequest, PackageDetailsResult> savePackageHandler,
	  IRequestHandler<PackageListRequest, PackageListResult> packageListQuery,
	  IRequestHandler<PackageRequirementsRequest, PackageRequirementsResult> packageRequirementsHandler)
    {
      _resultConverter = resultConverter;
      _sendPackageHandler = sendPackageHandler;
      _packageDeleteHandler = packageDeleteHandler;
      _packageDetailsQuery = packageDetailsQuery;
      _attachmentDeleteHandler = attachmentDeleteHandler;
      _linkBuilder = linkBuilder;
      _savePackageHandler = savePackageHandler;
      _packageListQuery = packageListQuery;
      _packageRequirementsHandler = packageRequirementsHandler;
      _packageUpdateHandler = packageUpdateHandler;
    }

    /// <summary>
    /// Creates a package from the body, either storing it or sending it, depending on the body's
    /// Type.
    /// </summary>
    [Route("", Name = "SaveOrSendPackage")]
    [ResponseType(typeof(PackageDetailsModel))]
    public IHttpActionResult Post(CreatePackageRequestModel body)
    {
      PackageDetailsResult result;

      // Saved and Draft go to the save handler, while Package and any other value fall through to
      // the send handler, so an unlisted type is sent rather than rejected.
      switch (body.Type)
      {
        case PackageType.Saved:
        case PackageType.Draft:
          var saveRequest = new PackageSaveRequest();
          // Mapping into a freshly constructed request leaves any fields the map does not set at
          // that request type's defaults.
          saveRequest = Mapper.Map<CreatePackageRequestModel, PackageSaveRequest>(body, saveRequest);
          result = _savePackageHandler.Handle(saveRequest);
          break;
        case PackageType.Package:
        default:
          var sendRequest = new PackageSendRequest();
          sendRequest = Mapper.Map<CreatePackageRequestModel, PackageSendRequest>(body, sendRequest);
          result = _sendPackageHandler.Handle(sendRequest);
          break;
      }

      // On success the final callback wraps the mapped model in a 201 Created response whose
      // location is the empty string instead of a link to the new package.
      return _resultConverter.Convert<PackageDetailsResult, PackageDetailsModel>(this, result,
        r => Mapper.Map<PackageDto, PackageDetailsModel>(r.Package),
        model => Created(string.Empty, model));
    }

    /// <summary>
    /// The route's Id segment and any query values are bound into a PackageActionRequest through
    /// FromUri, and that object is passed to the details handler unchanged.
    /// </summary>
    [Route("{Id}", Name = "PackageDetails")]
    [ResponseType(typeof(PackageDetailsModel))]
    public IHttpActionResult Get([FromUri] PackageActionRequest request)
    {
      var result = _packageDetailsQuery.Handle(request);
      return _resultConverter.Convert<PackageDetailsResult, PackageDetailsModel>(this, result,
        r => Mapper.Map<PackageDto, PackageDetailsModel>(r.Package));
    }

    /// <summary>
    /// Binds paging or filter values from the query string into the request, and the converter
    /// pages the result.
    /// </summary>
    [Route("", Name = "Packages")]
    [ResponseType(typeof(PagedModel<SimplePackageModel>))]
    public IHttpActionResult Get([FromUri]PackageListRequest request)
    {
      var result = _packageListQuery.Handle(request);
      // ConvertPaged is given a selector that picks the package collection out of the result and a
      // per-item map, producing the paged SimplePackageModel response.
      return _resultConverter.ConvertPaged(this, result,
        r => r.Packages,
        Mapper.Map<PackageDto, SimplePackageModel>);
    }

    /// <summary>
    /// Returns void because the response comes from the folder upload action the request is
    /// transferred to, whose created file details are documented through the Swagger attributes.
    /// </summary>
    [HttpPost]
    [Route("attachments", Name = "UploadAttachment")]
    [SwaggerResponseRemoveDefaults]
    [SwaggerResponse(HttpStatusCode.Created, Type = typeof(FileDetailsModel))]
    [TransferErrorResponse((HttpStatusCode)422)]
    public void UploadFile()
    {
      // The expression names the folder upload action so the link builder can produce its URI.
      var foldersControllerUri = _linkBuilder.GetLink<FolderContentController>(c => 
        c.UploadFile(new FolderUploadFileRequest(0)));

      // Only the path of the built link is used, so host and query are dropped. The second
      // argument keeps the posted form, including the uploaded file, for the transferred request.
      HttpContext.Current.Server.TransferRequest(
        foldersControllerUri.AbsolutePath,
        true);
    }

    [HttpPatch]
    [Route("{Id}", Name = "PackageUpdate")]
    [ResponseType(typeof(SimplePackageModel))]
    public IHttpActionResult Patch(string Id, [FromBody] PackagePatchModel body)
    {
      // Maps the patch body into a new update request first and then sets Id, so the route value
      // always overrides any Id the mapping produced.
      var request = Mapper.Map<PackagePatchModel, UpdatePackageRequest>(body);
      request.Id = Id;

      var result = _packageUpdateHandler.Handle(request);

      // The response uses the smaller SimplePackageModel even though the handler returns full
      // package details.
      return _resultConverter.Convert<PackageDetailsResult, SimplePackageModel>(this, result,
        r => Mapper.Map<PackageDto, SimplePackageModel>(r.Package));
    }

    /// <summary>
    /// Takes no input: each call sends a new, empty requirements request and maps the returned
    /// requirements to the response model.
    /// </summary>
    [HttpGet]
    [Route("requirements", Name = "PackageRequirements")]
    [ResponseType(typeof(PackageRequirementsModel))]
    public IHttpActionResult Get()
    {
      var request = new PackageRequirementsRequest();
      var result = _packageRequirementsHandler.Handle(request);

      return _resultConverter.Convert<PackageRequirementsResult, PackageRequirementsModel>(this, result,
        r => Mapper.Map<PackageRequirementsDto, PackageRequirementsModel>(r.PackageRequirements));
    }
  }
}

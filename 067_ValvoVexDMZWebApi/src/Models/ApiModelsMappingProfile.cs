/*
 * Declares the AutoMapper profile that converts between the Web API's request and response models
 * and the application layer's DTOs and request objects. The constructor calls one private method
 * per area, and each registers its CreateMap pairs. Most outbound maps (DTO to model) end with
 * RegisterEncodedStringValueTransformer, and several also run AddContextData after member mapping.
 * Inbound maps (model to request) often leave Id-like members unmapped and rename or reshape
 * fields that do not match by name.
 */
using AutoMapper;
using System;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders.Content;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Logs;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Requirements;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Settings.Miscellaneous.Aging;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia.Models;
using ValvoVex.DMZ.WebApi.Models.Contacts;
using ValvoVex.DMZ.WebApi.Models.Files;
using ValvoVex.DMZ.WebApi.Models.Folders;
using ValvoVex.DMZ.WebApi.Models.Groups;
using ValvoVex.DMZ.WebApi.Models.Logs;
using ValvoVex.DMZ.WebApi.Models.Mailboxes;
using ValvoVex.DMZ.WebApi.Models.Organizations;
using ValvoVex.DMZ.WebApi.Models.Organizations.KeyManagement;
using ValvoVex.DMZ.WebApi.Models.Packages;
using ValvoVex.DMZ.WebApi.Models.PublicLinks;
using ValvoVex.DMZ.WebApi.Models.Reports;
using ValvoVex.DMZ.WebApi.Models.Settings.Miscellaneous.Aging;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.Password;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.WebApi.Models.Settings.Security.UserAuth;
using ValvoVex.DMZ.WebApi.Models.TransferStatus;
using ValvoVex.DMZ.WebApi.Models.Users;

namespace ValvoVex.DMZ.WebApi.Models
{
    /// <summary>
    /// AutoMapper reads every CreateMap registered in the constructor when the configuration that
    /// includes this profile is built; the private methods only group those registrations by area.
    /// </summary>
    public class ApiModelsMappingProfile : Profile
    {
        public ApiModelsMappingProfile()
        {
            ConfigureFoldersControllerMaps();
            ConfigureFilesControllerMaps();
            ConfigureUsersControllerMaps();
            ConfigureGroupsControllerMaps();
            ConfigureTransferStatusControllerMaps();
            ConfigurePackageControllerMaps();
            ConfigureContactsControllerMaps();
            ConfigureOrganizationMaps();
            ConfigureSettingsMaps();
            ConfigureLogsMaps();
            ConfigureReportsMaps();
        }

        private void ConfigureReportsMaps()
        {
            // Two destination shapes come from the same ReportDto, so callers choose the summary
            // or the detailed model by the destination type they request.
            CreateMap<ReportDto, SimpleReportModel>().RegisterEncodedStringValueTransformer();
            CreateMap<ReportDto, ReportDetailedModel>().RegisterEncodedStringValueTransformer();
        }

        private void ConfigureLogsMaps()
        {
            CreateMap<LogDto, SimpleLogModel>().RegisterEncodedStringValueTransformer();

            CreateMap<LogDto, LogDetailsModel>().RegisterEncodedStringValueTransformer();
        }

        private void ConfigurePackageControllerMaps()
        {
            // The request carries only attachment identifiers, so each attachment model is reduced
            // to its Id. For example, attachments with Ids 5 and 9 become the array [5, 9].
            CreateMap<CreatePackageRequestModel, PackageSendRequest>().ForMember(r => r.Attachments, r => r.MapFrom(dto => dto.Attachments.Select(a => a.Id).ToArray()));

            // The model's MailboxId becomes the request's SourceMailboxId; the other members of
            // MovePackageRequest are matched by name.
            CreateMap<PackageMovePatchModel, MovePackageRequest>().ForMember(r => r.SourceMailboxId, mce => mce.MapFrom(dto => dto.MailboxId));

            CreateMap<PackagePatchModel, UpdatePackageRequest>();

            // The names cross over here: the model's PackageId fills the request's Id, and the
            // model's Id fills MailboxId. A convention-only map would put the wrong value in each.
            CreateMap<PackageMailboxActionModel, PackageActionRequest>().ForMember(r => r.Id, mce => mce.MapFrom(dto => dto.PackageId)).ForMember(r => r.MailboxId, mce => mce.MapFrom(dto => dto.Id));

            CreateMap<PackageDto, PackageDetailsModel>().RegisterEncodedStringValueTransformer();

            CreateMap<PackageDto, SimplePackageModel>().RegisterEncodedStringValueTransformer();

            CreateMap<MailboxDto, MailboxModel>().RegisterEncodedStringValueTransformer();

            CreateMap<PackageClassificationType, SimplePackageClassificationTypeModel>().RegisterEncodedStringValueTransformer();

            // IncludeBase makes this map reuse the member configuration of the simple
            // classification map, and then adds the transformer for the extra members.
            CreateMap<PackageClassificationType, PackageClassificationTypeModel>().IncludeBase<PackageClassificationType, SimplePackageClassificationTypeModel>().RegisterEncodedStringValueTransformer();

            // The nested ClassificationTypeRequirements object is flattened onto two top-level
            // members of the model. Its other members are matched by name.
            CreateMap<PackageRequirementsDto, PackageRequirementsModel>()
                .ForMember(
                    p => p.ClassificationTypes,
                    mce => mce.MapFrom(dto => dto.ClassificationTypeRequirements.ClassificationTypes))
                .ForMember(
                    p => p.IsClassificationFieldRequired,
                    mce => mce.MapFrom(dto => dto.ClassificationTypeRequirements.IsClassificationFieldRequired))
                .RegisterEncodedStringValueTransformer();
        }

        private void ConfigureContactsControllerMaps()
        {
            CreateMap<ContactDto, ContactModel>().RegisterEncodedStringValueTransformer();

            // Id is left unmapped, so the request keeps its default Id unless something sets it
            // after mapping.
            CreateMap<ContactUpdateModel, ContactUpdateRequest>().ForMember(r => r.Id, mce => mce.Ignore());
        }

        private void ConfigureOrganizationMaps()
        {
            // One OrgInfoDto feeds three response shapes (simple, public and detailed). Each gets
            // the string transformer on its own.
            CreateMap<OrgInfoDto, SimpleOrgModel>().RegisterEncodedStringValueTransformer();

            CreateMap<OrgInfoDto, PublicOrgModel>().RegisterEncodedStringValueTransformer();

            CreateMap<OrgInfoDto, OrgDetailedModel>().RegisterEncodedStringValueTransformer();

            CreateMap<OrgAddModel, OrgAddRequest>();

            CreateMap<OrgPatchModel, UpdateOrgRequest>();

            CreateMap<OrgUiConfigurationModel, OrgUpdateUiConfigurationRequest>();

            // The UI configuration, max user count, package access and password reset pairs map in
            // both directions. The DTO-to-model side has no string transformer applied.
            CreateMap<OrgUiConfigurationDto, OrgUiConfigurationModel>();

            CreateMap<OrgMaxUserCountsModel, OrgUpdateMaxUserCountsRequest>();

            CreateMap<OrgMaxUserCountsDto, OrgMaxUserCountsModel>();

            CreateMap<OrgPackageAccessUpdateModel, OrgUpdatePackageAccessRequest>();

            CreateMap<OrgAdminPackageAccessSettingsDto, OrgPackageAccessModel>();

            CreateMap<OrgAdminPasswordResetSettingsModel, OrgUpdateAdminPasswordResetSettingsRequest>();

            CreateMap<OrgAdminPasswordResetSettingsDto, OrgAdminPasswordResetSettingsModel>();

            // OrgId is ignored on both key rotation requests. The mapped request keeps its default
            // OrgId, and the model values cannot fill it.
            CreateMap<BeginKeyRotationModel, BeginKeyRotationRequest>()
                .ForMember(f => f.OrgId, m => m.Ignore());

            CreateMap<SetRotationScheduleModel, SetRotationScheduleRequest>()
                .ForMember(f => f.OrgId, m => m.Ignore());
        }
        private void ConfigureSettingsMaps()
        {
            // Every settings map, including the inbound password aging add map, applies the string
            // transformer.
            CreateMap<RemoteAccessRuleDto, RemoteAccessRuleModel>().RegisterEncodedStringValueTransformer();

            CreateMap<ExpirationPolicyDto, ExpirationPolicyModel>().RegisterEncodedStringValueTransformer();
            CreateMap<ExpirationPolicyDto, SimpleExpirationPolicyModel>().RegisterEncodedStringValueTransformer();
            CreateMap<UserClassExpirationPolicyDto, UserClassExpirationPolicyModel>().RegisterEncodedStringValueTransformer();

            CreateMap<PasswordPermissionsDto, PasswordPermissionsModel>().RegisterEncodedStringValueTransformer();

            CreateMap<LogsSettingsDto, LogsSettingsModel>().RegisterEncodedStringValueTransformer();

            // The transformer is registered here on a model-to-request map, unlike the other
            // inbound maps in this profile, which have none.
            CreateMap<PasswordAgingPolicyAddModel, PasswordAgingPolicyAddRequest>().RegisterEncodedStringValueTransformer();
            CreateMap<PasswordAgingPolicyDto, PasswordAgingPolicyModel>().RegisterEncodedStringValueTransformer();
            CreateMap<PasswordAgingPolicyDto, SimplePasswordAgingPolicyModel>().RegisterEncodedStringValueTransformer();
        }



        private void ConfigureFoldersControllerMaps()
        {
            // AfterMap runs once the members are copied, so AddContextData sees a model that is
            // already filled in from the DTO.
            CreateMap<FolderDto, SimpleFolderModel>()
                .AfterMap((dto, model) => model.AddContextData(dto)).RegisterEncodedStringValueTransformer();

            // The DTO's abbreviated notification fields are renamed onto the model's longer member
            // names. Any other member is matched by name.
            CreateMap<FolderDto, FolderDetailsModel>()
                .ForMember(model => model.UploadNotificationConfirmationType, mci => mci.MapFrom(dto => dto.NoteUpConfirmType))
                .ForMember(model => model.UploadNotificationConfirmationTime, mci => mci.MapFrom(dto => dto.NoteUpConfirmTime))
                .ForMember(model => model.NewFileNotificationType, mci => mci.MapFrom(dto => dto.NoteNewFileType))
                .ForMember(model => model.NewFileNotificationTime, mci => mci.MapFrom(dto => dto.NoteNewFileTime))
                .ForMember(model => model.DeliveryRecepientNotificationType, mci => mci.MapFrom(dto => dto.NoteDelRcpType))
                .AfterMap((dto, model) => model.AddContextData(dto))
                .RegisterEncodedStringValueTransformer();

            // The add request's Id is ignored, so it keeps its default and is not taken from the
            // incoming model.
            CreateMap<AddFolderModel, FolderAddRequest>().ForMember(r => r.Id, mce => mce.Ignore());

            CreateMap<UpdateFolderAclEntryRequestModel, UpdateFolderAclRequest>();
            // Two models map to SetFolderAclsRequest. This one relies on name matching only, while
            // the Set and Put request models below rename Id and Type.
            CreateMap<FolderAclEntryModel, SetFolderAclsRequest>();
            CreateMap<FolderAclEntry, FolderAclEntryResourceModel>().RegisterEncodedStringValueTransformer();

            // The source type is an interface, so any object implementing IFolderAclPermissions
            // can be mapped through this single registration.
            CreateMap<IFolderAclPermissions, FolderAclPermissionsModel>();

            // Id is ignored, so the folder identity never comes from the patch body. DoNotValidate
            // tells AutoMapper's configuration validation not to flag OverPostedData, a source
            // member that has no destination.
            CreateMap<FolderPatchModel, UpdateFolderRequest>()
                .ForMember(r => r.Id, mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData, mci => mci.DoNotValidate());
            

            // The request model's Id and Type become EntityId and EntityType, and FolderId is left
            // unmapped. The Put and Delete maps that follow use the same three rules.
            CreateMap<SetFolderAclEntryRequestModel, SetFolderAclsRequest>()
                .ForMember(f => f.EntityId, m => m.MapFrom(f => f.Id))
                .ForMember(f => f.EntityType, m => m.MapFrom(f => f.Type))
                .ForMember(r => r.FolderId, mci => mci.Ignore());

            CreateMap<PutFolderAclEntryRequestModel, SetFolderAclsRequest>()
                .ForMember(f => f.EntityId, m => m.MapFrom(f => f.Id))
                .ForMember(f => f.EntityType, m => m.MapFrom(f => f.Type))
                .ForMember(r => r.FolderId, mci => mci.Ignore());
            

            CreateMap<DeleteFolderAclEntryRequestModel, DeleteFolderAclsRequest>()
                .ForMember(f => f.EntityId, m => m.MapFrom(f => f.Id))
                .ForMember(f => f.EntityType, m => m.MapFrom(f => f.Type))
                .ForMember(r => r.FolderId, mci => mci.Ignore());

            CreateMap<FolderContentItemDto, FolderContentItemModel>().RegisterEncodedStringValueTransformer();


            // Each folder settings update map follows the patch pattern: Id is ignored and
            // OverPostedData is excluded from source-member validation.
            CreateMap<UpdateFolderCharacterRestrictionsModel, UpdateFolderCharacterRestrictionsRequest>()
                .ForMember(r => r.Id, mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData, mci => mci.DoNotValidate());

            CreateMap<UpdateFolderNotificationSettingsModel, UpdateFolderNotificationSettingsRequest>()
                .ForMember(r => r.Id, mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData, mci => mci.DoNotValidate());

            CreateMap<UpdateFolderFileMasksSettingsModel, UpdateFolderFileMasksRequest>()
                .ForMember(r => r.Id, mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData, mci => mci.DoNotValidate());

            CreateMap<UpdateFolderMaintenanceSettingsModel, UpdateFolderMaintenanceRequest>()
                .ForMember(r => r.Id, mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData, mci => mci.DoNotValidate());

            CreateMap<UpdateFolderMiscellaneousSettingsModel, UpdateFolderMiscellaneousRequest>()
                .ForMember(r => r.Id, mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData, mci => mci.DoNotValidate());

        }



        private void ConfigureFilesControllerMaps()
        {
            // This is the only map in the files group that runs from a model to FileDto. The two
            // maps after it run the other way.
            CreateMap<SimpleFileModel, FileDto>();
            CreateMap<FileDto, SimpleFileResourceModel>()
                .AfterMap((dto, model) => model.AddContextData(dto)).RegisterEncodedStringValueTransformer();

            // The DTO's UploadUserRealname becomes UploadUserFullName. AddContextData runs after
            // the members are mapped, just as it does for the simple file resource.
            CreateMap<FileDto, FileDetailsModel>()
                .ForMember(model => model.UploadUserFullName, mci => mci.MapFrom(dto => dto.UploadUserRealname))
                .AfterMap((dto, model) => model.AddContextData(dto)).RegisterEncodedStringValueTransformer();

            // This is the same patch pattern as for folders. Id is never taken from the body, and
            // OverPostedData is ignored by validation.
            CreateMap<FilePatchModel, UpdateFileRequest>()
                .ForMember(r => r.Id,
                    mci => mci.Ignore())
                .ForSourceMember(m => m.OverPostedData,
                    mci => mci.DoNotValidate());

            CreateMap<FileSetIsNewForUserModel, SetIsNewForUserRequest>();
            CreateMap<CreateFilePublicLinkModel, CreateFilePublicLinkRequest>();
        }

        private void ConfigureUsersControllerMaps()
        {
            CreateMap<AddUserModel, UserAddRequest>();

            CreateMap<UserPatchModel, UpdateUserRequest>()
                .ForMember(
                    r => r.Id,
                    mci => mci.Ignore())
                .ForSourceMember(
                    m => m.OverPostedData,
                    mci => mci.DoNotValidate());

            // FullName comes from Realname and Status from StatusEnum, so the model exposes the
            // enum rather than any raw status field.
            CreateMap<UserDto, SimpleUserModel>()
                .ForMember(
                    model => model.FullName,
                    mci => mci.MapFrom(dto => dto.Realname))
                .ForMember(model => model.Status,
                    mci => mci.MapFrom(dto => dto.StatusEnum))
                .AfterMap((dto, model) => model.AddContextData(dto)).RegisterEncodedStringValueTransformer();

            // IncludeBase brings in the simple user map's FullName, Status and AfterMap rules. The
            // members below are added on top of them.
            CreateMap<UserDto, UserDetailsModel>().IncludeBase<UserDto, SimpleUserModel>()
                .ForMember(
                    model => model.EmailFormat,
                    mci => mci.MapFrom(dto => dto.EmailFormatEnum))
                .ForMember(model => model.DisplaySettings,
                    mci =>
                        mci.MapFrom(
                            fa =>
                                new DisplaySettingsModel
                                {
                                    FileListPageSize = fa.FileListLength,
                                    LiveViewPageSize = fa.LiveViewListLength,
                                    UserListPageSize = fa.UserListLength
                                }))
                .ForMember(model => model.AuthMethod,
                    mci => mci.MapFrom(dto => dto.AuthMethodEnum))
                .ForMember(
                    model => model.ReceivesNotification,
                    mci => mci.MapFrom(dto => dto.ReceivesNotificationEnum))
                .ForMember(model => model.ForceChangePassword,
                    mci => mci.MapFrom(dto => dto.MustChangePassword == null ? null : (bool?)(dto.MustChangePassword == 1)))
                .ForMember(model => model.FolderQuota,
                    mci => mci.MapFrom(dto => dto.Quota))
                .RegisterEncodedStringValueTransformer();
        }

        private void ConfigureGroupsControllerMaps()
        {
            // Groups need only the DTO-to-model map with the string transformer.
            CreateMap<GroupDto, GroupModel>().RegisterEncodedStringValueTransformer();
        }

        private void ConfigureTransferStatusControllerMaps()
        {
            CreateMap<TransferStatusDto, TransferStatusModel>()
                .ForMember(model => model.IntegrityVerified, mci => mci.MapFrom(dto => (dto.TransferStatus == TransferStatusEnum.Complete || dto.TransferStatus == TransferStatusEnum.Undefined) ? dto.IntegrityVerified : (bool?)null))
                .RegisterEncodedStringValueTransformer();
        }
    }
}

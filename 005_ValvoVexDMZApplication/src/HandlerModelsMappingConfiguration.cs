/*
 * Registers AutoMapper maps that turn server-side SIL records, report rows, transfer-status Thrift
 * messages and organization keys into the application's request and DTO types. The constructor
 * runs one registration helper per area. Most maps rename members and convert numbers, flags,
 * enums and dates along the way. Some maps feed others: a SILFolder or SILFile becomes a FolderDto
 * or FileDto, which the content-item maps can then turn into a FolderContentItemDto. The recipient
 * and status-entry maps supply the element conversions for collections inside the package and
 * status-list maps.
 */
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Files.Enum;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Content;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Reports;
using ValvoVex.XferStatusServer.StatusApi;
using System;
using System.ComponentModel;

namespace ValvoVex.DMZ.Application
{
    /// <summary>
    /// Any destination member not configured here is filled by AutoMapper's own name matching, so
    /// renaming a member on either side can change or stop its mapping.
    /// </summary>
    public class HandlerModelsMappingConfiguration : Profile
    {
        /// <summary>
        /// AutoMapper resolves maps when the configuration is built, not while CreateMap runs, so
        /// the order of these calls does not decide which nested map a collection member uses.
        /// </summary>
        public HandlerModelsMappingConfiguration()
        {
            SilMsgInfoToPackageDto();
            SilFileToFileDto();
            SilFolderToFolderDto();
            FolderDtoToFolderContentItemDto();
            FileDtoToFolderContentItemDto();
            StatusThriftResponseToStatusListResponse();
            StatusListRequestToThriftRequest();
            OrgKeyToOrgKeyDto();
            ReportMapper();
        }

        /// <summary>
        /// Builds two maps from ReportBase that differ on purpose. The add-request map passes
        /// free-text fields through SILUtility.XHTMLClean with true. The DTO map copies those
        /// fields as stored and parses the stamp and option dates.
        /// </summary>
        private void ReportMapper()
        {
            // Title, the CSV delimiter and quote mark, and the six Custom_* query parts are
            // cleaned. Enums, schedule, folder and threshold values are copied unchanged.
            // ShowQuery and OverwriteExistingFile are integers in ReportBase, so
            // SILUtility.IntToBool turns them into the request's booleans.
            CreateMap<ReportBase, ReportAddRequest>()
                .ForMember(r => r.Title, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.ReportTitle, true)))
                .ForMember(r => r.Category, m => m.MapFrom(reportBase => reportBase.ReportCategory))
                .ForMember(r => r.SaveAsFile, m => m.MapFrom(reportBase => reportBase.SaveAsFile))
                .ForMember(r => r.Type, m => m.MapFrom(reportBase => reportBase.ReportType))
                .ForMember(r => r.OutputFormat, m => m.MapFrom(reportBase => reportBase.OutputFormat))
                .ForMember(r => r.ShowQuery, m => m.MapFrom(reportBase => SILUtility.IntToBool(reportBase.ShowQuery)))
                .ForMember(r => r.CSVDelimiter, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.CSV_Delimiter, true)))
                .ForMember(r => r.CSVQuoteMark, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.CSV_QuoteMark, true)))
                .ForMember(r => r.CSVEscapeFormulaPrefix, m => m.MapFrom(reportBase => reportBase.CSV_EscapeFormulaPrefix))
                .ForMember(r => r.Schedule, m => m.MapFrom(reportBase => reportBase.Schedule))
                .ForMember(r => r.CustomTables, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.Custom_Tables, true)))
                .ForMember(r => r.CustomCriteria, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.Custom_Criteria, true)))
                .ForMember(r => r.CustomFields, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.Custom_Fields, true)))
                .ForMember(r => r.CustomGrouping, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.Custom_Grouping, true)))
                .ForMember(r => r.CustomLimit, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.Custom_Limit, true)))
                .ForMember(r => r.CustomOrder, m => m.MapFrom(reportBase => SILUtility.XHTMLClean(reportBase.Custom_Order, true)))
                .ForMember(r => r.OverwriteExistingFile, m => m.MapFrom(reportBase => SILUtility.IntToBool(reportBase.OverwriteExistingFile)))
                .ForMember(r => r.SaveInFolder, m => m.MapFrom(reportBase => reportBase.SaveInFolder))
                .ForMember(r => r.OptionAttemptThreshold, m => m.MapFrom(reportBase => reportBase.Option_AttemptThreshold))
                .ForMember(r => r.OptionSizeUnits, m => m.MapFrom(reportBase => reportBase.Option_SizeUnits))
                .ForMember(r => r.OptionUsernameThreshold, m => m.MapFrom(reportBase => reportBase.Option_UsernameThreshold))
                .ForMember(r => r.OptionIPThreshold, m => m.MapFrom(reportBase => reportBase.Option_IPThreshold));

            // CreateStamp, Option_StartDate and Option_EndDate are strings in ReportBase. They go
            // through GetReportDate, so text that will not parse yields a null date rather than
            // making the whole report mapping fail.
            CreateMap<ReportBase, ReportDto>()
                .ForMember(r => r.Id, m => m.MapFrom(reportBase => reportBase.ID))
                .ForMember(r => r.OrgId, m => m.MapFrom(reportBase => reportBase.OrgID))
                .ForMember(r => r.CreateUsername, m => m.MapFrom(reportBase => reportBase.CreateUsername))
                .ForMember(r => r.CreateStamp, m => m.MapFrom(reportBase => GetReportDate(reportBase.CreateStamp)))
                .ForMember(r => r.Category, m => m.MapFrom(reportBase => reportBase.ReportCategory))
                .ForMember(r => r.SaveAsFile, m => m.MapFrom(reportBase => reportBase.SaveAsFile))
                .ForMember(r => r.Title, m => m.MapFrom(reportBase => reportBase.ReportTitle))
                .ForMember(r => r.Type, m => m.MapFrom(reportBase => reportBase.ReportType))
                .ForMember(r => r.OutputFormat, m => m.MapFrom(reportBase => reportBase.OutputFormat))
                .ForMember(r => r.ShowQuery, m => m.MapFrom(reportBase => SILUtility.IntToBool(reportBase.ShowQuery)))
                .ForMember(r => r.CSVDelimiter, m => m.MapFrom(reportBase => reportBase.CSV_Delimiter))
                .ForMember(r => r.CSVQuoteMark, m => m.MapFrom(reportBase => reportBase.CSV_QuoteMark))
                .ForMember(r => r.CSVEscapeFormulaPrefix, m => m.MapFrom(reportBase => reportBase.CSV_EscapeFormulaPrefix))
                .ForMember(r => r.Schedule, m => m.MapFrom(reportBase => reportBase.Schedule))
                .ForMember(r => r.CustomTables, m => m.MapFrom(reportBase => reportBase.Custom_Tables))
                .ForMember(r => r.CustomCriteria, m => m.MapFrom(reportBase => reportBase.Custom_Criteria))
                .ForMember(r => r.CustomFields, m => m.MapFrom(reportBase => reportBase.Custom_Fields))
                .ForMember(r => r.CustomGrouping, m => m.MapFrom(reportBase => reportBase.Custom_Grouping))
                .ForMember(r => r.CustomLimit, m => m.MapFrom(reportBase => reportBase.Custom_Limit))
                .ForMember(r => r.CustomOrder, m => m.MapFrom(reportBase => reportBase.Custom_Order))
                .ForMember(r => r.OverwriteExistingFile, m => m.MapFrom(reportBase => SILUtility.IntToBool(reportBase.OverwriteExistingFile)))
                .ForMember(r => r.SaveInFolder, m => m.MapFrom(reportBase => reportBase.SaveInFolder))
                .ForMember(r => r.OptionAttemptThreshold, m => m.MapFrom(reportBase => reportBase.Option_AttemptThreshold))
                .ForMember(r => r.OptionSizeUnits, m => m.MapFrom(reportBase => reportBase.Option_SizeUnits))
                .ForMember(r => r.OptionUsernameThreshold, m => m.MapFrom(reportBase => reportBase.Option_UsernameThreshold))
                .ForMember(r => r.OptionIPThreshold, m => m.MapFrom(reportBase => reportBase.Option_IPThreshold))
                .ForMember(r => r.OptionStartDate, m => m.MapFrom(reportBase => GetReportDate(reportBase.Option_StartDate)))
                .ForMember(r => r.OptionEndDate, m => m.MapFrom(reportBase => GetReportDate(reportBase.Option_EndDate)));

        }

        /// <summary>
        /// Turns stored date text into a nullable DateTime. The result is null whenever parsing
        /// fails, including for null or empty input.
        /// </summary>
        private DateTime? GetReportDate(string date)
        {
            // This TryParse overload uses the current thread culture, so the same stored text may
            // parse differently, or not at all, on hosts with different culture settings.
            if (DateTime.TryParse(date, out var reportDate))
            {
                return reportDate;
            }

            return null;
        }

        /// <summary>
        /// Maps a server message and its recipients into the package DTO and recipient model.
        /// </summary>
        private void SilMsgInfoToPackageDto()
        {
            // Type is always set to PackageType.ServerReceived, whatever the source holds.
            // ToRecipients splits RecipientsString on commas without trimming. For example, "a,b"
            // gives ["a","b"], "a, b" keeps " b" with its space, and "a,,b" yields an empty middle
            // entry. A null or whitespace-only string gives an empty array.
            CreateMap<SILMsgInfo, PackageDto>()
                .ForMember(f => f.Sender, m => m.MapFrom(silFile => silFile.From))
                .ForMember(f => f.SendStamp, m => m.MapFrom(silFile => silFile.TimeStamp))
                .ForMember(f => f.Recipients, m => m.MapFrom(silFile => silFile.Recipients))
                .ForMember(f => f.Attachments, m => m.MapFrom(silFile => silFile.Attachments))
                .ForMember(f => f.Type, m => m.MapFrom(silFile => PackageType.ServerReceived))
                .ForMember(f => f.MaxAttachDownloads, m => m.MapFrom(silFile => silFile.MaxDownloads))
                .ForMember(f => f.ExpirationHours, m => m.MapFrom(silFile => silFile.ExpireAfter))
                .ForMember(f => f.ToRecipients, m => m.MapFrom(silFile => string.IsNullOrWhiteSpace(silFile.RecipientsString) ? new string[] { } : silFile.RecipientsString.Split(',')));

            // Role and Type go through the helper methods below. An unknown role or recipient
            // subclass throws there, and AutoMapper reports that as a mapping exception for the
            // whole package.
            CreateMap<SILMsgRecipient, Recipient>()
                .ForMember(f => f.Identifier, m => m.MapFrom(silFile => silFile.ID))
                .ForMember(f => f.Role, m => m.MapFrom(silFile => MsgRecipientRoleToRecipientRole(silFile.Role)))
                .ForMember(f => f.Type, m => m.MapFrom(silFile => GetMsgRecipientType(silFile)));
        }

        private void SilFileToFileDto()
        {
            // The integer type IDs are cast straight to FileTypeEnum. C# enum casts do not
            // validate, so an ID with no matching member passes through as an undefined enum
            // value.
            CreateMap<SILFile, FileDto>()
                .ForMember(f => f.OriginalFileType, m => m.MapFrom(silFile => (FileTypeEnum)silFile.OriginalFileTypeID))
                .ForMember(f => f.CurrentFileType, m => m.MapFrom(silFile => (FileTypeEnum)silFile.CurrentFileTypeID))
                .ForMember(f => f.Size, m => m.MapFrom(silFile => silFile.FileSize));
        }

        private void SilFolderToFolderDto()
        {
            // The reminder and notification types are cast to enums without validation, as in the
            // file map. The Convert.ToInt32 and Convert.ToInt64 calls return 0 for null and throw
            // OverflowException for out-of-range values. Only exactly 1 counts as true for
            // AllowFileOverwrite and EnforceUniqueFilenames, so 0, 2 or -1 all give false.
            // Permission is built fresh from Relationship on every mapping.
            CreateMap<SILFolder, FolderDto>()
                .ForMember(f => f.OrgId, m => m.MapFrom(silFolder => silFolder.InstID))
                .ForMember(f => f.NoteUpConfirmType, m => m.MapFrom(silFolder => (NotificationTypeEnum)silFolder.SenderReminderType))
                .ForMember(f => f.NoteNewFileType, m => m.MapFrom(silFolder => (NotificationTypeEnum)silFolder.RecipientReminderType))
                .ForMember(f => f.NoteDelRcpType, m => m.MapFrom(silFolder => (DeliveryRecipientNotificationTypeEnum)silFolder.PostUploadNotificationType))
                .ForMember(f => f.CleanTimeDays, m => m.MapFrom(silFolder => Convert.ToInt32(silFolder.CleanTime)))
                .ForMember(f => f.SubfolderCleanTime, m => m.MapFrom(silFolder => Convert.ToInt32(silFolder.SubfolderCleanTime)))
                .ForMember(f => f.NoteUpConfirmTime, m => m.MapFrom(silFolder => Convert.ToInt32(silFolder.SenderReminderTime)))
                .ForMember(f => f.NoteNewFileTime, m => m.MapFrom(silFolder => Convert.ToInt32(silFolder.RecipientReminderTime)))
                .ForMember(f => f.ResponseTime, m => m.MapFrom(silFolder => Convert.ToInt32(silFolder.ResponseTime)))
                .ForMember(f => f.NewTime, m => m.MapFrom(silFolder => Convert.ToInt32(silFolder.NewTime)))
                .ForMember(f => f.Quota, m => m.MapFrom(silFolder => Convert.ToInt64(silFolder.Quota)))
                .ForMember(f => f.AllowFileOverwrite, m => m.MapFrom(silFolder => silFolder.AllowFileOverwrite == 1))
                .ForMember(f => f.EnforceUniqueFilenames, m => m.MapFrom(silFolder => silFolder.EnforceUniqueFilenames == 1))
                .ForMember(f => f.LastContentChangeTime, m => m.MapFrom(silFolder => silFolder.LastContentActivityStamp))
                .ForMember(f => f.Permission, m => m.MapFrom(silFolder => new SilFolderPermission(silFolder.Relationship)));
        }

        private void FolderDtoToFolderContentItemDto()
        {
            // Folder items take their update time from the last content change. This differs from
            // file items, which use the upload stamp.
            CreateMap<FolderDto, FolderContentItemDto>()
                .ForMember(c => c.LastUpdateTime, m => m.MapFrom(f => f.LastContentChangeTime))
                .AfterMap((s, d) =>
                {
                    d.Type = ContentItemTypeEnum.Folder;
                });
        }

        private void FileDtoToFolderContentItemDto()
        {
            // A file's FolderID becomes its ParentId, so both kinds of content item carry the same
            // shape.
            CreateMap<FileDto, FolderContentItemDto>()
                .ForMember(c => c.LastUpdateTime, m => m.MapFrom(f => f.UploadStamp))
                .ForMember(f => f.ParentId, m => m.MapFrom(f => f.FolderID))
                .AfterMap((s, d) =>
                {
                    d.Type = ContentItemTypeEnum.File;
                });
        }

        private void StatusListRequestToThriftRequest()
        {
            // Builds the outgoing Thrift request. The nullable period fields are required values
            // there, so a missing period is sent as default(T) (zero for a numeric period) rather
            // than left unset.
            CreateMap<GetTransferStatusListRequest, XferStatusRequest>()
                .ForMember(
                    f => f.UserRealName,
                    m => m.MapFrom(t => t.UserFullName))
                .ForMember(
                    f => f.RecentlyCompletedPeriod,
                    m => m.MapFrom(t => t.RecentlyCompletedPeriod.GetValueOrDefault())
                )
                .ForMember(
                    f => f.StatusDistributionPeriod,
                    m => m.MapFrom(t => t.StatusDistributionPeriod.GetValueOrDefault())
                );
        }

        private void StatusThriftResponseToStatusListResponse()
        {
            // TransferStatuses is converted element by element through the
            // XferStatusThrift-to-TransferStatusDto map below.
            CreateMap<XferStatusResponse, GetTransferStatusListResult>()
                .ForMember(
                    f => f.TransferStatuses,
                    m => m.MapFrom(t => t.Statuses)
                );

            // Times arrive as the long produced by DateTime.ToBinary, and FromBinary restores them
            // along with their DateTimeKind. For TimeEnded and TotalBytes, -1 marks "not yet
            // known" and becomes null; for example, TotalBytes -1 gives null while 0 stays 0.
            // TimeStarted is converted with no sentinel check.
            CreateMap<XferStatusThrift, TransferStatusDto>()
                .ForMember(
                    f => f.TimeStarted,
                    m => m.MapFrom(t => DateTime.FromBinary(t.TimeStarted))
                )
                .ForMember(
                    f => f.UserFullName,
                    m => m.MapFrom(t => t.UserRealName)
                )
                .ForMember(
                    f => f.TimeEnded,
                    m => m.MapFrom(t => t.TimeEnded == -1 ? (DateTime?)null : DateTime.FromBinary(t.TimeEnded))
                )
                .ForMember(
                    f => f.TotalBytes,
                    m => m.MapFrom(t => t.TotalBytes == -1 ? (long?)null : t.TotalBytes)
                );

            // The source member is named SortField_, so name matching alone would not pair it with
            // SortFieldDto.SortField.
            CreateMap<SortField, SortFieldDto>()
                .ForMember(
                    f => f.SortField,
                    m => m.MapFrom(t =>
                        t
                            .SortField_
                    )
                );
        }

        private void OrgKeyToOrgKeyDto()
        {
            // The DTO takes the string forms of the key's id and value.
            CreateMap<OrgKey, OrgKeyDto>()
                .ForMember(f => f.Id, m => m.MapFrom(t => t.IdString))
                .ForMember(f => f.Key, m => m.MapFrom(t => t.KeyString));
        }

        /// <summary>
        /// Translates message roles one-to-one. The default case throws
        /// InvalidEnumArgumentException with no message, so any role added to MsgRecipientRole
        /// fails here until a case is added.
        /// </summary>
        private RecipientRole MsgRecipientRoleToRecipientRole(MsgRecipientRole role)
        {
            switch (role)
            {
                case MsgRecipientRole.To:
                    return RecipientRole.To;
                case MsgRecipientRole.Cc:
                    return RecipientRole.Cc;
                case MsgRecipientRole.Bcc:
                    return RecipientRole.Bcc;
                default:
                    throw new InvalidEnumArgumentException();
            }
        }

        /// <summary>
        /// Picks the recipient type from the runtime subclass. The first matching case wins, which
        /// matters only if one of these classes derives from another. Type patterns never match
        /// null, so a null recipient, like any other subclass, reaches the default and throws.
        /// </summary>
        private RecipientType GetMsgRecipientType(SILMsgRecipient recipient)
        {
            switch (recipient)
            {
                case SILUserMsgRecipient _:
                    return RecipientType.User;
                case SILUnregMsgRecipient _:
                    return RecipientType.UnRegistered;
                case SILGroupMsgRecipient _:
                    return RecipientType.Group;
                default:
                    throw new InvalidEnumArgumentException();
            }
        }
    }
}

/*
 * Maps audit-log action codes to short text keys. Nine public nested enums, one per area, each
 * hold their codes in their own thousand block (File 1001 up, Folder 2001, Org 3001, Message 4001,
 * Scheme 5001, Security 6001, Sys 7001, User 8001, Group 9001), and each attributed member carries
 * its key in LogActionString. The static constructor reads those attributes once, by reflection,
 * into a dictionary keyed by the boxed enum value. GetActionString looks keys up in that
 * dictionary, and GetActionsDelimString joins the keys of several values into a quoted, delimited
 * list. The per-area Get...ActionsDelimString methods pass every value of one enum to that join.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;

namespace ValvoVex.DMZ.Core {

	/// <summary>
	/// Every member is static, and each lookup reads the two tables built by the static
	/// constructor; nothing in the class writes to them afterwards.
	/// </summary>
	public sealed class AuditLogActions {

		/// <summary>
		/// Every public enum nested directly in this class; EnumIsLogAction tests an argument's
		/// type against this list.
		/// </summary>
		private static List<Type> actionenumtypes;
		/// <summary>
		/// One key per distinct code, keyed by the boxed enum value. Boxed enum equality compares
		/// type as well as number, so File.Delete (1005) and Folder.Delete (2008) are separate
		/// entries. An alias such as File.Preview finds the same entry as File.View, because both
		/// box to File 1015.
		/// </summary>
		private static Dictionary<Enum, string> actionstrings;
		
		/// <summary>
		/// Runs once, before the first use of any member. If it throws, for example on a value with
		/// no key, the class can't be used at all: every later access throws
		/// TypeInitializationException.
		/// </summary>
		static AuditLogActions() {
			LogActionStringAttribute actionstring;

			// find all the Enum types that are inside this class
			actionenumtypes = new List<Type>();
			// GetNestedTypes with no flags returns only public nested types, so an enum must be
			// public to be picked up. Any public enum added here becomes a log-action type, and
			// each of its values needs a key.
			foreach(Type TypeObj in typeof(AuditLogActions).GetNestedTypes()) {
				if (TypeObj.IsEnum) {
					actionenumtypes.Add(TypeObj);
				}
			}

			// get all the values in all the enum types and associated string values
			actionstrings = new Dictionary<Enum, string>();
			foreach (Type TypeObj in actionenumtypes) {
				// For File, code 1014 comes up five times (Upload, UploadFile, File_Add, Receive,
				// XferFromUser), and only the first pass adds an entry.
				foreach (Enum EnumValue in Enum.GetValues(TypeObj)) {
					// A code that has a second name (a name callers use for the same action) is
					// listed once per name; its key is taken once.
					if (actionstrings.ContainsKey(EnumValue)) continue;
					// The key is read from whichever name of the code carries LogActionString; a
					// code none of whose names has it makes the next line throw. Every member,
					// including the obsolete ones, must keep the attribute.
					actionstring = TypeObj.GetFields(BindingFlags.Public | BindingFlags.Static)
						.Where(f => EnumValue.Equals(f.GetValue(null)))
						.Select(f => (LogActionStringAttribute)Attribute.GetCustomAttribute(f, typeof(LogActionStringAttribute)))
						.FirstOrDefault(a => a != null);
					// Dictionary.Add throws on a repeated key, which the ContainsKey check at the
					// top of the loop prevents. Traced for File 1015: the fields View and Preview
					// both equal it, only View has the attribute, so the entry stored is
					// file_view.
					actionstrings.Add(EnumValue, actionstring.ActionString);
				}
			}
		}

		/// <summary>
		/// True when the value's runtime type is one of the nested enums, whatever its number.
		/// (File)9999 therefore counts as a log action even though GetActionString returns an empty
		/// string for it. A null argument throws NullReferenceException at GetType.
		/// </summary>
		public static bool
		EnumIsLogAction(Enum EnumValue) {
			return actionenumtypes.Contains(EnumValue.GetType());
		}
		
		/// <summary>
		/// Returns the key, or an empty string for a value with no entry. That covers an enum from
		/// outside this class and an undefined number cast to one of these enums, and the result
		/// doesn't tell those cases apart. Dictionary rejects null keys, so a null argument throws
		/// ArgumentNullException.
		/// </summary>
		public static string
		GetActionString(Enum EnumValue) {
			if (actionstrings.ContainsKey(EnumValue)) {
				return actionstrings[EnumValue];
			} else {
				return string.Empty;
			}
		}

		/// <summary>
		/// Joins the keys of the given values, wrapping each in QuoteChar. Values with no key are
		/// dropped without leaving an empty slot, so (",", "'", File.Upload, (File)9999, File.View)
		/// gives 'file_upload','file_view'. Passing no values, or none with a key, gives an empty
		/// string. Duplicates are kept: File.Upload and File.Receive each add 'file_upload'.
		/// </summary>
		public static string
		GetActionsDelimString(string Delimiter, string QuoteChar, params Enum[] EnumValues) {
			StringBuilder ReturnStringBuilder = new StringBuilder();

			string ActionString;
			foreach (Enum EnumValue in EnumValues) {
				ActionString = GetActionString(EnumValue);
				if (!string.IsNullOrEmpty(ActionString)) {
					// The delimiter goes before every entry except the first, detected by the
					// builder already holding text. This works because every entry written is
					// non-empty, which the check above ensures.
					if(ReturnStringBuilder.Length > 0) ReturnStringBuilder.Append(Delimiter);
					// A null QuoteChar counts as empty in string concatenation, which gives bare
					// keys.
					ReturnStringBuilder.Append(QuoteChar + ActionString + QuoteChar);
				}
			}
			return ReturnStringBuilder.ToString();
		}

		/// <summary>
		/// Lists every key of one enum. A type that isn't an enum makes Enum.GetValues throw
		/// ArgumentException.
		/// </summary>
		private static string
		GetEnumDelimValueString(Type EnumType, string Delimiter, string QuoteChar) {
			List<Enum> EnumList = new List<Enum>();
			// Enum.GetValues returns members in ascending numeric order, so the joined list runs
			// in code order. For File it runs from file_addasattch (1001) to file_tokenstore
			// (1024). Obsolete members are included; a code with a second name is listed once.
			foreach (Enum EnumValue in Enum.GetValues(EnumType)) {
				// List.Contains compares with Equals, so aliases drop out here. Without this check
				// GetActionsDelimString would repeat a key once per name, writing 'file_upload'
				// five times for File.
				if (!EnumList.Contains(EnumValue)) EnumList.Add(EnumValue);
			}
			return GetActionsDelimString(Delimiter, QuoteChar, EnumList.ToArray());
		}

		/// <summary>
		/// Gives every File key, quoted with single quotes and comma-separated by default. Like the
		/// wrappers below, it rebuilds the string from the static table on each call.
		/// </summary>
		public static string GetFileActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(File), Delimiter, QuoteChar);
		}

		/// <summary>
		/// Gives 22 keys, from folder_add to folder_xcharset.
		/// </summary>
		public static string GetFolderActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Folder), Delimiter, QuoteChar);
		}

		/// <summary>
		/// Groups by enum, not by key prefix, so inst_ keys that belong to Sys codes are not in
		/// this list.
		/// </summary>
		public static string GetOrgActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Org), Delimiter, QuoteChar);
		}

		public static string GetMessageActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Message), Delimiter, QuoteChar);
		}

		/// <summary>
		/// With the defaults this returns
		/// 'scheme_add','scheme_rename','scheme_update','scheme_delete'. With Delimiter "|" and
		/// QuoteChar "" it returns scheme_add|scheme_rename|scheme_update|scheme_delete.
		/// </summary>
		public static string GetSchemeActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Scheme), Delimiter, QuoteChar);
		}

		/// <summary>
		/// Gives 13 keys, from sec_checklog to sec_noticeaccept. The three alias names add nothing
		/// because they share codes 6007 and 6009.
		/// </summary>
		public static string GetSecurityActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Security), Delimiter, QuoteChar);
		}

		/// <summary>
		/// Includes the Sys keys with inst_ and debug_ prefixes and noop, since the list follows
		/// the enum rather than the key text.
		/// </summary>
		public static string GetSysActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Sys), Delimiter, QuoteChar);
		}
		
		/// <summary>
		/// Gives 58 keys, for codes 8001 to 8058, including the obsolete user_xssh and the two
		/// usrrst_ keys.
		/// </summary>
		public static string GetUserActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(User), Delimiter, QuoteChar);
		}

		/// <summary>
		/// Gives 22 keys with both user_ and usrgrp_ prefixes, including the obsolete user_rengrp.
		/// </summary>
		public static string GetGroupActionsDelimString(string Delimiter = ",", string QuoteChar = "'") {
			return GetEnumDelimValueString(typeof(Group), Delimiter, QuoteChar);
		}

		/// <summary>
		/// File actions, codes 1001 to 1024. Every key in these enums is 16 characters or fewer.
		/// </summary>
		public enum File {
			/// <summary>
			/// The lookup tables hold each member's number and attribute text, so renaming a member
			/// leaves its logged key unchanged, while changing its number or its key changes what
			/// is logged.
			/// </summary>
			[LogActionString("file_addasattch")]
			AddAsAttachment = 1001,
			[LogActionString("file_cleardlp")]
			ClearDLPTags = 1002,
			[LogActionString("file_copyto")]
			CopyTo = 1003,
			[LogActionString("file_copyfrom")]
			CopyFrom = 1004,
			[LogActionString("file_delete")]
			Delete = 1005,
			/// <summary>
			/// Purge and Delete have separate keys, file_deleteID and file_delete.
			/// </summary>
			[LogActionString("file_deleteID")]
			Purge = 1006,
			[LogActionString("file_download")]
			Download = 1007,
			[LogActionString("file_dlhashchk")]
			DownloadHashCheck = 1008,
			[LogActionString("file_mknew")]
			MarkAsNew = 1009,
			[LogActionString("file_mknotnew")]
			MarkAsNotNew = 1010,
			[LogActionString("file_moveto")]
			MoveTo = 1011,
			[LogActionString("file_movefrom")]
			MoveFrom = 1012,
			[LogActionString("file_rename")]
			Rename = 1013,
			[LogActionString("file_upload")]
			Upload = 1014,
			[LogActionString("file_view")]
			View = 1015,
			[LogActionString("file_webpost")]
			SubmitWebpost = 1016,
			[LogActionString("file_sendMDN")]
			SendMDN = 1017,
			[LogActionString("file_sentemail")]
			SendEmailNotificiation = 1018,
			[LogActionString("file_avfail")]
			AVServerError = 1019,
			[LogActionString("file_listdownlds")]
			ListDownloads = 1020,
			[LogActionString("file_plinkcreate")]
			PublicLinkCreate = 1021,
			[LogActionString("file_plinkedit")]
			PublicLinkEdit = 1022,
			[LogActionString("file_plinkdelete")]
			PublicLinkDelete = 1023,
			[LogActionString("file_tokenstore")]
			TokenStore = 1024,

			// Other names that callers use for the same actions.
			UploadFile = Upload,
			/// <summary>
			/// File_Add maps to Upload and File_Remove to Delete, so File_Remove logs file_delete,
			/// not Purge's file_deleteID.
			/// </summary>
			File_Add = Upload,
			File_Remove = Delete,
			/// <summary>
			/// Three names share SendEmailNotificiation's code 1018, and all of them log
			/// file_sentemail. Enum.ToString on 1018 may return any of the four names, so compare
			/// values rather than names.
			/// </summary>
			UploadNotifySent = SendEmailNotificiation,
			FileDeliveredToRecipient = SendEmailNotificiation,
			Email_Send = SendEmailNotificiation,
			/// <summary>
			/// Preview logs the same file_view key as View, and the entry doesn't show which name
			/// was used.
			/// </summary>
			Preview = View,
			Receive = Upload,
			WebPosted = SubmitWebpost,
			/// <summary>
			/// The transfer names map by direction: XferFromUser to Upload (1014) and XferToUser to
			/// Download (1007).
			/// </summary>
			XferFromUser = Upload,
			XferToUser = Download
		}

		/// <summary>
		/// Codes 2001 to 2022, with no aliases and no obsolete members. The folder_x keys here all
		/// belong to Change members.
		/// </summary>
		public enum Folder {
			[LogActionString("folder_add")]
			Add = 2001,
			[LogActionString("folder_addvirt")]
			AddVirtual = 2002,
			[LogActionString("folder_addgrp")]
			AddGroupPermission = 2003,
			[LogActionString("folder_adduser")]
			AddUserPermission = 2004,
			[LogActionString("folder_chown")]
			ChangeOwnership = 2005,
			[LogActionString("folder_copyfrom")]
			CopyFrom = 2006,
			[LogActionString("folder_copyto")]
			CopyTo = 2007,
			[LogActionString("folder_delete")]
			Delete = 2008,
			[LogActionString("folder_purge")]
			Purge = 2009,
			[LogActionString("folder_delgrp")]
			DeleteGroupPermission = 2010,
			[LogActionString("folder_deluser")]
			DeleteUserPermission = 2011,
			[LogActionString("folder_emailnote")]
			SendEmailNotification = 2012,
			[LogActionString("folder_movefrom")]
			MoveFrom = 2013,
			[LogActionString("folder_moveto")]
			MoveTo = 2014,
			[LogActionString("folder_xinherit")]
			ChangeParentInheritRights = 2015,
			[LogActionString("folder_xkeys")]
			ChangeKeys = 2016,
			[LogActionString("folder_xvtarget")]
			ChangeVFolderTarget = 2017,
			[LogActionString("folder_xmasks")]
			ChangeFilemasks = 2018,
			/// <summary>
			/// ChangeSingleSetting and ChangeSettings have keys that differ only by a trailing s
			/// (folder_xsetting and folder_xsettings), and they are separate entries. Group and Org
			/// use the same pair.
			/// </summary>
			[LogActionString("folder_xsetting")]
			ChangeSingleSetting = 2019,
			[LogActionString("folder_xsettings")]
			ChangeSettings = 2020,
			[LogActionString("folder_xhidehist")]
			ChangeHideHistory = 2021,
			[LogActionString("folder_xcharset")]
			ChangeFileFolderNameRestrictions = 2022
		}

		/// <summary>
		/// Codes 9001 to 9022. The group add and delete keys and the address-book keys use the
		/// user_ prefix (as does the obsolete 9014), and the rest use usrgrp_. The Group list still
		/// returns them all, because the list follows the enum.
		/// </summary>
		public enum Group {
			[LogActionString("user_addgrp")]
			Add = 9001,
			[LogActionString("user_addgrpaddr")]
			AddAddressBookEntry = 9002,
			[LogActionString("user_delgrp")]
			Delete = 9003,
			[LogActionString("user_delgrpaddr")]
			DeleteAddressBookEntry = 9004,
			[LogActionString("usrgrp_mbradd")]
			AddMember = 9005,
			[LogActionString("usrgrp_mbradded")]
			MemberAdded = 9006,
			[LogActionString("usrgrp_mbrdel")]
			RemoveMember = 9007,
			[LogActionString("usrgrp_mbrdeled")]
			MemberRemoved = 9008,
			[LogActionString("usrgrp_mbrmkga")]
			MemberMakeAdmin = 9009,
			[LogActionString("usrgrp_mbrrmga")]
			MemberMakeNotAdmin = 9010,
			[LogActionString("usrgrp_noteadd")]
			AddCustomNotification = 9011,
			[LogActionString("usrgrp_noterem")]
			RemoveCustomNotification = 9012,
			[LogActionString("usrgrp_rename")]
			Rename = 9013,
			/// <summary>
			/// Obsolete members stay in both tables because reflection reads them like any other
			/// member; code that names Rename_NOTUSED gets a compiler warning from the attribute.
			/// Its key, user_rengrp, is distinct from Rename's usrgrp_rename.
			/// </summary>
			[Obsolete]
			[LogActionString("user_rengrp")]
			Rename_NOTUSED = 9014,
			[LogActionString("usrgrp_xdetails")]
			ChangeDetails = 9015,
			[LogActionString("usrgrp_xdispprof")]
			ChangeDisplayProfile = 9016,
			[LogActionString("usrgrp_xgasets")]
			ChangeGroupAdminSettings = 9017,
			[LogActionString("usrgrp_xlogo")]
			ChangeLogo = 9018,
			[LogActionString("usrgrp_xmemsets")]
			ChangeMemberSettings = 9019,
			[LogActionString("usrgrp_xmotd")]
			ChangeAnnouncement = 9020,
			[LogActionString("usrgrp_xsetting")]
			ChangeSingleSetting = 9021,
			[LogActionString("usrgrp_xsettings")]
			ChangeSettings = 9022
		}

		/// <summary>
		/// Message actions, codes 4001 to 4008.
		/// </summary>
		public enum Message {
			/// <summary>
			/// Message and Org both have members named UpdateCScanNames and
			/// UpdateCScanTreatmentsSet. They are different codes (4007 and 4008 here, 3184 and
			/// 3188 in Org) with msg_ and org_ keys.
			/// </summary>
			[LogActionString("msg_post")]
			Post = 4001,
			[LogActionString("msg_read")]
			Read = 4002,
			[LogActionString("msg_recall")]
			Recall = 4003,
			[LogActionString("msg_attchfile")]
			AttachFile = 4004,
			[LogActionString("msg_cleardlp")]
			ClearMessageDLPTags = 4005,
			[LogActionString("msg_clrattchdlp")]
			ClearAttachmentDLPTags = 4006,
			[LogActionString("msg_xcscannames")]
			UpdateCScanNames = 4007,
			[LogActionString("msg_xcscantreat")]
			UpdateCScanTreatmentsSet = 4008
		}

		/// <summary>
		/// Organisation actions, codes 3001 to 3188. Keys use the inst_ prefix up to 3170 and org_
		/// from 3171. Both sets are returned by GetOrgActionsDelimString.
		/// </summary>
		public enum Org {
			/// <summary>
			/// Six members are marked Obsolete: codes 3062, 3064, 3084, 3127, 3147 and 3149.
			/// </summary>
			[LogActionString("inst_acceptcert")]
			AcceptUserCert = 3001,
			[LogActionString("inst_add")]
			Add = 3002,
			[LogActionString("inst_delete")]
			Delete = 3003,
			[LogActionString("inst_addauthsrc")]
			AddAuthSource = 3004,
			[LogActionString("inst_enblauthsrc")]
			EnableAuthSource = 3005,
			[LogActionString("inst_delauthsrc")]
			DeleteAuthSource = 3006,
			[LogActionString("inst_addcert")]
			AddCert = 3007,
			[LogActionString("inst_delcert")]
			DeleteCert = 3008,
			[LogActionString("inst_disprofadd")]
			AddDisplayProfile = 3009,
			[LogActionString("inst_disprofdel")]
			DeleteDisplayProfile = 3010,
			[LogActionString("inst_disprofedit")]
			EditDisplayProfile = 3011,
			[LogActionString("inst_dlprlstadd")]
			AddDLPRuleset = 3012,
			[LogActionString("inst_dlprlstdel")]
			DeleteDLPRuleset = 3013,
			[LogActionString("inst_dlprlstedit")]
			EditDLPRuleset = 3014,
			[LogActionString("inst_dlpruleadd")]
			AddDLPRule = 3015,
			[LogActionString("inst_dlpruledel")]
			DeleteDLPRule = 3016,
			[LogActionString("inst_dlpruleedit")]
			EditDLPRule = 3017,
			[LogActionString("inst_xdlprlsts")]
			ChangeUserClassDefaultDLPRuleset = 3018,
			[LogActionString("inst_exppoladd")]
			AddExpirationPolicy = 3019,
			[LogActionString("inst_exppoldel")]
			DeleteExpirationPolicy = 3020,
			[LogActionString("inst_exppoledit")]
			EditExpirationPolicy = 3021,
			[LogActionString("inst_passpoladd")]
			AddPasswordPolicy = 3022,
			[LogActionString("inst_passpoldel")]
			DeletePasswordPolicy = 3023,
			[LogActionString("inst_passpoledit")]
			EditPasswordPolicy = 3024,
			/// <summary>
			/// ChangeIPLockout logs inst_iplock. Sys.ChangeIPLockoutSettings is a separate code
			/// with its own key, sys_xiplockout.
			/// </summary>
			[LogActionString("inst_iplock")]
			ChangeIPLockout = 3025,
			[LogActionString("inst_notifyadd")]
			AddCustomNotification = 3026,
			[LogActionString("inst_notifyedit")]
			EditCustomNotification = 3027,
			[LogActionString("inst_notifyclone")]
			CloneCustomNotification = 3028,
			[LogActionString("inst_notifydel")]
			DeleteCustomNotification = 3029,
			[LogActionString("inst_reportadd")]
			AddReport = 3030,
			[LogActionString("inst_reportdel")]
			DeleteReport = 3031,
			[LogActionString("inst_reportedit")]
			EditReport = 3032,
			[LogActionString("inst_reportrun")]
			RunReport = 3033,
			[LogActionString("inst_rptruncust")]
			RunCustomReport = 3034,
			[LogActionString("inst_smladdcert")]
			AddSAMLCertificate = 3035,
			[LogActionString("inst_smldelcert")]
			DeleteSAMLCertificate = 3036,
			[LogActionString("inst_smlenblacs")]
			EnableSAMLAssertionConsumerService = 3037,
			[LogActionString("inst_smlordracs")]
			ReorderSAMLAssertionConsumerService = 3038,
			[LogActionString("inst_smlenblslos")]
			EnableSAMLSingleLogoutService = 3039,
			[LogActionString("inst_fedaddidp")]
			AddFederatedIdentityProvider = 3040,
			[LogActionString("inst_feddelidp")]
			DeleteFederatedIdentityProvider = 3041,
			[LogActionString("inst_fedxidp")]
			ChangeFederatedIdentityProvider = 3042,
			[LogActionString("inst_fedxidpsvcs")]
			ChangeFederatedIdentityProviderSAMLServices = 3043,
			[LogActionString("inst_fedxidpusr")]
			ChangeFederatedIdentityProviderUserSettings = 3044,
			[LogActionString("inst_fedxidpgrp")]
			ChangeFederatedIdentityProviderGroupSettings = 3045,
			[LogActionString("inst_fedordidp")]
			ReorderFederatedIdentityProvider = 3046,
			[LogActionString("inst_fedupdidp")]
			UpdateFederatedIdentityProvider = 3047,
			[LogActionString("inst_fedupdsts")]
			UpdateFederatedIdPSecurityTokenService = 3048,
			[LogActionString("inst_xaddrbooks")]
			ChangeAddressBookPolicy = 3049,
			[LogActionString("inst_xantivirus")]
			ChangeAntivirusSettings = 3050,
			[LogActionString("inst_xasgen")]
			ChangeAuthSourceSettings = 3051,
			[LogActionString("inst_xaspriority")]
			ChangeAuthSourcePriority = 3052,
			[LogActionString("inst_xasldaptype")]
			ChangeLDAPAuthSourceType = 3053,
			[LogActionString("inst_xasldapsets")]
			ChangeLDAPAuthSourceSettings = 3054,
			[LogActionString("inst_xasldapuser")]
			ChangeLDAPAuthSourceUserSettings = 3055,
			[LogActionString("inst_xasldapgrp")]
			ChangeLDAPAuthSourceGroupSettings = 3056,
			[LogActionString("inst_xasradsets")]
			ChangeRADIUSAuthSourceSettings = 3057,
			[LogActionString("inst_xasraduser")]
			ChangeRADIUSAuthSourceUserSettings = 3058,
			[LogActionString("inst_xaswstsets")]
			ChangeWSTrustAuthSourceSettings = 3059,
			[LogActionString("inst_xauthmethod")]
			ChangeAuthMethod = 3060,
			[LogActionString("inst_xkeyrotrem")]
			ChangeKeyRotationReminder = 3061,
			[Obsolete]
			[LogActionString("inst_xautoperms")]
			ChangeAutoPermissions_NOTUSED = 3062,
			[LogActionString("inst_xbullet")]
			ChangeBullet = 3063,
			[Obsolete]
			[LogActionString("inst_xcert")]
			ChangeCert_NOTUSED = 3064,
			[LogActionString("inst_xcertparms")]
			ChangeDefaultFTPCertSettings = 3065,
			[LogActionString("inst_xcustheader")]
			ChangeCustomHeader = 3066,
			[LogActionString("inst_xdefault")]
			ChangeDefaultOrg = 3067,
			[LogActionString("inst_xdeffilesrt")]
			ChangeDefaultFileListSort = 3068,
			[LogActionString("inst_xdeffolsets")]
			ChangeDefaultUserDefaultFolderSettings = 3069,
			[LogActionString("inst_xdefmaxatch")]
			ChangeDefaultMaxAttachmentSize = 3070,
			[LogActionString("inst_xdefmultiso")]
			ChangeDefaultUserMultiSignons = 3071,
			[LogActionString("inst_xdefsshpol")]
			ChangeDefaultSSHPolicy = 3072,
			[LogActionString("inst_xdefsshset")]
			ChangeDefaultSSHInterfaceSettings = 3073,
			[LogActionString("inst_xdefftppol")]
			ChangeDefaultFTPPolicy = 3074,
			[LogActionString("inst_xdefftpset")]
			ChangeDefaultFTPInterfaceSettings = 3075,
			[LogActionString("inst_xdefhttppol")]
			ChangeDefaultHTTPPolicy = 3076,
			[LogActionString("inst_xdefhttpset")]
			ChangeDefaultHTTPInterfaceSettings = 3077,
			[LogActionString("inst_xdefmobpol")]
			ChangeDefaultMobileInterfacePolicy = 3078,
			[LogActionString("inst_xdefwizard")]
			ChangeDefaultWizardStatus = 3079,
			[LogActionString("inst_xdisprofs")]
			ChangeUserClassDisplayProfiles = 3080,
			[LogActionString("inst_xexppols")]
			ChangeUserClassDefaultExpirationPolicy = 3081,
			[LogActionString("inst_xpasspols")]
			ChangeUserClassDefaultPasswordPolicy = 3082,
			[LogActionString("inst_xuserexpset")]
			ChangeUserExpirationSettings = 3083,
			[Obsolete]
			[LogActionString("inst_xfoldperms")]
			ChangeFolderPermSettings_NOTUSED = 3084,
			[LogActionString("inst_xgroupsets")]
			ChangeDefaultGroupSettings = 3085,
			[LogActionString("inst_xgrpgasets")]
			ChangeDefaultGroupAdminSettings = 3086,
			[LogActionString("inst_xgrpmemsets")]
			ChangeDefaultGroupMemberSettings = 3087,
			[LogActionString("inst_xholdtank")]
			ChangeHoldingTankSettings = 3088,
			[LogActionString("inst_xhomerel")]
			ChangeHomeFolderPermissions = 3089,
			[LogActionString("inst_xhomesets")]
			ChangeHomeFolderSettings = 3090,
			[LogActionString("inst_xhomenames")]
			ChangeHomeFolderNamingConvention = 3091,
			[LogActionString("inst_xdefhpath")]
			ChangeDefaultHomeFolderPath = 3092,
			[LogActionString("inst_xhostaccess")]
			ChangeHostAccessRule = 3093,
			[LogActionString("inst_xinfo")]
			ChangeInfo = 3094,
			[LogActionString("inst_xpriveren")]
			ChangePriveReningMask = 3095,
			[LogActionString("inst_xrhosthead")]
			ChangeRestrictHostHeader = 3096,
			[LogActionString("inst_xkeyparms")]
			ChangeDefaultSSHKeySettings = 3097,
			[LogActionString("inst_xmailformat")]
			ChangeDefaultEmailFormat = 3098,
			[LogActionString("inst_xmaxlists")]
			ChangeMaxListCounts = 3099,
			[LogActionString("inst_xdispformat")]
			ChangeDisplayFormatting = 3100,
			[LogActionString("inst_xmetaref")]
			ChangeMetaRefresh = 3101,
			[LogActionString("inst_xmotd")]
			ChangeAnnouncement = 3102,
			/// <summary>
			/// Here the key text doesn't track the member name: inst_xmsg belongs to
			/// ChangeAHTRegSenderHandling, and inst_xmsgset (3115) to ChangeAHTAgingExpiration.
			/// </summary>
			[LogActionString("inst_xmsg")]
			ChangeAHTRegSenderHandling = 3103,
			[LogActionString("inst_xunreg")]
			ChangeAHTUnregRecipHandling = 3104,
			[LogActionString("inst_xunregpw")]
			ChangeAHTUnregRecipPassHandling = 3105,
			[LogActionString("inst_xunregrule")]
			ChangeAHTUnregRecipDomainRule = 3106,
			[LogActionString("inst_xunregsend")]
			ChangeAHTUnregSenderHandling = 3107,
			[LogActionString("inst_xunregsrule")]
			ChangeAHTUnregSenderDomainRule = 3108,
			[LogActionString("inst_xunregwiz")]
			ChangeAHTUnregRecipWizard = 3109,
			[LogActionString("inst_xattachment")]
			ChangeAHTSendFiles = 3110,
			[LogActionString("inst_xpkgflags")]
			ChangeAHTPackageFlags = 3111,
			[LogActionString("inst_xahtdefquot")]
			ChangeAHTDefaultQuotas = 3112,
			[LogActionString("inst_xav")]
			ChangeAVSettings = 3113,
			[LogActionString("inst_xdlp")]
			ChangeDLPSettings = 3114,
			[LogActionString("inst_xmsgset")]
			ChangeAHTAgingExpiration = 3115,
			[LogActionString("inst_xmsgopts")]
			ChangeMessagingOptions = 3116,
			[LogActionString("inst_xnotesets")]
			ChangeNotificationSettings = 3117,
			[LogActionString("inst_xnotesig")]
			ChangeNotificationSignature = 3118,
			[LogActionString("inst_xprvntviewb")]
			ChangePreventViewInBrowser = 3119,
			[LogActionString("inst_xlangintrfc")]
			ChangeLanguageInterfaceSettings = 3120,
			[LogActionString("inst_xdeflang")]
			ChangeDefaultLanguage = 3121,
			[LogActionString("inst_xldap")]
			ChangeLDAPSettings = 3122,
			[LogActionString("inst_xldapuser")]
			ChangeLDAPUserSettings = 3123,
			[LogActionString("inst_xlogo")]
			ChangeLogo = 3124,
			[LogActionString("inst_xpagelayout")]
			ChangePageLayout = 3125,
			[LogActionString("inst_xmbllogo")]
			ChangeMobileLogo = 3126,
			[Obsolete]
			[LogActionString("inst_xpass")]
			ChangePass_NOTUSED = 3127,
			[LogActionString("inst_xpassaging")]
			ChangePasswordAgingSettings = 3128,
			[LogActionString("inst_xpasslength")]
			ChangePasswordLengthSettings = 3129,
			[LogActionString("inst_xpassperms")]
			ChangePasswordPermissions = 3130,
			[LogActionString("inst_xrecaptcha")]
			ChangePasswordResetRecaptchaSettings = 3131,
			[LogActionString("inst_xsecqs")]
			ChangePasswordResetSecurityQuestionSettings = 3132,
			[LogActionString("inst_xquotawarn")]
			ChangeQuotaWarnings = 3133,
			[LogActionString("inst_xradius")]
			ChangeRADIUSSettings = 3134,
			[LogActionString("inst_xradiususer")]
			ChangeRADIUSUserSettings = 3135,
			[LogActionString("inst_xrootfnames")]
			ChangeRootFolderNames = 3136,
			[LogActionString("inst_xsadis")]
			ChangeDisableSysadmin = 3137,
			[LogActionString("inst_xscheme")]
			ChangeColorScheme = 3138,
			[LogActionString("inst_xsec")]
			ChangeSecurityRequirements = 3139,
			[LogActionString("inst_xsettings")]
			ChangeSettings = 3140,
			[LogActionString("inst_xexturl")]
			ChangeExternalURL = 3141,
			[LogActionString("inst_xlogreten")]
			ChangeLogRetention = 3142,
			[LogActionString("inst_xretaddr")]
			ChangeReturnAddress = 3143,
			[LogActionString("inst_xsecnotice")]
			ChangeSecurityNotice = 3144,
			[LogActionString("inst_xshowextras")]
			ChangeOptionalDisplaySettings = 3145,
			[LogActionString("inst_xtempusers")]
			ChangeTempUserPolicy = 3146,
			[Obsolete]
			[LogActionString("inst_xuserexp")]
			ChangeEndUserExpirationPolicy_NOTUSED = 3147,
			[LogActionString("inst_xuserquota")]
			ChangeDefaultUserQuota = 3148,
			[Obsolete]
			[LogActionString("inst_xusersec")]
			ChangeOrgPasswordRequirements_NOTUSED = 3149,
			[LogActionString("inst_xusrlockout")]
			ChangeUserLockoutSettings = 3150,
			[LogActionString("inst_xwizlogo")]
			ChangeWizardLogo = 3151,
			[LogActionString("inst_xwizname")]
			ChangeWizardName = 3152,
			[LogActionString("inst_xwlcmmsg")]
			ChangeWelcomeMessage = 3153,
			[LogActionString("inst_xmsgquotawa")]
			ChangeMsgQuotaWarnings = 3154,
			[LogActionString("inst_xmaxusers")]
			ChangeMaximumUsers = 3155,
			[LogActionString("inst_xmsgui")]
			ChangeMessageUI = 3156,
			[LogActionString("inst_xfullnames")]
			ChangeRequireUniqueFullNames = 3157,
			[LogActionString("inst_xunregadvop")]
			ChangeAHTUnregRecipAdvOptions = 3158,
			[LogActionString("inst_xdefret")]
			ChangeDefUserFolderAccessCacheRetention = 3159,
			[LogActionString("inst_xsharedret")]
			ChangeSharedAdminFolderAccessCacheRetention = 3160,
			[LogActionString("inst_xshowsql")]
			ChangeAllowShowSQL = 3161,
			[LogActionString("inst_xmfareq")]
			ChangeMFARequired = 3162,
			[LogActionString("inst_xmfamethods")]
			ChangeMFAAvailableMethods = 3163,
			[LogActionString("inst_xmfatrust")]
			ChangeMFAAllowTrustDevice = 3164,
			[LogActionString("inst_save")]
			SaveOrg = 3165,
			[LogActionString("inst_xahtclsfld")]
			SetClassificationFieldIsRequired = 3166,
			[LogActionString("inst_xclstypechg")]
			ChangeClassificationTypes = 3167,
			[LogActionString("inst_xclstypedlt")]
			DeleteClassificationType = 3168,
			[LogActionString("inst_xclstypeswp")]
			SwapClassificationType = 3169,
			[LogActionString("inst_addclstypes")]
			AddClassificationTypes = 3170,
			/// <summary>
			/// The org_kr keys cover the encryption-key rotation members, 3171 to 3180, and the
			/// org_xcscan keys cover the CScan members, 3183 to 3188.
			/// </summary>
			[LogActionString("org_krestimstart")]
			BeginEncryptionKeyRotationEstimate = 3171,
			[LogActionString("org_krestimend")]
			CompleteEncryptionKeyRotationEstimate = 3172,
			[LogActionString("org_krsetenckey")]
			SetNewEncryptionKey = 3173,
			[LogActionString("org_krbeginrot")]
			BeginEncryptionKeyRotation = 3174,
			[LogActionString("org_krpauserot")]
			PauseEncryptionKeyRotation = 3175,
			[LogActionString("org_krresumerot")]
			ResumeEncryptionKeyRotation = 3176,
			[LogActionString("org_krschedstop")]
			ScheduledPauseEncryptionKeyRotation = 3177,
			[LogActionString("org_krschedstart")]
			ScheduledResumeEncryptionKeyRotation = 3178,
			[LogActionString("org_krsetsched")]
			ScheduleEncryptionKeyRotation = 3179,
			[LogActionString("org_krendrot")]
			CompleteEncryptedKeyRotation = 3180,
			[LogActionString("org_createkey")]
			CreateKey = 3181,
			[LogActionString("org_normal")]
			NormalInst = 3182,
			[LogActionString("org_xcscanign")]
			UpdateCScanIgnore = 3183,
			[LogActionString("org_xcscannames")]
			UpdateCScanNames = 3184,
			/// <summary>
			/// UpdateCScanNamesAllOrgs has a key of its own, org_xcscannmall, distinct from
			/// UpdateCScanNames' org_xcscannames.
			/// </summary>
			[LogActionString("org_xcscannmall")]
			UpdateCScanNamesAllOrgs = 3185,
			[LogActionString("org_xcscanspec")]
			UpdateCScanSpec = 3186,
			[LogActionString("org_xcscantmout")]
			UpdateCScanTimeout = 3187,
			[LogActionString("org_xcscantreat")]
			UpdateCScanTreatmentsSet = 3188
		}

		/// <summary>
		/// Codes 5001 to 5004, the smallest of the enums.
		/// </summary>
		public enum Scheme {
			[LogActionString("scheme_add")]
			Add = 5001,
			[LogActionString("scheme_rename")]
			Rename = 5002,
			[LogActionString("scheme_update")]
			Update = 5003,
			[LogActionString("scheme_delete")]
			Delete = 5004
		}

		/// <summary>
		/// Codes 6001 to 6013, plus three alias names that add no codes.
		/// </summary>
		public enum Security {
			[LogActionString("sec_checklog")]
			CheckTamperCheck = 6001,
			[LogActionString("sec_resetlog")]
			ResetTamperCheck = 6002,
			[LogActionString("sec_viewlog")]
			ViewAuditLog = 6003,
			[LogActionString("sec_viewlogentry")]
			ViewAuditLogEntry = 6004,
			[LogActionString("sec_instadm")]
			BecomeOrgAdmin = 6005,
			[LogActionString("sec_signoff")]
			Signoff = 6006,
			/// <summary>
			/// Signon (6007) is the code the login-failure aliases below map to.
			/// </summary>
			[LogActionString("sec_signon")]
			Signon = 6007,
			[LogActionString("sec_sshkeyauth")]
			PublicKeySignon = 6008,
			[LogActionString("sec_sslcertauth")]
			ClientCertSignon = 6009,
			[LogActionString("sec_sysadm")]
			BecomeSysadmin = 6010,
			[LogActionString("sec_guestpkgauth")]
			GuestPackageAuthentication = 6011,
			[LogActionString("sec_selfreg")]
			SelfRegistration = 6012,
			[LogActionString("sec_noticeaccept")]
			SecNoticeAcceptance = 6013,

			// Other names that callers use for the same actions.
			SecurityFTPLoginFail = Signon,
			/// <summary>
			/// The failed-login names share Signon's code 6007, so a failure logs sec_signon just
			/// as a sign-on does, and the key alone doesn't separate them.
			/// </summary>
			SecuritySSHLoginFail2 = Signon,
			/// <summary>
			/// SecurityFTPCertFail shares 6009 with ClientCertSignon and logs sec_sslcertauth.
			/// </summary>
			SecurityFTPCertFail = ClientCertSignon
		}

		/// <summary>
		/// Codes 7001 to 7020. Some keys here use inst_ or debug_ prefixes, and one has no prefix
		/// at all (noop); all of them are listed and looked up as Sys actions.
		/// </summary>
		public enum Sys {
			[LogActionString("sys_xtamper")]
			ChangeTamperCheckSettings = 7001,
			[LogActionString("sys_xdebuglvl")]
			ChangeDebugLevel = 7002,
			[LogActionString("sys_xbaseurl")]
			ChangeBaseURL = 7003,
			[LogActionString("sys_xbaseemail")]
			ChangeBaseEmail = 7004,
			[LogActionString("sys_xeventlog")]
			ChangeEventLogSettings = 7005,
			[LogActionString("sys_xsyslog")]
			ChangeSyslogSettings = 7006,
			[LogActionString("sys_xiplockout")]
			ChangeIPLockoutSettings = 7007,
			[LogActionString("sys_xuniqusrname")]
			ChangeEnforceUniqueLoginNames = 7008,
			[LogActionString("sys_xshowerrors")]
			ChangeErrorDisplay = 7009,
			[LogActionString("sys_xsiteminder")]
			ChangeSiteMinderSettings = 7010,
			[LogActionString("sys_xsecheaders")]
			ChangeSecurityHeaders = 7011,
			[LogActionString("sys_xlogxbadsign")]
			ChangeLogExtraneousFailedSignons = 7012,
			[LogActionString("inst_xsyslangs")]
			ChangeLanguages = 7013,
			[LogActionString("inst_xwizard")]
			ChangeWizardEnabled = 7014,
			/// <summary>
			/// ViewDebugLog, below, shares this code 7015, so viewing and downloading the debug log
			/// both log debug_download.
			/// </summary>
			[LogActionString("debug_download")]
			DownloadDebugLog = 7015,
			[LogActionString("sys_xcscan")]
			ChangeContentScanningSettings = 7016,
			[LogActionString("sys_cscandel")]
			DeleteContentScan = 7017,
			[LogActionString("inst_xprvntsglog")]
			ChangePreventChangeSignonLogging = 7018,
			/// <summary>
			/// NOOP needs a key like every other value, and GetActionString returns noop for it.
			/// </summary>
			[LogActionString("noop")]
			NOOP = 7019,
			[LogActionString("inst_xchpswreset")]
			ChangeAllowOrgAdminsPasswordReset = 7020,

			// Other names that callers use for the same actions.
			ViewDebugLog = DownloadDebugLog,
		}

		/// <summary>
		/// Codes 8001 to 8058 with no aliases; ChangeSSHFingerprint_NOTUSED (8042) is the only
		/// obsolete member.
		/// </summary>
		public enum User {
			[LogActionString("user_acceptcert")]
			AcceptCertKey = 8001,
			/// <summary>
			/// Add and Added, like Delete and Deleted below, are separate codes with separate keys
			/// (user_add and user_added).
			/// </summary>
			[LogActionString("user_add")]
			Add = 8002,
			[LogActionString("user_addcert")]
			AddCertKey = 8003,
			[LogActionString("user_added")]
			Added = 8004,
			[LogActionString("user_addldap")]
			AddLDAPUser = 8005,
			[LogActionString("user_addradius")]
			AddRADIUSUser = 8006,
			[LogActionString("user_addextrnl")]
			AddExternallyAuthenticatedUser = 8007,
			[LogActionString("user_addaddr")]
			AddAddressBookEntry = 8008,
			[LogActionString("user_deladdr")]
			DeleteAddressBookEntry = 8009,
			[LogActionString("user_addshah")]
			AddSharedAdhocEntry = 8010,
			[LogActionString("user_delshah")]
			DeleteSharedAdhocEntry = 8011,
			[LogActionString("user_delcert")]
			DeleteCertKey = 8012,
			[LogActionString("user_delete")]
			Delete = 8013,
			[LogActionString("user_deleted")]
			Deleted = 8014,
			[LogActionString("user_delsession")]
			RemoveSession = 8015,
			[LogActionString("user_emailnote")]
			SendEmailNotification = 8016,
			[LogActionString("user_reqxpass")]
			RequestAutomaticPasswordChange = 8017,
			[LogActionString("user_suspended")]
			Suspend = 8018,
			[LogActionString("user_temptoend")]
			PromoteTempUserToEndUser = 8019,
			[LogActionString("user_xattch")]
			ChangeAttachmentPermissions = 8020,
			[LogActionString("user_xmsgquota")]
			ChangeMsgQuota = 8021,
			[LogActionString("user_xmsgexp")]
			ChangeMsgExpiration = 8022,
			[LogActionString("user_xcertparms")]
			ChangeCertKeyParms = 8023,
			[LogActionString("user_xhomefolder")]
			ChangeHomeFolder = 8024,
			[LogActionString("user_xdeffolder")]
			ChangeDefaultFolder = 8025,
			[LogActionString("user_xdeffolsets")]
			ChangeDefaultFolderSettings = 8026,
			[LogActionString("user_xdetails")]
			ChangeDetails = 8027,
			[LogActionString("user_xdlprlst")]
			ChangeDLPRuleset = 8028,
			[LogActionString("user_xemail")]
			ChangeEmailAddress = 8029,
			[LogActionString("user_xexppol")]
			ChangeExpirationPolicy = 8030,
			[LogActionString("user_xhostaccess")]
			ChangeHostAccessRule = 8031,
			[LogActionString("user_xmultiso")]
			ChangeMultiSignons = 8032,
			[LogActionString("user_xpass")]
			ChangePassword = 8033,
			[LogActionString("user_xpassexempt")]
			ChangePasswordAgingExempt = 8034,
			[LogActionString("user_xpasspolicy")]
			ChangePasswordPolicy = 8035,
			[LogActionString("user_xpassperms")]
			ChangePasswordPermissions = 8036,
			[LogActionString("user_xquota")]
			ChangeQuota = 8037,
			[LogActionString("user_xsecurity")]
			ChangeSecurityStatus = 8038,
			[LogActionString("user_xsecqs")]
			ChangeSecurityQuestions = 8039,
			[LogActionString("user_xsetting")]
			ChangeSingleSetting = 8040,
			[LogActionString("user_xshared")]
			ChangeSharedAccountStatus = 8041,
			[Obsolete]
			[LogActionString("user_xssh")]
			ChangeSSHFingerprint_NOTUSED = 8042,
			[LogActionString("user_xsshpol")]
			ChangeSSHPolicy = 8043,
			[LogActionString("user_xftppol")]
			ChangeFTPPolicy = 8044,
			[LogActionString("user_xhttppol")]
			ChangeHTTPPolicy = 8045,
			[LogActionString("user_xmobpol")]
			ChangeMobilePolicy = 8046,
			[LogActionString("user_xwizard")]
			ChangeWizardStatus = 8047,
			/// <summary>
			/// These two reset actions use the usrrst_ prefix rather than user_.
			/// </summary>
			[LogActionString("usrrst_lstsignon")]
			ResetLastSignonStamp = 8048,
			[LogActionString("usrrst_useduses")]
			ResetSignonCount = 8049,
			[LogActionString("user_reqnewpass")]
			RequestNewAccountPassword = 8050,
			[LogActionString("user_xsuppauth")]
			SuppressAuthLogging = 8051,
			[LogActionString("user_xuserret")]
			ChangeFolderAccessCacheRetention = 8052,
			[LogActionString("user_xmfaauth")]
			ChangeMFAAuthenticator = 8053,
			[LogActionString("user_xmfaemail")]
			ChangeMFAEmail = 8054,
			[LogActionString("user_xmfaexempt")]
			ChangeMFAExempt = 8055,
			/// <summary>
			/// AddMFATrustedDevice and ClearMFATrustedDevices are separate codes: one logs a single
			/// addition, the other a clear of the trusted devices.
			/// </summary>
			[LogActionString("user_addmfatrust")]
			AddMFATrustedDevice = 8056,
			[LogActionString("user_rmmfatrusts")]
			ClearMFATrustedDevices = 8057,
			[LogActionString("user_disablemfa")]
			DisableMFA = 8058
		}
	}
}

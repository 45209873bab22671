' Holds the application's fixed values in one module: title, version and about-box strings,
' subfolder names and a dump file name for backup and restore, default install and data paths,
' default on/off switches, two short file name markers and a crypto license key. Because it is a
' Module, its Public Const members can be used anywhere in the project without qualification.
' Their values are fixed when the project is built, so changing one needs a rebuild of everything
' that uses it.
Imports DMZBackup.modConstants
Imports System.Security.Cryptography

Module modConstants
    Public Const APPLICATION_TITLE As String = "ValvoVex Transfer Backup Utility"
    Public Const APPLICATION_VERSION As String = "13.0.3.41"
    Public Const APPLICATION_DESCRIPTION As String = "Backup utility for ValvoVex Transfer"

    Public Const APPLICATION_COMPANY As String = "Example Vendor Inc."
    Public Const APPLICATION_PRODUCT As String = "ValvoVex Transfer"
    Public Const APPLICATION_COPYRIGHT As String = "Copyright © 2001-2021 Example Vendor Inc. and/or one of its subsidiaries or affiliates. All rights reserved."
    Public Const APPLICATION_TRADEMARK As String = "ValvoVex is a trademark of Example Vendor Inc."
    '
    ' Backup/Restore related..
    '
    Public Const REGISTRY_SUBDIR_NAME As String = "Registry"
    Public Const DATABASE_SUBDIR_NAME As String = "Database"
    Public Const FILESYS_SUBDIR_NAME As String = "FileSystem"
    Public Const PASSDICT_SUBDIR_NAME As String = "PassDict"
    Public Const LOGOIMAGES_SUBDIR_NAME As String = "Images"
    Public Const STYLESHEET_SUBDIR_NAME As String = "Stylesheets"
    Public Const TEMPLATES_SUBDIR_NAME As String = "Templates"
    Public Const PROGRAMFILES_SUBDIR_NAME As String = "ProgramFiles"
    Public Const CERTS_SUBDIR_NAME As String = "Certs"
    Public Const MOBILE_SUBDIR_NAME As String = "Mobile"

    ''' <summary>
    ''' A bare file name with no folder part, so any full path to the dump has to be built by
    ''' combining it with a directory.
    ''' </summary>
    Public Const DATABASE_DUMPFILE_NAME As String = "ValvoVexDMZ_Database.sql"

    '
    ' General defaults...
    '
    Public Const DEFAULT_DBLOCATION As String = "C:\mysql\"
    ''' <summary>
    ''' Each default folder path ends in a backslash, so a file or subfolder name can be appended
    ''' directly; an edited path should keep that trailing separator.
    ''' </summary>
    Public Const DEFAULT_DBDATALOCATION As String = "C:\mysql\data\"
    Public Const DEFAULT_DBDSN As String = "moveitdmz"
    Public Const DEFAULT_TEMPDIRROOT As String = "C:\TEMP\"
    Public Const DEFAULT_DMZ_WEBDIR As String = "C:\InetPub\ValvoVexDMZ\"
    Public Const DEFAULT_DMZ_NONWEBDIR As String = "C:\ValvoVexDMZ\"
    Public Const DEFAULT_DMZ_FILEDIR As String = "C:\ValvoVexDMZ\files\"
    Public Const DEFAULT_DMZ_PROGRAMFILESDIR As String = "C:\Program Files\ValvoVex\"
    ''' <summary>
    ''' Of the Boolean defaults, only DEFAULT_INCLUDE_FILES and DEFAULT_BACKUP_MOBILE are False;
    ''' every other switch defaults to True.
    ''' </summary>
    Public Const DEFAULT_INCLUDE_FILES As Boolean = False
    Public Const DEFAULT_INCLUDE_FILESYSTEM As Boolean = True
    Public Const DEFAULT_INCLUDE_FTPNATMAPPINGS As Boolean = True
    Public Const DEFAULT_INCLUDE_IPBINDINGS As Boolean = True
    Public Const DEFAULT_INCLUDE_CERTS As Boolean = True
    Public Const DEFAULT_PASSDICT_NAME As String = "passdict.txt"
    Public Const DEFAULT_USE_7Z As Boolean = True
    Public Const DEFAULT_7Z_COMPRESSION As Boolean = True
    Public Const DEFAULT_BACKUP_DB As Boolean = True
    Public Const DEFAULT_BACKUP_MOBILE As Boolean = False
    Public Const FILENAME_STARTHASH As String = "SH"
    Public Const FILENAME_LASTHASH As String = "LH"



    '
    ' Crypto Constants:
    '
    Public Const CRYPTO_LICENSE As String = "CRYPTO-LICENSE-KEY-PLACEHOLDER"


End Module

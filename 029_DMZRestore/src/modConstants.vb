Option Explicit On

''' <summary>
''' Will be used to store application text and file constants.
''' </summary>
''' <summary>
''' Shared constants for restoring a backup. Each one is a compile-time Const, so its value is
''' copied into every place that uses it, and any other assembly that reads it must be rebuilt to
''' see a change. Every default directory path ends in a backslash, so a name can be appended
''' without adding a separator. For example, DEFAULT_DBDATALOCATION is DEFAULT_DBLOCATION &amp;
''' "data\", which gives "C:\mysql\data\". Dropping the trailing backslash from DEFAULT_DBLOCATION
''' would give "C:\mysqldata\" instead. The registry search strings follow the text layout of an
''' exported .reg file. Key names are written with their square brackets. Value names are in double
''' quotes followed by "=". In a VB string a doubled quote stands for one quote character, so
''' """DSN""=" is the text "DSN"=. Each key constant includes its closing bracket. This keeps the
''' siLock key header distinct from the headers of its MySQL and SQLServer subkeys, whose text
''' begins with the same path.
''' </summary>
Module modConstants

#Region "Application Specific Constants"
    ''' <summary>
    ''' Caption of the dialog window.
    ''' </summary>
    Public Const APPLICATION_TITLE As String = "ValvoVex Transfer Restore Utility"

    ''' <summary>
    ''' Version number of the application.
    ''' </summary>
    Public Const APPLICATION_VERSION As String = "13.0.3.41"

    ''' <summary>
    ''' Description of the application.
    ''' </summary>
    Public Const APPLICATION_DESCRIPTION As String = "Backup restoration utility for ValvoVex Transfer"

    ''' <summary>
    ''' Company name of the application.
    ''' </summary>
    Public Const APPLICATION_COMPANY As String = "Fabrikam Inc."

    ''' <summary>
    ''' Product name of the application.
    ''' </summary>
    Public Const APPLICATION_PRODUCT As String = "ValvoVex Transfer"

    ''' <summary>
    ''' Copyright information for the application.
    ''' </summary>
    Public Const APPLICATION_COPYRIGHT As String = "Copyright © 2001-2021 Fabrikam Inc. and/or one of its subsidiaries or affiliates. All rights reserved."

    ''' <summary>
    ''' Trademark information for the application.
    ''' </summary>
    Public Const APPLICATION_TRADEMARK As String = "ValvoVex is a trademark of Fabrikam Inc."
#End Region

#Region "Backup-Specific Constants"

    ''' <summary>
    ''' Name of the registry export subdirectory.
    ''' </summary>
    Public Const REGISTRY_SUBDIR_NAME As String = "Registry"

    ''' <summary>
    ''' Name of the database dump subdirectory.
    ''' </summary>
    Public Const DATABASE_SUBDIR_NAME As String = "Database"

    ''' <summary>
    ''' Name of the file system dump subdirectory.
    ''' </summary>
    Public Const FILESYS_SUBDIR_NAME As String = "FileSystem"

    ''' <summary>
    ''' Name of the password dictionary subdirectory.
    ''' </summary>
    Public Const PASSDICT_SUBDIR_NAME As String = "PassDict"

    ''' <summary>
    ''' Name of the logo images subdirectory.
    ''' </summary>
    Public Const LOGOIMAGES_SUBDIR_NAME As String = "Images"

    ''' <summary>
    ''' Name of the stylesheets subdirectory.
    ''' </summary>
    Public Const STYLESHEET_SUBDIR_NAME As String = "Stylesheets"

    ''' <summary>
    ''' Name of the custom templates subdirectory.
    ''' </summary>
    Public Const TEMPLATES_SUBDIR_NAME As String = "Templates"

    ''' <summary>
    ''' Name of the program files subdirectory.
    ''' </summary>
    Public Const PROGRAMFILES_SUBDIR_NAME As String = "ProgramFiles"

    ''' <summary>
    ''' Name of the certs subdirectory.
    ''' </summary>
    Public Const CERTS_SUBDIR_NAME As String = "Certs"

    ''' <summary>
    ''' Name of the mobile subdirectory.
    ''' </summary>
    Public Const MOBILE_SUBDIR_NAME As String = "Mobile"

    ''' <summary>
    ''' Name of the database dump file.
    ''' </summary>
    Public Const DATABASE_DUMPFILE_NAME As String = "ValvoVexDMZ_Database.sql"

    ''' <summary>
    ''' Default path to the database files
    ''' </summary>
    Public Const DEFAULT_DBLOCATION As String = "C:\mysql\"

    ''' <summary>
    ''' Default path to the database data files
    ''' </summary>
    Public Const DEFAULT_DBDATALOCATION As String = DEFAULT_DBLOCATION & "data\"

    ''' <summary>
    ''' Default database DSN
    ''' </summary>
    Public Const DEFAULT_DBDSN As String = "moveitdmz"

    ''' <summary>
    ''' Default root temp dir to extract files to before creating final archive file.
    ''' </summary>
    Public Const DEFAULT_TEMPDIRROOT As String = "C:\TEMP\"

    ''' <summary>
    ''' Default ValvoVex web directory
    ''' </summary>
    Public Const DEFAULT_DMZ_WEBDIR As String = "C:\InetPub\ValvoVexDMZ\"

    ''' <summary>
    ''' Default ValvoVex non-web directory
    ''' </summary>
    Public Const DEFAULT_DMZ_NONWEBDIR As String = "C:\ValvoVexDMZ\"

    ''' <summary>
    ''' Default ValvoVex files directory
    ''' </summary>
    Public Const DEFAULT_DMZ_FILEDIR As String = "C:\ValvoVexDMZ\files\"

    ''' <summary>
    ''' Default ValvoVex program directory
    ''' </summary>
    Public Const DEFAULT_DMZ_PROGRAMFILESDIR As String = "C:\Program Files\ValvoVex\"

    ''' <summary>
    ''' Default include files settings
    ''' </summary>
    Public Const DEFAULT_INCLUDE_FILES As Boolean = True

    ''' <summary>
    ''' Default password dictionary name
    ''' </summary>
    Public Const DEFAULT_PASSDICT_NAME As String = "passdict.txt"

    ''' <summary>
    ''' Default Use 7Z settings
    ''' </summary>
    Public Const DEFAULT_USE_7Z As Boolean = True

    ''' <summary>
    ''' Default Restore Mobile settings
    ''' </summary>
    Public Const DEFAULT_RESTORE_MOBILE As Boolean = False

    ''' <summary>
    ''' Default Mobile service name.
    ''' </summary>
    Public Const DEFAULT_MOBILE_SERVICE_NAME As String = "MIMobile"

    ''' <summary>
    ''' Identifier for the starting hash
    ''' </summary>
    Public Const FILENAME_STARTHASH As String = "SH"

    ''' <summary>
    ''' Identifier for the ending hash
    ''' </summary>
    Public Const FILENAME_LASTHASH As String = "LH"

    ''' <summary>
    ''' Software license code
    ''' </summary>
    Public Const CRYPTO_LICENSE As String = "YOUR-CRYPTO-LICENSE-CODE"

    ''' <summary>
    ''' The key name to look for as we search the registry
    ''' </summary>
    ''' <remarks>Starts with []</remarks>
    Public Const REGISTRY_SEARCH_KEY_SILOCK As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock]"

    ''' <summary>
    ''' The value name to look for as we search the registry
    ''' </summary>
    Public Const REGISTRY_SEARCH_VALUE_DBENGINE As String = """DBEngine""="

    ''' <summary>
    ''' The value name to look for as we search the registry
    ''' </summary>
    Public Const REGISTRY_SEARCH_VALUE_DSN As String = """DSN""="

    ''' <summary>
    ''' The value name to look for as we search the registry
    ''' </summary>
    Public Const REGISTRY_SEARCH_VALUE_MYSQLMOVEITPW As String = """MySQLValvovexPW""="

    ''' <summary>
    ''' The value name to look for as we search the registry
    ''' </summary>
    Public Const REGISTRY_SEARCH_VALUE_MYSQLROOTPW As String = """MySQLRootPW""="

    ''' <summary>
    ''' The key name to look for as we search the registry
    ''' </summary>
    ''' <remarks>Starts with []</remarks>
    Public Const REGISTRY_SEARCH_KEY_MYSQL As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock\MySQL]"

    ''' <summary>
    ''' The key name to look for as we search the registry
    ''' </summary>
    ''' <remarks>Starts with []</remarks>
    Public Const REGISTRY_SEARCH_KEY_SQLSERVER As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock\SQLServer]"

#End Region

End Module

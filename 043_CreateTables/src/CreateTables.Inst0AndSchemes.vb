' Seeds the setup database and file system with default folders, the base data directories, the
' color scheme rows, organization 0 with its encryption key, and a wildcard host permit. Each
' routine reports a numeric status and passes failure text back through its ByRef error string. In
' the routines that set one, 40 is the starting or success value and 10 or 30 marks failure.
' Callers test these codes with IsWorseThan against 40. The functions are declared As String but
' carry integer codes, which Option Strict Off converts silently. UpdateSchemes depends on its
' step order: it remaps institutions first, then picks the retired schemes still in use, resets
' organization 0, empties the schemes table, and re-adds the schemes.
Option Strict Off
Option Explicit On
Imports ValvoVex.DMZ
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data

Partial Module CreateTables



#Region "Load tables with data"

    ''' <summary>
    ''' Adds four default folders in a fixed order by calling AddOneFolder. Each folder after the
    ''' first is added only if the previous call's status is not worse than 40. If one call fails,
    ''' the folders after it are skipped, and that failing status is what the function returns.
    ''' </summary>
    Public Function AddInst0FoldersToTable(ByRef ErrStr As String) As String

        Dim Row1 As String
        Dim Row2 As String
        Dim Row3 As String
        Dim Row4 As String
        Dim Row5 As String
        Dim Row6 As String
        Dim Row7 As String
        Dim Row8 As String
        Dim Row9 As String
        Dim Row10 As String
        Dim Row11 As String
        Dim Row12 As String
        Dim ErrNsp As Integer

        ' The Row variables are Strings that hold numbers, which Option Strict Off converts
        ' implicitly. Row1 keeps the value 0 for all four calls because it is never reassigned and
        ' is always the second argument.
        Row1 = 0
        Row2 = 10
        Row3 = "Logs"
        Row4 = "" 'Path will be filled in later
        Row5 = 1
        Row6 = 10
        Row7 = 6
        Row8 = 2
        Row9 = 7
        Row10 = 2
        Row11 = 5
        Row12 = ""

        ' First folder, "Logs". Its arguments in order are 10, 0, "Logs", "", 1, 10, 6, 2, 7, 2,
        ' 5, "".
        ErrNsp = AddOneFolder(Row2, Row1, Row3, Row4, Row5, Row6, Row7, Row8, Row9, Row10, Row11, Row12, ErrStr)
        If Not siGlobs.objUtility.IsWorseThan(ErrNsp, 40) Then

            ' This block assigns Row12 down to Row2 and passes them in reverse order, so argument
            ' positions still line up with the first block. Row12 = 11 lands where Row2 = 10 sat
            ' before, and the call receives 11, 0, name, "", 1, 13, 5, 2, 7, 0, 0, "".
            Row12 = 11
            Row11 = "(Default) Web Posts - Authenticated"
            Row10 = ""
            Row9 = 1
            Row8 = 13
            Row7 = 5
            Row6 = 2
            Row5 = 7
            Row4 = 0
            Row3 = 0
            Row2 = ""

            ErrNsp = AddOneFolder(Row12, Row1, Row11, Row10, Row9, Row8, Row7, Row6, Row5, Row4, Row3, Row2, ErrStr)
        End If

        If Not siGlobs.objUtility.IsWorseThan(ErrNsp, 40) Then

            'Folder Uploads exists from prior releases in earlier existing instances with wrong name
            Row2 = 12
            ' Row2 is reassigned here, replacing the empty string the previous block left in it,
            ' so this call gets 12 as its first argument.
            Row3 = "(Default) Uploads"
            Row4 = ""
            Row5 = 1
            Row6 = 16
            Row7 = 31
            Row8 = 2
            Row9 = 7
            Row10 = 2
            Row11 = 1
            Row12 = ""

            ErrNsp = AddOneFolder(Row2, Row1, Row3, Row4, Row5, Row6, Row7, Row8, Row9, Row10, Row11, Row12, ErrStr)

        End If

        If Not siGlobs.objUtility.IsWorseThan(ErrNsp, 40) Then

            'Used to be called (Default) Web Posts - incorrect name
            Row12 = 13
            ' Reuses the reversed layout of the second block. The arguments become 13, 0, name,
            ' "", 1, 19, 5, 2, 7, 1, 1, "".
            Row11 = "(Default) Web Posts - Anonymous"
            Row10 = ""
            Row9 = 1
            Row8 = 19
            Row7 = 5
            Row6 = 2
            Row5 = 7
            Row4 = 1
            Row3 = 1
            Row2 = ""

            ErrNsp = AddOneFolder(Row12, Row1, Row11, Row10, Row9, Row8, Row7, Row6, Row5, Row4, Row3, Row2, ErrStr)

        End If


        ' Returns whichever status the last executed AddOneFolder call produced.
        AddInst0FoldersToTable = ErrNsp
    End Function

    ''' <summary>
    ''' Derives the Files, Logs and Certs paths from a base directory and creates the Files and
    ''' Certs folders if they are missing. It always returns 40. A failing CreateDirectory raises an
    ''' exception instead of changing the status.
    ''' </summary>
    Public Function CreateBaseDirectory(ByRef ErrStr As String) As String
        Dim ErrNsp As Integer

        ErrNsp = 40
        ' On a node whose ResiliencyNode value is "0", the module's NonWebDir is the base. Any
        ' other node reads its base from the "NonWebBaseDir" registry value.
        Dim BaseNonWebDir As String = NonWebDir
        ' clear cluster about too, doesn't need to be re-done post-upgrade
        If Not siGlobs.ResiliencyNode = "0" Then
            BaseNonWebDir = RegUtility.GetSILRegValue("NonWebBaseDir")
        End If
        ' These assignments update module-level paths that other routines read. LogDir is only
        ' computed here; only SiteFilesDir and CertDir are created below.
        SiteFilesDir = FileUtility.ConcatDirs(BaseNonWebDir, "Files")
        LogDir = FileUtility.ConcatDirs(BaseNonWebDir, "Logs")
        CertDir = FileUtility.ConcatDirs(SiteFilesDir, "Certs")
        'Certs folder
        If Not System.IO.Directory.Exists(SiteFilesDir) Then
            ' SiteFilesDir is created before CertDir because CertDir sits inside it. The Exists
            ' checks mean a rerun logs nothing for folders that are already present.
            siGlobs.objDebug.Log(50, ModName & "Creating folder " & SiteFilesDir)
            System.IO.Directory.CreateDirectory(SiteFilesDir)
        End If
        If Not System.IO.Directory.Exists(CertDir) Then
            siGlobs.objDebug.Log(50, ModName & "Creating folder " & CertDir)
            System.IO.Directory.CreateDirectory(CertDir)
        End If
        Return ErrNsp
    End Function
#End Region
#Region "Table Creation Files"

    ''' <summary>
    ''' Inserts one row into the schemes table, mapping Id, Name and StylesheetFile to the ID, Name
    ''' and Stylesheet columns. It returns the DoInsertQuery status unchanged, so callers can stop
    ''' on the first failure.
    ''' </summary>
    Public Function AddOneScheme(scheme As ClassLib.SILOrganization.SchemeInfo, ByRef errStr As String) As String
        Dim parms As New SILDictionary(Of String, String)(String.Empty)
        Dim Result As Integer

        parms.Add("ID", scheme.Id)
        parms.Add("Name", scheme.Name)
        parms.Add("Stylesheet", scheme.StylesheetFile)

        Result = siGlobs.objWrap.DoInsertQuery("schemes", parms, Nothing, False)
        If siGlobs.objUtility.IsWorseThan(Result, 40) Then
            ' The failure text takes its detail from the legacy Err object, not from the insert
            ' status.
            errStr = "Unable to add scheme: " & Err.Description
        Else
            siGlobs.objDebug.Log(50, $"{ModName}Added scheme {scheme.Name}")
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Inserts every scheme listed in SILOrganization.Schemes and shows each name in the status
    ''' area while it works. If the list is empty, the loop never runs and the function returns
    ''' Result's default of 0.
    ''' </summary>
    Public Function CreateSchemes(ByRef errStr As String) As String
        Dim Result As Integer


        For Each sc As ClassLib.SILOrganization.SchemeInfo In ClassLib.SILOrganization.Schemes
            Dim Msg as string = $"Adding Scheme: {sc.Name}"
            ShowStatusMsg(Msg)
            Result = AddOneScheme(sc, errStr)
            If siGlobs.objUtility.IsWorseThan(Result, 40) Then
                ' Stops at the first failed insert, so the schemes after it are not added and
                ' Result keeps the failing status.
                GoTo Donothing
            End If
        Next


Donothing:

        ' Both the finished path and the failure path reach this point, so the status message is
        ' always cleared to a blank.
        Dim Msg2 as string = " "
        ShowStatusMsg(Msg2)

        CreateSchemes = Result
    End Function

    ''' <summary>
    ''' Moves organizations off removed schemes and rebuilds the schemes table. The rebuilt table
    ''' holds the current list plus any retired schemes still in use, and keeps scheme rows with ID
    ''' 1000 or higher. Any database step that fails returns 10 with a message.
    ''' </summary>
    Public Function UpdateSchemes(ByRef errStr As String) As String

        ' The current scheme list is copied into a new list so retired schemes can be appended
        ' without changing SILOrganization.Schemes.
        Dim NewSchemes As New List(Of ClassLib.SILOrganization.SchemeInfo)(ClassLib.SILOrganization.Schemes)
        ' All remapped organizations, and organization 0, are moved to this scheme's Id.
        Dim DefaultScheme As ClassLib.SILOrganization.SchemeInfo = ClassLib.SILOrganization.GetDefaultScheme()

        'note these are the schems removed, not the ones we want to remove (from the old v9 list) bc many were removed in earlier versions
        Dim SchemesToRemove As New List(Of ClassLib.SILOrganization.SchemeInfo)
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 0, .Name = "ValvoVex", .StylesheetFile = "stylesheet_ValvoVex.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 2, .Name = "Basic Blue", .StylesheetFile = "stylesheet_BasicBlue.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 3, .Name = "Basic Red", .StylesheetFile = "stylesheet_BasicRed.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 4, .Name = "Basic Brown", .StylesheetFile = "stylesheet_BasicBrown.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 5, .Name = "Basic Green", .StylesheetFile = "stylesheet_BasicGreen.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 6, .Name = "Basic Teal", .StylesheetFile = "stylesheet_BasicTeal.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 7, .Name = "Basic Tan", .StylesheetFile = "stylesheet_BasicTan.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 8, .Name = "Basic Candy Red", .StylesheetFile = "stylesheet_BasicCandyRed.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 9, .Name = "Basic Blue Tan", .StylesheetFile = "stylesheet_BasicBlueTan.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 160, .Name = "ValvoVex 2003", .StylesheetFile = "stylesheet_ValvoVex_2003.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 161, .Name = "ValvoVex 2005", .StylesheetFile = "stylesheet_ValvoVex_2005.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 162, .Name = "Small Fonts ValvoVex 2005", .StylesheetFile = "stylesheet_SmallFonts_ValvoVex2005.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 203, .Name = "Windows XP Blue", .StylesheetFile = "stylesheet_WindowsXPBlue.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 311, .Name = "Small Fonts SNI Pro", .StylesheetFile = "stylesheet_SmallFonts_SNIPro.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 312, .Name = "Small Fonts Blue Orange", .StylesheetFile = "stylesheet_SmallFonts_BlueOrange.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 313, .Name = "Small Fonts Blue Grey", .StylesheetFile = "stylesheet_SmallFonts_BlueGrey.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 320, .Name = "Small Fonts Forest Tan", .StylesheetFile = "stylesheet_SmallFonts_ForestTan.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 321, .Name = "Small Fonts Maroon Grey", .StylesheetFile = "stylesheet_SmallFonts_MaroonGrey.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 322, .Name = "Small Fonts Grey Teal", .StylesheetFile = "stylesheet_SmallFonts_GreyTeal.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 325, .Name = "Small Fonts Maroon Maize", .StylesheetFile = "stylesheet_SmallFonts_MaroonMaize.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 326, .Name = "Small Fonts White Navy", .StylesheetFile = "stylesheet_SmallFonts_WhiteNavy.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 328, .Name = "Small Fonts Navy Grey", .StylesheetFile = "stylesheet_SmallFonts_NavyGrey.css"})
        SchemesToRemove.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 332, .Name = "Small Fonts ValvoVex 2003", .StylesheetFile = "stylesheet_SmallFonts_ValvoVex2003.css"})

        'these had files removed
        'only includes the ones in the v9 list. others most were removed in earlier versions
        Dim SchemesToRemap As New List(Of ClassLib.SILOrganization.SchemeInfo)
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 1, .Name = "Harvest", .StylesheetFile = "stylesheet_Harvest.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 12, .Name = "Inverso", .StylesheetFile = "stylesheet_Inverso.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 14, .Name = "Ocean", .StylesheetFile = "stylesheet_Ocean.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 16, .Name = "Emerald", .StylesheetFile = "stylesheet_Emerald.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 18, .Name = "Valentine", .StylesheetFile = "stylesheet_Valentine.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 20, .Name = "Halloween", .StylesheetFile = "stylesheet_halloween.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 22, .Name = "Red Alert", .StylesheetFile = "stylesheet_RedAlert.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 31, .Name = "Subtle Red", .StylesheetFile = "stylesheet_Subtle_Red.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 32, .Name = "Subtle Orange", .StylesheetFile = "stylesheet_Subtle_Orange.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 33, .Name = "Subtle Yellow", .StylesheetFile = "stylesheet_Subtle_Yellow.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 34, .Name = "Subtle Green", .StylesheetFile = "stylesheet_Subtle_Green.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 35, .Name = "Subtle Teal", .StylesheetFile = "stylesheet_Subtle_Teal.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 36, .Name = "Subtle Blue", .StylesheetFile = "stylesheet_Subtle_Blue.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 37, .Name = "Subtle Purple", .StylesheetFile = "stylesheet_Subtle_Purple.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 89, .Name = "ZenbeZo", .StylesheetFile = "stylesheet_ZenbeZo.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 102, .Name = "Mario Bros", .StylesheetFile = "stylesheet_MarioBros.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 104, .Name = "Sci Fi Dark", .StylesheetFile = "stylesheet_SciFiDark.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 106, .Name = "Olive Paper", .StylesheetFile = "stylesheet_OlivePaper.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 108, .Name = "Leather", .StylesheetFile = "stylesheet_Leather.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 110, .Name = "Metal Light", .StylesheetFile = "stylesheet_Metal_Light.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 202, .Name = "Medical Gold", .StylesheetFile = "stylesheet_Medical_Gold.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 314, .Name = "Small Fonts Grey Red", .StylesheetFile = "stylesheet_SmallFonts_GreyRed.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 315, .Name = "Small Fonts White Pink", .StylesheetFile = "stylesheet_SmallFonts_WhitePink.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 316, .Name = "Small Fonts Sea Green", .StylesheetFile = "stylesheet_SmallFonts_SeaGreen.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 317, .Name = "Small Fonts Periwinkle", .StylesheetFile = "stylesheet_SmallFonts_Periwinkle.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 318, .Name = "Small Fonts Teal Violet", .StylesheetFile = "stylesheet_SmallFonts_TealViolet.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 319, .Name = "Small Fonts Steel Blue", .StylesheetFile = "stylesheet_SmallFonts_SteelBlue.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 323, .Name = "Small Fonts Olive", .StylesheetFile = "stylesheet_SmallFonts_Olive.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 324, .Name = "Small Fonts Red Periwinkle", .StylesheetFile = "stylesheet_SmallFonts_RedPeriwinkle.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 327, .Name = "Small Fonts Steel", .StylesheetFile = "stylesheet_SmallFonts_Steel.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 329, .Name = "Small Fonts Rose", .StylesheetFile = "stylesheet_SmallFonts_Rose.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 330, .Name = "Small Fonts Orange", .StylesheetFile = "stylesheet_SmallFonts_Orange.css"})
        SchemesToRemap.Add(New ClassLib.SILOrganization.SchemeInfo With {.Id = 331, .Name = "Small Fonts Windows XP Blue", .StylesheetFile = "stylesheet_SmallFonts_WindowsXPBlue.css"})


        'Update inst db for schemes to remap, remaps those using a removed custom scheme to the default scheme (if we've removed the file)
        For Each cs In SchemesToRemap
            ' Reads the names of organizations on this scheme before updating them, so the log can
            ' name each one that gets moved.
            Dim builder As SQLBasicBuilder = New SQLBasicBuilder(siGlobs.objWrap, "institutions", True).AddColumnToSelect("Name").AddAndToWhere($"SchemeID={cs.Id}")
            Try
                Using rs As IRecordset = builder.SelectQuery()
                    ' If no organization uses this scheme, no update is issued for it.
                    If rs.EOF Then
                        Continue For 'move onto next scheme
                    End If
                    ' Every institution row with the old SchemeID moves in one statement. For
                    ' example, every organization on SchemeID 14 gets DefaultScheme.Id.
                    Dim sql = $"UPDATE institutions SET SchemeID={DefaultScheme.Id} WHERE SchemeID={cs.Id}"
                    If siGlobs.objWrap.DoUpdateQuery(sql, Nothing) Then
                        ' The recordset was opened before the UPDATE, so its rows are exactly the
                        ' organizations that were just switched.
                        While Not rs.EOF
                            siGlobs.objDebug.Log(40, $"{ModName}Organization '{rs("Name")}' is using an unsupported scheme '{cs.Name}' and has been updated to use the default scheme '{DefaultScheme.Name}'.")
                            rs.MoveNext()
                        End While
                    Else
                        UpdateSchemes = 10
                        errStr = "Unable to update Institutions SchemeID field"
                        Return UpdateSchemes
                    End If
                End Using

            Catch ex as Exception
                ' An exception from the select, the update or the log loop ends up here. Remaps
                ' already applied in earlier loop passes are not rolled back.
                UpdateSchemes = 10
                errStr = "Unable to read Institutions Name field"
                Return UpdateSchemes
            End Try

        Next

        'Update inst db for schemes we are keeping in the db. We need to keep these in the db to run the app so their logos work 
        'other schemes do not have logos, and keeping the name also doesn't work bc scheme names change
        For Each s In SchemesToRemove.Where(AddressOf InstitutionExistsForScheme)
            ' A retired scheme that passes InstitutionExistsForScheme is appended here and later
            ' re-inserted with its old Id. For example, an organization on SchemeID 2 keeps that
            ' Id after the table is rebuilt.
            NewSchemes.Add(s) 'these dont' change and can't be remapped in the table
            siGlobs.objDebug.Log(40, $"{ModName}One or more organizations are using the supported '{s.Name}' scheme and the scheme will be available after the upgrade.")
        Next
        ' Organization 0 is forced onto the default scheme even if it used one of the retained
        ' schemes.
        Dim sql2 = $"UPDATE institutions SET SchemeID={DefaultScheme.Id} WHERE ID=0"
        If Not siGlobs.objWrap.DoUpdateQuery(sql2, Nothing) Then
            UpdateSchemes = 10
            errStr = "Unable to update System Org SchemeID field"
            Return UpdateSchemes
        End If

        'delete the images that were logos for the files we removed. they were for 2 schemes that are new schemes
        'and their old image names from the past are used for new schemes, so we want to remove thsoe logos from the system org
        System.IO.File.Delete(FileUtility.ConcatDirs(WebDir, "images", "InstLogos", "logobig_0.gif"))
        ' File.Delete does not fail when the file is already gone, so a rerun after these logos
        ' were removed passes this step.
        System.IO.File.Delete(FileUtility.ConcatDirs(WebDir, "images", "InstLogos", "logoright_0.gif"))

        'remove the records in the db for the old schemes we removed. they should get remaped
        Dim tblschm_schemes As String = "schemes WHERE ID < 1000" 'leave in the high ID schemes we add for our own admin users
        ' This emptying must come after the institution updates above. Scheme rows are deleted
        ' here and then only NewSchemes is re-added, so no organization is left pointing at a
        ' remapped Id unless that Id is also in SILOrganization.Schemes.
        UpdateSchemes = EmptyATable(tblschm_schemes, errStr)

        ' If emptying fails, nothing is re-inserted and its status is returned as it stands.
        If siGlobs.objUtility.IsWorseThan(UpdateSchemes, 40) Then
            Return UpdateSchemes
        End If

        ' Re-adds the current list plus the retained retired schemes, stopping at the first failed
        ' insert, just as CreateSchemes does.
        For Each sc As ClassLib.SILOrganization.SchemeInfo In NewSchemes
            Dim Msg as string = $"Adding Scheme: {sc.Name}"
            ShowStatusMsg(Msg)
            UpdateSchemes = AddOneScheme(sc, errStr)
            If siGlobs.objUtility.IsWorseThan(UpdateSchemes, 40) Then
                GoTo Donothing
            End If
        Next

' Execution falls through after this label. The function returns the implicit UpdateSchemes
' variable, which holds the last AddOneScheme status, or the EmptyATable status if NewSchemes was
' empty.
Donothing:

        Dim Msg2 as string = " "
        ShowStatusMsg(Msg2)

    End Function

    ''' <summary>
    ''' Creates organization 0, named "(System)", using the given password in both password
    ''' arguments, then sets its user lockout settings. It returns 30 at the first failed step and
    ''' 40 otherwise.
    ''' </summary>
    Public Function AddInst0(ByRef Inst0PW As String, ByRef ErrStr As String) As String
        Dim ErrNsp As Integer = 40
        Dim Unused1 As String = String.Empty
        Dim Unused2 As String = String.Empty
        Dim Unused3 As String = String.Empty
        ' Now is concatenated as text, so the description records the local date and time of the
        ' install.
        Dim Description As String = "Created by install " & Now

        ShowStatusMsg("Adding Org 0")

        ' Under Option Strict Off, comparing the CStr result with 0 converts it back to a number,
        ' so any negative InstAdd result counts as failure.
        If CStr(siGlobs.objEngine.orgEngine.InstAdd("(System)", Inst0PW, Inst0PW, Description, Unused1, Unused3, Unused2, "")) < 0 Then
            ErrStr = "Unable to add institution 0: " & siGlobs.objEngine.ErrorDescription
            Return 30 'Failed to add so return
        End If
        
        ' Runs only after organization 0 exists, because these settings are applied to
        ' organization 0.
        If Not siGlobs.objEngine.orgEngine.InstChangeUserLockoutSettings(0, 5, 6, 0) Then
            ErrStr = "Unable to set institution 0 Lockout Settings: " & siGlobs.objEngine.ErrorDescription
            Return 30
        End If


        AddInst0 = ErrNsp
    End Function

    ''' <summary>
    ''' Sets the application name and stores an encryption key for organization "0" derived from the
    ''' passphrase. It returns 10 if any check fails and 40 otherwise.
    ''' </summary>
    Public Function CreateInst0EncryptionKey(ByRef PassPhrase As String, ByRef ErrStr As String) As String

        Dim retval As Integer
        Dim ErrNsp As Integer = 40

        siGlobs.objCrypt.AppName = "siLock"
        If Err.Number <> 0 Then
            ErrNsp = 10
            ErrStr = "Unable to set default institution's encryption key: " & Err.Description
        End If

        ' A nonzero return is a failure, and its code goes into the message. For example, a return
        ' of 5 gives "...; error 5".
        retval = siGlobs.objCrypt.SetInstitutionKey("0", PassPhrase)
        If retval <> 0 Then
            ErrNsp = 10
            ErrStr = "Unable to set default institution's encryption key; error " & CStr(retval)
        End If

        ' The checks run in sequence, so when several fail, ErrStr keeps the message from the last
        ' one.
        If Err.Number <> 0 Then
            ErrNsp = 10
            ErrStr = "Unable to set default institution's encryption key: " & Err.Description
        End If
        CreateInst0EncryptionKey = ErrNsp
    End Function

    ''' <summary>
    ''' Inserts a wildcard host permit for InstID 10 only when no matching row exists, so reruns
    ''' return 40 without inserting.
    ''' </summary>
    Public Function AddHostPermits(ByRef ErrStr As String) As String
        Dim ErrNsp As Integer = 40
        Dim tblpermits_hostpermits As String
        Dim retval As Boolean
        Dim fields As SILDictionary(Of String, String) ' Fields collection for hostpermits row 

        ' The existence test matches only InstID, Priority and PermitID. A row with those three
        ' values but a different Host or Rule still counts as present.
        tblpermits_hostpermits = "SELECT 1 FROM hostpermits WHERE InstID=10 AND Priority=99999 AND PermitID=16"
        If Not siGlobs.objWrap.Exists(tblpermits_hostpermits, retval) Then

            ' Every value is passed as a string, and DoInsertQuery receives them as
            ' column-to-value pairs for the hostpermits row.
            fields = New SILDictionary(Of String, String)(String.Empty)
            'work with collection
            fields.Add("InstID", "10")
            fields.Add("Rule", "1")
            fields.Add("Host", "*.*.*.*")
            fields.Add("Priority", "99999")
            fields.Add("PermitID", "16")
            fields.Add("Comment", "IP Lockout Wildcard")

            ErrNsp = siGlobs.objWrap.DoInsertQuery("hostpermits", fields, Nothing, False)
            If siGlobs.objUtility.IsWorseThan(ErrNsp, 40) Then 'Failed to insert host permit
                ' The status comes from DoInsertQuery, while the message detail comes from the
                ' legacy Err object.
                ErrStr = "Unable to add hostpermits: " & Err.Description
            Else
                siGlobs.objDebug.Log(50, ModName & "Added hostpermit for inst 10")
            End If


        Else
            ' An existing row leaves ErrNsp at its initial 40, so this path reports success.
            siGlobs.objDebug.Log(50, ModName & "Default hostpermit for inst 10 already present")
        End If

        AddHostPermits = ErrNsp
    End Function

#End Region
End Module

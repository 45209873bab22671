Partial Module CreateTables

    ''' <summary>
    ''' True when at least one organization uses the scheme (UpdateSchemes keeps such schemes).
    ''' </summary>
    Private Function InstitutionExistsForScheme(scheme As ValvoVex.DMZ.ClassLib.SILOrganization.SchemeInfo) As Boolean
        Return siGlobs.objWrap.Exists("SELECT 1 FROM institutions WHERE SchemeID=" & CStr(scheme.Id) & " LIMIT 1", False)
    End Function

    ''' <summary>
    ''' The named field of the current record: the recordset's indexer, in the form the conversions call it.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function Field(rs As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset, name As String) As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.DataField
        Return rs(name)
    End Function

End Module

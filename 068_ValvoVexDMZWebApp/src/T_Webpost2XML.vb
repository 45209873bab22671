' Turns query string and form fields into a string of tags, where each value becomes one
' SILUtility.MakeTag result, and leaves that string in BufferOut. Translate walks the query string
' first and the form second, so query tags always come before form tags. Keys starting with the
' reserved prefixes "silock:" or "valvovex_" in any case are skipped, except the two email keys,
' each of which adds one "email" tag. The constructor keeps the caller's SILGlobals, whose
' MyRequest and objDebug must be set before Translate runs.
Option Strict On
Option Explicit On

Imports System
Imports System.Web
Imports ValvoVex.DMZ.ClassLib

''' <summary>
''' Translates user-defined query string and form variables into XML tags
''' </summary>
Public Class T_Webpost2XML

    Private siGlobs As SILGlobals
    ''' <summary>
    ''' Holds the concatenated output of the last Translate call; callers read it after Translate
    ''' returns.
    ''' </summary>
    Public BufferOut As String

    Dim ObjName As String

    Public Sub New(ByRef MyGlobs As SILGlobals)
        siGlobs = MyGlobs
        ObjName = "T_Webpost2XML."
    End Sub

    Public Function Translate() As Integer

        Dim MethName As String = ObjName & "Translate:"
        Dim MethReturn As Integer = ErrNum.NoErr

        siGlobs.objDebug.Log(LogLevel.low, MethName & "Parameters:(none)")

        Dim strCustomXML As String
        Dim intIdx1 As Integer, instr_Value As String
        Dim instr_Key As String
        Dim astr_Temp() As String
        Dim instr_LCaseKey As String
        Dim int_Uboint_Temp1 As Integer
        Dim int_CustomTagCount As Integer
        Dim int_FormTagCount As Integer

        strCustomXML = ""

        '** loop through quesrystring collection to check for user-defined variables
        For intIdx1 = 0 To (siGlobs.MyRequest.QueryString.Count - 1)

            instr_Key = siGlobs.MyRequest.QueryString.GetKey(intIdx1)
            astr_Temp = siGlobs.MyRequest.QueryString.GetValues(instr_Key)

            ' Mid(key,1,7) and Mid(key,1,9) take the first 7 and 9 characters, so "SILOCK:Name"
            ' and "ValvoVex_Id" both count as reserved, while "silockx" does not.
            If ((LCase(Mid(instr_Key, 1, 7)) <> "silock:") And (LCase(Mid(instr_Key, 1, 9)) <> "valvovex_")) Then
                instr_LCaseKey = LCase(instr_Key)
                If (Not (astr_Temp Is Nothing)) Then
                    int_Uboint_Temp1 = UBound(astr_Temp)
                    ' A repeated key yields several values: "Size=1&Size=2" gives two tags named
                    ' "size", since the key is lowercased. The counter is never reset, so the log
                    ' shows a running total across keys.
                    For intIdx2 As Integer = 0 To int_Uboint_Temp1
                        instr_Value = Trim(SILUtility.XHTMLClean(astr_Temp(intIdx2), True))
                        strCustomXML = strCustomXML & SILUtility.MakeTag(instr_LCaseKey, instr_Value)
                        int_CustomTagCount += 1
                    Next intIdx2
                    siGlobs.objDebug.Log(LogLevel.low, MethName & "Retrieved " & CStr(int_CustomTagCount) & " values of query variable " & instr_Key)
                End If
            Else
                If ((LCase(instr_Key) = "silock:email") Or (LCase(instr_Key) = "valvovex_email")) Then
                    ' Indexing QueryString by key returns all values for that key joined by
                    ' commas, so a repeated email key produces one tag rather than one per value.
                    strCustomXML = strCustomXML & SILUtility.MakeTag("email", SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString(instr_Key), True))
                End If
                siGlobs.objDebug.Log(LogLevel.low, MethName & "Skipped MIDMZ query variable:" & instr_Key)
            End If
        Next intIdx1

        '** loop through variables in form collection to check for user-defined variables
        For intIdx1 = 0 To (siGlobs.MyRequest.Form.Count - 1)
            instr_Key = siGlobs.MyRequest.Form.GetKey(intIdx1)
            astr_Temp = siGlobs.MyRequest.Form.GetValues(instr_Key)
            ' Unlike in the query loop, the Nothing check here wraps the reserved-key branch as
            ' well.
            If (astr_Temp IsNot Nothing) Then
                If ((LCase(Mid(instr_Key, 1, 7)) <> "silock:") And (LCase(Mid(instr_Key, 1, 9)) <> "valvovex_")) Then
                    instr_LCaseKey = LCase(instr_Key)
                    int_Uboint_Temp1 = UBound(astr_Temp)
                    For intIdx2 As Integer = 0 To int_Uboint_Temp1
                        instr_Value = Trim(SILUtility.XHTMLClean(astr_Temp(intIdx2), True))
                        strCustomXML = strCustomXML & SILUtility.MakeTag(instr_LCaseKey, instr_Value)
                        int_FormTagCount += 1
                    Next intIdx2
                    siGlobs.objDebug.Log(LogLevel.low, MethName & "retrieved " & CStr(int_FormTagCount) & " values for form variable:" & instr_Key)
                Else
                    If ((LCase(instr_Key) = "silock:email") Or (LCase(instr_Key) = "valvovex_email")) Then
                        instr_Value = siGlobs.MyRequest.Form(instr_Key)
                        strCustomXML = strCustomXML & SILUtility.MakeTag("email", SILUtility.XHTMLClean(instr_Value, True))
                    End If
                    siGlobs.objDebug.Log(LogLevel.low, MethName & "Skipped MIDMZ form variable:" & instr_Key)
                End If
            End If
        Next intIdx1

        BufferOut = strCustomXML

        If (MethReturn = ErrNum.NoErr) Then
            siGlobs.objDebug.Log(LogLevel.mid, MethName & "Returned Valid XML")
        Else
            siGlobs.objDebug.Log(MethReturn, MethName & "Failed")
        End If

        Return MethReturn

    End Function

End Class

' Renders statistics as GIF images for an ASP.NET page. Main calls SILGraph_Main and logs any
' exception it throws. SILGraph_Main builds the shared siGlobs context, resolves the current user
' and dispatches on Arg01 to one graph function, whose bytes land in _OutputBytes and _MemStream
' for the caller to send with ContentType and HeaderContentDisposition. The graph functions either
' parse comma-separated series from the request arguments or run per-institution SQL against the
' log, Files and Folders tables. They then pass string or Long arrays to DrawBarGraph,
' DrawLineGraph or DrawColorBar, which draw with System.Drawing and save a GIF into memory. When
' the user cannot be resolved, an XSL-rendered error document is written straight to the response
' instead of an image.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' One instance serves one request: SILGraph_Main replaces siGlobs and fills the output fields, so
''' the properties hold meaningful values only after Main has returned.
''' </summary>
Public Class SILGraph

    ''' <summary>
    ''' Request context created in SILGraph_Main; most graph and drawing functions read arguments,
    ''' the user, logging or the database wrapper through it, so none of them may run before
    ''' SILGraph_Main has assigned it.
    ''' </summary>
    Private siGlobs As ValvoVex.DMZ.ClassLib.SILGlobals
    ''' <summary>
    ''' Zero means the user was resolved and a graph was drawn; SILGraph_Main sets 2050 when the
    ''' user record cannot be read or there is no username, which switches it to the error-page
    ''' branch.
    ''' </summary>
    Public ErrorCode As Integer
    Public ErrorDescription As String

#Region " Member Variables & Supporting Class Instantiations"

    ' I *think* these should be private and only exposed to calling functions via accessors to allow timely marshalling
    Private _LabelBrush As Brush = Brushes.Black
    ''' <summary>
    ''' Axis colour for the two transfer-volume line graphs; the other line graphs pass Color.Gray
    ''' instead.
    ''' </summary>
    Private _AxisColor As Color = Color.LightGray
    ''' <summary>
    ''' Bitmap width in pixels for the database bar graphs and the transfer-volume line graphs; the
    ''' series-from-arguments graphs take their width from Arg04 instead.
    ''' </summary>
    Private _GraphWidth As Integer = 420
    ''' <summary>
    ''' A horizontal axis label equal to this text suppresses both that label and its graduation
    ''' line in DrawLineGraph, so dense series can be labelled sparsely.
    ''' </summary>
    Private Const SkipLabel As String = "(n)"

    ''' <summary>
    ''' Every drawing function saves with ImageFormat.Gif, which this MIME type matches.
    ''' </summary>
    Private _ContentType As String = "image/gif"
    Private _HeaderContentLength As String
    Private _HeaderContentDisposition As String
    ''' <summary>
    ''' Receives a copy of _OutputBytes after a successful dispatch and stays empty when the chosen
    ''' graph function returns Nothing; after the write its position is at the end, so a reader must
    ''' seek to 0 or use ToArray.
    ''' </summary>
    Private _MemStream As New System.IO.MemoryStream()
    ''' <summary>
    ''' Holds the GIF bytes from the selected graph function; may be Nothing, or the two-byte array
    ''' {0,0} when a transfer graph is refused.
    ''' </summary>
    Private _OutputBytes As Byte()

#End Region

#Region " Class Properties "

    Public ReadOnly Property ContentType As String
        Get
            Return _ContentType
        End Get
    End Property

    Public ReadOnly Property HeaderContentLength As String
        Get
            Return _HeaderContentLength
        End Get
    End Property

    ''' <summary>
    ''' Set only on the success path of SILGraph_Main, so it is Nothing when the error page was
    ''' written instead.
    ''' </summary>
    Public ReadOnly Property HeaderContentDisposition As String
        Get
            Return _HeaderContentDisposition
        End Get
    End Property

    Public ReadOnly Property MemStream As System.IO.MemoryStream
        Get
            Return _MemStream
        End Get
    End Property

    Public ReadOnly Property OutputBytes() As Byte()
        Get
            Return _OutputBytes
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Entry point for the page: any exception from SILGraph_Main, including failed numeric
    ''' conversions of request arguments, is logged with its stack trace and swallowed, so the
    ''' caller sees whatever output fields were set before the failure.
    ''' </summary>
    Public Sub Main(ByRef parmRequest As System.Web.HttpRequest,
                ByRef parmResponse As System.Web.HttpResponse,
                ByRef parmSession As System.Web.SessionState.HttpSessionState,
                ByRef parmApplicationState As System.Web.HttpApplicationState,
                ByRef parmPage As System.Web.UI.Page)
        Try
            Me.SILGraph_Main(parmRequest, parmResponse, parmSession, parmApplicationState, parmPage)
        Catch ex As Exception
            siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev0_Customer_Error, "SILGraph: Caught exception: " & ex.Message)
            siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev0_Customer_Error, "SILGraph: Exception stack trace: " & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the whole request in a fixed order: initialise the context, resolve the user, then
    ''' either render a graph or write an error page, and finally clean up the context.
    ''' </summary>
    Public Sub SILGraph_Main(ByRef parmRequest As System.Web.HttpRequest,
            ByRef parmResponse As System.Web.HttpResponse,
            ByRef parmSession As System.Web.SessionState.HttpSessionState,
            ByRef parmApplicationState As System.Web.HttpApplicationState,
            ByRef parmPage As System.Web.UI.Page)

        siGlobs = New ValvoVex.DMZ.ClassLib.SILGlobals
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        siGlobs.InitVariables(True)

        siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev5_Detail_Logic_Flow, "---------------------- ViewGraph.aspx starting ------------------------")

        ' After this call the Arg properties are read: Arg01 picks the graph, Arg02 carries the
        ' institution ID for database-backed graphs, and Arg04 onward carry the width, series and
        ' scale for the others.
        siGlobs.GetIncomingVariables(False)

        ' An empty value means no logged-in user in this session.
        Dim username As String = siGlobs.objSession.GetValue("MyUsername")

        Dim longTermInstID As Integer
        ' Without a username the user object acts anonymously in the institution named by the
        ' long-term cookie; a missing or non-numeric cookie is swallowed and leaves the ID at 0.
        If username = "" Then
            Try
                longTermInstID = Convert.ToInt32(siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value)
            Catch
            End Try
            siGlobs.objUser.ActAsAnonymousInInst(longTermInstID)
        End If

        Dim sTemp As String = "ViewGraph.aspx:Main:" & "Filling In User Object for Username '" & username & "':"
        ' A whitespace-only username skips the anonymous setup above yet still lands in the
        ' no-username branch here; either way an absent user ends with ErrorCode 2050, so
        ' anonymous visitors always get the error page rather than a graph.
        If Trim(username) <> "" Then
            If siGlobs.objUser.fillInfo(username, False, "", False) = ClassLib.SILError.e_NoError Then
                siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev6_Maximum_Detail, sTemp & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & siGlobs.objUser.InstID)
            Else 'couldn't read the database
                ' Localised message 43000, used when fillInfo reports a failure for an existing
                ' username.
                ErrorDescription = siGlobs.objI11N.GetMsg(43000)
                ErrorCode = 2050
                siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev2_Write_Calls_And_Failures, sTemp & "ERROR: " & ErrorDescription)
            End If
        Else 'No username
            ErrorDescription = siGlobs.objI11N.GetMsg(43001)
            ErrorCode = 2050
        End If

        ' Dispatch on the lower-cased graph name; database graphs receive Arg02 as the institution
        ' ID and use their default row or day counts, while the rest read series straight from the
        ' arguments.
        If ErrorCode = 0 Then
            Select Case LCase(siGlobs.Arg01)
                Case "transfercount"
                    _OutputBytes = TransferCount(siGlobs.Arg02)
                Case "transferbytes"
                    _OutputBytes = TransferBytes(siGlobs.Arg02)
                Case "folderbytes"
                    _OutputBytes = FolderBytes(siGlobs.Arg02)
                Case "topuploaders"
                    _OutputBytes = TopUploaders(siGlobs.Arg02)
                Case "topdownloaders"
                    _OutputBytes = TopDownloaders(siGlobs.Arg02)
                Case "currentdiskusage"
                    _OutputBytes = CurrentDiskUsage()
                Case "memorygraph"
                    _OutputBytes = MemoryGraph()
                Case "cpugraph"
                    _OutputBytes = CPUGraph()
                Case "xfercountgraph"
                    _OutputBytes = XferCountGraph()
                Case "xfersizegraph"
                    _OutputBytes = XferSizeGraph()
                Case Else
                    ' No other graphs are implemented, so we'll just display a generic default
                    _OutputBytes = GenericGIF()
            End Select

            ' A refused database graph returns Nothing, leaving the stream empty.
            If Not _OutputBytes Is Nothing Then _MemStream.Write(_OutputBytes, 0, _OutputBytes.Length)

            ' ContentType is actually hard coded above to "image/gif", otherwise we could set it here

            _HeaderContentDisposition = "inline; filename=""graph.gif"""

        Else 'ErrorCode
            ' Error path: message 43002 prefixed to the specific description is wrapped with the
            ' user's identity XML in a Worksheet element and rendered through
            ' downloadfileerror25.xsl directly into the response, so the output fields stay unset.
            Dim sMsg As String = siGlobs.objI11N.GetMsg(43002) & " " & ErrorDescription
            Dim ErrXML As String
            ErrXML = siGlobs.objUser.XMLIdentity("") & ClassLib.SILUtility.MakeTag("Message", sMsg)
            ErrXML = ClassLib.SILUtility.MakeTag("Worksheet", ErrXML)
            siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev2_Write_Calls_And_Failures, "SILView Error:" & sMsg)
            siGlobs.MyResponse.Write(siGlobs.objUtility.XMerge(ErrXML, "downloadfileerror25.xsl"))
        End If

        ' Runs on both branches, but is skipped when an exception escapes above, since Main
        ' catches it outside this method.
        siGlobs.CleanupVariables()

    End Sub

    ' Create a bar graph consisting of multiple sets (series) of bars from a set of samples
    ' Each sample has a value (0 up to MaxData) and a Label (to appear beneath the bar graph vertices)
    ' Each series that is provided gets its own color
    Private Function DrawBarGraph(ByVal Width As Integer, ByVal Spacing As Integer, ByVal FontSize As Integer, ByVal NSamples As Integer, ByVal DataLineWidth As Integer, _
                                   ByVal Labels() As String, ByVal MaxData As Double, ByVal AxisLabelBrush As Brush, _
                                   ByRef Data1() As String, ByVal Data1Color As Color, Optional ByRef Data2() As String = Nothing, Optional ByVal Data2Color As Color = Nothing, _
                                   Optional ByRef Data3() As String = Nothing, Optional ByVal Data3Color As Color = Nothing, Optional ByRef Data4() As String = Nothing, _
                                   Optional ByVal Data4Color As Color = Nothing) _
                           As Byte()

        Dim NDataArrays, i, x, y, x2, y2 As Integer
        Dim MyBarPen As System.Drawing.Pen
        ' Half the pen width, so each bar's stroke is offset to sit inside its slot rather than
        ' straddling the slot's top; Integer conversion rounds half to even, so width 5 gives 2.
        Dim LineOffset As Integer = CType(DataLineWidth / 2, Int32)
        Dim MyStream As New System.IO.MemoryStream

        ' Counts the series to size each sample's band, but each series always draws in its own
        ' fixed slot (Data3 at the third offset), so the band height matches only when series are
        ' supplied from Data1 onward.
        NDataArrays = 0
        If Not Data1 Is Nothing Then NDataArrays += 1
        If Not Data2 Is Nothing Then NDataArrays += 1
        If Not Data3 Is Nothing Then NDataArrays += 1
        If Not Data4 Is Nothing Then NDataArrays += 1
        ' A zero maximum (for example when no rows came back) becomes 1, so the divisions below
        ' stay finite and zero values fall to their 1-pixel minimum.
        If MaxData = 0.0 Then MaxData = 1.0

        ' Worked numbers for the database bar graphs (Width 420, Spacing 3, FontSize 8, one
        ' series, line width 5): ddWidth 414, gHeight 6+8+8+2 = 24 pixels per sample, and ten
        ' samples give a bitmap 246 pixels high.
        Dim ddWidth As Integer = Width - Spacing * 2
        Dim gHeight As Integer = Spacing * 2 + NDataArrays * (DataLineWidth + Spacing) + FontSize + LineOffset
        Dim NHeight As Integer = gHeight * NSamples + Spacing * 2

        Dim MyBitMap As New Bitmap(Width, NHeight, Imaging.PixelFormat.Format24bppRgb)
        Dim MyGraph As Graphics = Graphics.FromImage(MyBitMap)
        Dim myFont As New System.Drawing.Font(FontFamily.GenericSansSerif, FontSize, FontStyle.Regular)

        MyGraph.Clear(Color.White)

        x = Spacing

        ' Data and Labels are read from index 1 to NSamples, so index 0 of each array is ignored
        ' and each array needs at least NSamples+1 elements.
        For i = 1 To NSamples
            ' Each sample's band starts with its label at y; the first bar sits 2*Spacing+FontSize
            ' below it, and each further series another DataLineWidth+Spacing lower.
            y = Spacing + (i - 1) * gHeight
            y2 = y + Spacing * 2 + FontSize

            If Not Data1 Is Nothing Then
                MyBarPen = New Pen(Data1Color, DataLineWidth)
                ' Bar length scales with the value over MaxData: with the numbers above, half the
                ' maximum gives 3 + 414*0.5 = 210. String values are converted to Double here, so
                ' a non-numeric entry throws.
                x2 = x + ddWidth * (CType(Data1(i), Double) / MaxData)
                ' Keeps a visible 1-pixel bar for zero values.
                If x2 = x Then x2 = x + 1
                MyGraph.DrawLine(MyBarPen, x, y2 + LineOffset, x2, y2 + LineOffset)
                MyBarPen.Dispose()
            End If

            If Not Data2 Is Nothing Then
                MyBarPen = New Pen(Data2Color, DataLineWidth)
                x2 = x + ddWidth * (CType(Data2(i), Double) / MaxData)
                If x2 = x Then x2 = x + 1
                MyGraph.DrawLine(MyBarPen, x, y2 + LineOffset + DataLineWidth + Spacing, x2, y2 + LineOffset + DataLineWidth + Spacing)
                MyBarPen.Dispose()
            End If

            If Not Data3 Is Nothing Then
                MyBarPen = New Pen(Data3Color, DataLineWidth)
                x2 = x + ddWidth * (CType(Data3(i), Double) / MaxData)
                If x2 = x Then x2 = x + 1
                MyGraph.DrawLine(MyBarPen, x, y2 + LineOffset + (DataLineWidth + Spacing) * 2, x2, y2 + LineOffset + (DataLineWidth + Spacing) * 2)
                MyBarPen.Dispose()
            End If

            If Not Data4 Is Nothing Then
                MyBarPen = New Pen(Data4Color, DataLineWidth)
                x2 = x + ddWidth * (CType(Data4(i), Double) / MaxData)
                If x2 = x Then x2 = x + 1
                MyGraph.DrawLine(MyBarPen, x, y2 + LineOffset + (DataLineWidth + Spacing) * 3, x2, y2 + LineOffset + (DataLineWidth + Spacing) * 3)
                MyBarPen.Dispose()
            End If

            MyGraph.DrawString(Labels(i), myFont, AxisLabelBrush, x, y)
        Next
        ' Graphics and font are released before the bitmap is saved as GIF into the memory stream
        ' whose bytes are returned.
        MyGraph.Dispose()
        myFont.Dispose()

        MyBitMap.Save(MyStream, Imaging.ImageFormat.Gif)
        MyBitMap.Dispose()

        Return MyStream.ToArray()

    End Function

    ' Create a line graph consisting of multiple arrays from samples taken at intervals across the entire timespan
    ' Each sample has a value (0 up to MaxData) and a Label (to appear beneath the bar graph vertices)
    ' Each series that is provided gets its own color

    Private Function DrawLineGraph(
                                  ByVal Height As Integer,
                                  ByVal Width As Integer,
                                  ByVal Spacing As Integer,
                                  ByVal FontSize As Integer,
                                  ByVal NSamples As Integer,
                                  ByVal DataLineWidth As Integer,
                                  ByVal UnitsText As String,
                                  ByVal AxisColor As Color,
                                  ByVal AxisShowHorz As Boolean,
                                  ByVal AxisShowVert As Boolean,
                                  ByVal AxisLabelsHorz() As String,
                                  ByVal AxisLabelBrush As Brush,
                                  ByVal VLabelWidth As Integer,
                                  ByVal MinData As Double,
                                  ByVal MaxData As Double,
                                  ByRef Data1() As String,
                                  ByVal Data1Color As Color,
                                  Optional ByRef Data2() As String = Nothing,
                                  Optional ByVal Data2Color As Color = Nothing,
                                  Optional ByRef Data3() As String = Nothing,
                                  Optional ByVal Data3Color As Color = Nothing,
                                  Optional ByRef Data4() As String = Nothing,
                                  Optional ByVal Data4Color As Color = Nothing) As Byte()

        ' Decimal labels are kept only for the two narrowest ranges (step 0.5 or 0.2); every wider
        ' range uses whole-number labels.
        Dim UseDecimal As Boolean = True

        Dim SpanOfData As Double = MaxData - MinData
        Dim MyText As String
        Dim TenPower As Long = 1
        Dim MaxCeiling, MinFloor, NLines As Long
        Dim NumberOfVertLabels As Integer = 11
        Dim GraduationMarker, i, x, y, xText, yText As Integer
        Dim VLabelStep As Double = 0
        Dim VLabels(NumberOfVertLabels) As String
        Dim ThisVLabel As Double
        Dim Width1, hFloor, VStep, HStep, VBott As Integer

        ' Scales the span down by factors of 1000 until it is at most 1000, recording the factor
        ' in TenPower; a span of 25,000 becomes 25 with TenPower 1000, and the axis is then
        ' labelled in thousands.
        While SpanOfData > 1000
            SpanOfData = SpanOfData / 1000
            TenPower = TenPower * 1000
        End While
        ' With that example and MinData 0, MaxCeiling is 25, MinFloor 0 and NLines 25.
        MaxCeiling = CType(Math.Ceiling(SpanOfData), Int64)
        MinFloor = CType(Math.Floor(MinData / TenPower), Int64)
        NLines = MaxCeiling - MinFloor

        ' Picks a label step so that ten steps cover at least NLines, and resets MaxCeiling to
        ' exactly MinFloor plus ten steps; NLines 25 falls in the >20 case, giving step 5 and a
        ' top of 50, labelled 0, 5, ... 50.
        If NLines > 500 Then
            UseDecimal = False
            VLabelStep = 100
            MaxCeiling = MinFloor + 1000
        ElseIf NLines > 200 Then
            UseDecimal = False
            VLabelStep = 50
            MaxCeiling = MinFloor + 500
        ElseIf NLines > 100 Then
            UseDecimal = False
            VLabelStep = 20
            MaxCeiling = MinFloor + 200
        ElseIf NLines > 50 Then
            UseDecimal = False
            VLabelStep = 10
            MaxCeiling = MinFloor + 100
        ElseIf NLines > 20 Then
            UseDecimal = False
            VLabelStep = 5
            MaxCeiling = MinFloor + 50
        ElseIf NLines > 10 Then
            UseDecimal = False
            VLabelStep = 2
            MaxCeiling = MinFloor + 20
        ElseIf NLines > 5 Then
            UseDecimal = False
            VLabelStep = 1
            MaxCeiling = MinFloor + 10
        ElseIf NLines > 2 Then
            VLabelStep = 0.5
            MaxCeiling = MinFloor + 5
        Else
            VLabelStep = 0.2
            MaxCeiling = MinFloor + 2
        End If
        ' VLabels is declared with upper bound 11 and filled from 1 to 11, one label per
        ' graduation, the first being the axis itself at MinFloor.
        For i = 1 To NumberOfVertLabels
            ThisVLabel = MinFloor + (i - 1) * VLabelStep
            If UseDecimal Then
                VLabels(i) = Format(ThisVLabel, "0.0")
            Else
                VLabels(i) = CType(ThisVLabel, Int32)
            End If
        Next

        ' leave some space at the bottom of the bitmap graph for a label
        hFloor = Height - (Spacing * 2 + FontSize)

        ' Layout for the transfer graphs (Height 180, Width 420, Spacing 3, FontSize 8,
        ' VLabelWidth 24, 10 samples): hFloor 166, Width1 30, VUseHeight 163, HStep floor(362/9) =
        ' 40, VStep floor(162/10) = 16, and VBott 161, the pixel height of the full vertical
        ' scale.
        Width1 = Spacing * 2 + VLabelWidth
        Dim VUseHeight As Integer = Height - Spacing - (Spacing * 2 + FontSize)
        ' NSamples must be at least 2: with 1 the divisor is zero and the infinite result cannot
        ' be stored in an Integer.
        HStep = Math.Floor((Width - Spacing - Width1 - VLabelWidth - 1) / (NSamples - 1))
        VStep = Math.Floor((VUseHeight - 1) / (NumberOfVertLabels - 1))
        VBott = (NumberOfVertLabels - 1) * VStep + 1

        Dim MyStream As New System.IO.MemoryStream
        Dim MyBitMap As New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        Dim MyGraph As Graphics = Graphics.FromImage(MyBitMap)
        Dim MyBarPen As New System.Drawing.Pen(AxisColor, 1)
        Dim myFont As New System.Drawing.Font(FontFamily.GenericSansSerif, FontSize, FontStyle.Regular)

        MyGraph.Clear(Color.White)

        'X axis
        MyGraph.DrawLine(MyBarPen, Width1, hFloor, Width - Spacing - VLabelWidth, hFloor)

        'Vertical graduations, and labels
        For GraduationMarker = 1 To NSamples - 1
            ' Graduation g sits g steps right of the Y axis; with AxisShowHorz a full-height grid
            ' line is drawn, otherwise only a 2-pixel tick above the axis.
            x = Width1 + HStep * GraduationMarker
            If AxisLabelsHorz(GraduationMarker) <> SkipLabel Then
                If AxisShowHorz Then
                    MyGraph.DrawLine(MyBarPen, x, Spacing, x, hFloor)
                Else
                    MyGraph.DrawLine(MyBarPen, x, hFloor - 2, x, hFloor)
                End If
            End If
        Next

        'Y axis
        MyGraph.DrawLine(MyBarPen, Width1, Spacing, Width1, hFloor)

        'Horizontal graduations, and labels
        For GraduationMarker = 1 To NumberOfVertLabels - 1
            ' Horizontal lines at each VStep above the floor; the tenth lands VBott-1 pixels up,
            ' at the top of the scale.
            y = hFloor - VStep * GraduationMarker
            If AxisShowVert Then
                MyGraph.DrawLine(MyBarPen, Width1, y, Width - Spacing - VLabelWidth, y)
            Else
                MyGraph.DrawLine(MyBarPen, Width1, y, Width1 + 2, y)
            End If
        Next
        For GraduationMarker = 1 To NumberOfVertLabels
            ' Each vertical label is centred on its graduation by lifting it by half the font
            ' size; label 1 sits at the floor.
            y = CType(hFloor - VStep * (GraduationMarker - 1) - Math.Floor(FontSize / 2), Int32)
            MyText = VLabels(GraduationMarker)
            MyGraph.DrawString(MyText, myFont, AxisLabelBrush, Spacing, y)
        Next
        For GraduationMarker = 1 To NSamples
            If AxisLabelsHorz(GraduationMarker) <> SkipLabel Then
                ' Horizontal label g is placed at sample g's x position, Width1 + (g-1)*HStep,
                ' shifted left by a third of HStep so the text roughly centres on it; with HStep
                ' 40 the shift is 13 pixels.
                x = CType(Width1 + HStep * (GraduationMarker - 1) - Math.Floor(HStep / 3), Int32)
                MyText = AxisLabelsHorz(GraduationMarker)
                MyGraph.DrawString(MyText, myFont, AxisLabelBrush, x, hFloor + Spacing)
            End If
        Next
        ' Scale caption: the TenPower multiplier, then "x" and the units, placed near the top of
        ' the plot at y = hFloor + Spacing - VBott, which is 8 with the numbers above.
        MyText = siGlobs.objUtility.CommaNotateNumber(TenPower) & " x " & UnitsText
        MyGraph.DrawString(MyText, myFont, AxisLabelBrush, Width1 + Spacing, hFloor + Spacing - VBott)

        ' Series are drawn from Data4 down to Data1, so Data1 is painted last and stays on top
        ' where lines overlap; all share the scale computed above.
        If Not Data4 Is Nothing Then DrawLineData(MyGraph, Data4, NSamples, Data4Color, DataLineWidth, Width1, HStep, hFloor, VBott, MaxCeiling, MinFloor, TenPower)
        If Not Data3 Is Nothing Then DrawLineData(MyGraph, Data3, NSamples, Data3Color, DataLineWidth, Width1, HStep, hFloor, VBott, MaxCeiling, MinFloor, TenPower)
        If Not Data2 Is Nothing Then DrawLineData(MyGraph, Data2, NSamples, Data2Color, DataLineWidth, Width1, HStep, hFloor, VBott, MaxCeiling, MinFloor, TenPower)
        If Not Data1 Is Nothing Then DrawLineData(MyGraph, Data1, NSamples, Data1Color, DataLineWidth, Width1, HStep, hFloor, VBott, MaxCeiling, MinFloor, TenPower)
        MyGraph.Dispose()
        MyBarPen.Dispose()
        myFont.Dispose()

        MyBitMap.Save(MyStream, Imaging.ImageFormat.Gif)
        MyBitMap.Dispose()

        Return MyStream.ToArray()
    End Function

    ''' <summary>
    ''' Draws one stacked horizontal bar in which each value (indices 0 to NSamples-1, unlike the
    ''' other graphs) gets a segment proportional to its share of the total, painted with the
    ''' matching brush.
    ''' </summary>
    Private Function DrawColorBar(ByVal Width As Integer, ByVal Spacing As Integer, ByVal NSamples As Integer, ByVal DataLineWidth As Integer, ByRef Data() As Long, ByVal DataColor() As Brush) As Byte()
        Dim Height As Integer = DataLineWidth + Spacing * 2
        Dim DispMax As Long
        Dim i, x, xL, xW As Integer
        Dim MyBrush As Brush
        Dim xLast As Integer = 0

        ' The total is the sum of all values; an all-zero input becomes 1, so each segment gets
        ' width 0 instead of dividing by zero.
        For i = 0 To NSamples - 1
            DispMax = DispMax + Data(i)
        Next
        If DispMax = 0 Then DispMax = 1
        siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev6_Maximum_Detail, "DispMax=" & DispMax)

        Dim MyStream As New System.IO.MemoryStream
        Dim ddWidth As Integer = Width - Spacing * 2
        Dim MyBitMap As New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        Dim MyGraph As Graphics = Graphics.FromImage(MyBitMap)

        MyGraph.Clear(Color.White)
        For i = 0 To NSamples - 1
            MyBrush = DataColor(i)
            xL = xLast
            ' Segment width is the value's share of ddWidth: with Width 200, Spacing 0 and values
            ' 30 and 70, the segments are 60 and 140 pixels wide, starting at x 0 and 60.
            xW = ddWidth * (Data(i) / DispMax)
            xLast = xLast + xW
            siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev6_Maximum_Detail, "x=" & xL & " xW=" & xW & " xLast=" & xLast)
            ' FillRectangle takes x, y, width and height, so each segment is xW+Spacing wide and
            ' Spacing+DataLineWidth tall, offset by Spacing from the edges.
            MyGraph.FillRectangle(MyBrush, xL + Spacing, Spacing, xW + Spacing, Spacing + DataLineWidth)
        Next
        MyGraph.Dispose()

        MyBitMap.Save(MyStream, Imaging.ImageFormat.Gif)
        MyBitMap.Dispose()
        Return MyStream.ToArray()
    End Function

    ''' <summary>
    ''' Plots one series as NNN-1 connected segments through samples 1 to NNN at xRule +
    ''' (i-1)*xEleWidth; a raw range of (MaxData-MinData)*TenPower maps onto xHeight pixels above
    ''' xFloor.
    ''' </summary>
    Private Sub DrawLineData(ByRef MyG As Graphics, ByRef MyData() As String, ByVal NNN As Integer, ByVal MyColor As Color, ByVal MyWidth As Integer, ByVal xRule As Integer, ByVal xEleWidth As Integer, ByVal xFloor As Integer, ByVal xHeight As Integer, ByVal MaxData As Long, ByVal MinData As Long, ByVal TenPower As Long)
        Dim MyPen As New Pen(MyColor, MyWidth)
        Dim x1, y1, x2, y2, i As Integer
        ' With the earlier example (MaxCeiling 50, MinFloor 0, TenPower 1000) this is 50,000, so a
        ' value of 25,000 rises 161*0.5 = 80.5, which CInt rounds to 80, giving y 86 on a floor of
        ' 166.
        Dim AdjMaxData As Long = (MaxData - MinData) * TenPower
        For i = 1 To NNN - 1
            x1 = (i - 1) * xEleWidth + xRule
            ' MyData holds strings; the subtraction converts them to numbers, so every entry from
            ' 1 to NNN must be numeric.
            y1 = xFloor - CInt((MyData(i) - MinData) * xHeight / AdjMaxData)
            x2 = i * xEleWidth + xRule
            y2 = xFloor - CInt((MyData(i + 1) - MinData) * xHeight / AdjMaxData)
            MyG.DrawLine(MyPen, x1, y1, x2, y2)
        Next
        MyPen.Dispose()
    End Sub

#Region "Graph Functions"

    ' this is a placeholder so that we can display it instead of a broken image and still do debug=3 logging for the rest of the image tags
    Function GenericGIF() As Byte()
        ' A fixed 240x60 image with a green title, returned for any graph name the dispatcher does
        ' not recognise.
        Dim MyStream As New System.IO.MemoryStream
        Dim MyBitMap As New Bitmap(240, 60, Imaging.PixelFormat.Format24bppRgb)
        Dim MyGraph As Graphics = Graphics.FromImage(MyBitMap)
        Dim MyFont As New System.Drawing.Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular)
        MyGraph.Clear(Color.White)
        MyGraph.DrawString("ValvoVex Transfer Graph Viewer", MyFont, Brushes.Green, 2, 2)
        MyGraph.Dispose()
        MyFont.Dispose()
        MyBitMap.Save(MyStream, Imaging.ImageFormat.Gif)
        MyBitMap.Dispose()
        Return MyStream.ToArray()
    End Function

    ''' <summary>
    ''' Builds a five-segment usage bar from Arg05 to Arg09 (green, red, purple, blue, black) with
    ''' width Arg04, no spacing and a 12-pixel bar; the arrays have 11 slots, but only 0 to 4 are
    ''' used, and non-numeric arguments throw on the implicit conversion to Long.
    ''' </summary>
    Function CurrentDiskUsage() As Byte()
        Dim MyData(10) As Long
        Dim MyColor(10) As Brush

        MyData(0) = siGlobs.Arg05 : MyColor(0) = Brushes.Green
        MyData(1) = siGlobs.Arg06 : MyColor(1) = Brushes.Red
        MyData(2) = siGlobs.Arg07 : MyColor(2) = Brushes.Purple
        MyData(3) = siGlobs.Arg08 : MyColor(3) = Brushes.Blue
        MyData(4) = siGlobs.Arg09 : MyColor(4) = Brushes.Black

        Return DrawColorBar(siGlobs.Arg04, 0, 5, 12, MyData, MyColor)
    End Function

    ''' <summary>
    ''' Plots a single series from comma-separated values in Arg05 with labels in Arg06, width
    ''' Arg04, scale minimum 0 and scale maximum Arg07, in KB.
    ''' </summary>
    Function MemoryGraph() As Byte()
        Dim MyData() As String = Split(siGlobs.Arg05, ",")
        Dim MyLabels() As String = Split(siGlobs.Arg06, ",")
        ' Split gives a zero-based array and NSam is its upper bound, so for "0,5,7" NSam is 2 and
        ' only elements 1 and 2 are plotted, because the drawing loops start at index 1; at least
        ' three values are needed, and Arg06 must have as many entries.
        Dim NSam As Integer = MyData.GetUpperBound(0)
        Dim Height As Integer = 140
        Dim Width As Integer = siGlobs.Arg04
        Dim FontSize As Integer = 4
        Dim DataLineWidth As Integer = 8

        Return DrawLineGraph(
        Height,
        Width,
        FontSize,
        DataLineWidth,
        NSam,
        1,
        "KB",
        Color.Gray,
        True,
        True,
        MyLabels,
        Brushes.Gray,
        18,
        0,
        siGlobs.Arg07,
        MyData,
        Color.Green
        )

    End Function

    ''' <summary>
    ''' Same layout as MemoryGraph, with a blue series captioned as a CPU percentage and Arg07 as
    ''' the scale maximum.
    ''' </summary>
    Function CPUGraph() As Byte()
        Dim MyData() As String = Split(siGlobs.Arg05, ",")
        Dim MyLabels() As String = Split(siGlobs.Arg06, ",")
        Dim NSam As Integer = MyData.GetUpperBound(0)
        Dim Height As Integer = 140
        Dim Width As Integer = siGlobs.Arg04
        Dim FontSize As Integer = 4
        Dim DataLineWidth As Integer = 8

        Return DrawLineGraph(
        Height,
        Width,
        FontSize,
        DataLineWidth,
        NSam,
        1,
        "% of CPU",
        Color.Gray,
        True,
        True,
        MyLabels,
        Brushes.Gray,
        18,
        0,
        siGlobs.Arg07,
        MyData,
        Color.Blue
        )

    End Function

    ''' <summary>
    ''' Two series, Arg05 in red and Arg06 in blue, with labels from Arg07 and the scale maximum
    ''' from Arg08; NSam comes from Arg05 alone, so Arg06 and Arg07 need at least as many entries.
    ''' </summary>
    Function XferSizeGraph() As Byte()
        Dim MyData() As String = Split(siGlobs.Arg05, ",")
        Dim MyData2() As String = Split(siGlobs.Arg06, ",")
        Dim MyLabels() As String = Split(siGlobs.Arg07, ",")
        Dim NSam As Integer = MyData.GetUpperBound(0)
        Dim Height As Integer = 140
        Dim Width As Integer = siGlobs.Arg04
        Dim FontSize As Integer = 4
        Dim DataLineWidth As Integer = 8

        Return DrawLineGraph(
        Height,
        Width,
        FontSize,
        DataLineWidth,
        NSam,
        1,
        "bytes",
        Color.Gray,
        True,
        True,
        MyLabels,
        Brushes.Gray,
        18,
        0,
        siGlobs.Arg08,
        MyData, Color.Red,
        MyData2, Color.Blue
        )

    End Function

    ''' <summary>
    ''' Same as XferSizeGraph, but captioned as a count of transfers.
    ''' </summary>
    Function XferCountGraph() As Byte()
        Dim MyData() As String = Split(siGlobs.Arg05, ",")
        Dim MyData2() As String = Split(siGlobs.Arg06, ",")
        Dim MyLabels() As String = Split(siGlobs.Arg07, ",")
        Dim NSam As Integer = MyData.GetUpperBound(0)
        Dim Height As Integer = 140
        Dim Width As Integer = siGlobs.Arg04
        Dim FontSize As Integer = 4
        Dim DataLineWidth As Integer = 8

        Return DrawLineGraph(
        Height,
        Width,
        FontSize,
        DataLineWidth,
        NSam,
        1,
        "# of Transfers",
        Color.Gray,
        True,
        True,
        MyLabels,
        Brushes.Gray,
        18,
        0,
        siGlobs.Arg08,
        MyData, Color.Red,
        MyData2, Color.Blue
        )

    End Function

    ''' <summary>
    ''' Bar graph of the NumEntries folders holding the most non-deleted file bytes, for one
    ''' institution or, with InstID 0, across all institutions.
    ''' </summary>
    Function FolderBytes(ByRef InstID As String, Optional ByRef NumEntries As Integer = 10) As Byte()
        Dim MyData(NumEntries) As String
        Dim MyLabels(NumEntries) As String
        Dim i, MyMax As Integer
        Dim MyDispMax As Long

        Dim mySQL As String
        Dim mySQL_WHERE As String = String.Empty
        ' And binds tighter than Or, so this allows permission 20 or more within the user's own
        ' institution, or 40 or more for any institution; both sides are always evaluated, so a
        ' non-numeric InstID throws even for a level-40 user.
        If (CType(siGlobs.objUser.Permission, Int32) >= 20) And siGlobs.objUser.InstID = CInt(InstID) Or (CType(siGlobs.objUser.Permission, Int32) >= 40) Then
            ' InstID 0 leaves the query unfiltered, so it reports every institution, and the
            ' labels below then name each row's Org.
            If CInt(InstID) > 0 Then
                mySQL_WHERE = "AND Files.InstID='" & CInt(InstID) & "' "
            End If
            ' The LEFT JOIN combined with Folders.ID IS NOT NULL keeps only files whose folder row
            ' exists; results are sorted largest first and capped at NumEntries rows.
            mySQL = "SELECT Folders.InstID,Folders.ID,Folders.FolderPath,COALESCE(SUM(Files.FileSize), 0) AS TotalSize FROM Files " &
                    "LEFT JOIN Folders ON Files.FolderID=Folders.ID " &
                    "WHERE (Files.Deleted='0' OR Files.Deleted IS NULL) AND Files.FolderID <> 0 AND Folders.ID IS NOT NULL " & mySQL_WHERE &
                    "GROUP BY Folders.ID, Folders.FolderPath, Folders.InstID " &
                    "ORDER BY TotalSize DESC LIMIT " & NumEntries & ";"

            Dim rs As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            siGlobs.objWrap.DoReadQuery(mySQL, rs, True, True)
            Using rs
                ' NumEntries is cut to the row count so DrawBarGraph draws only filled slots,
                ' while the arrays keep their original size; with no rows the result is a graph
                ' only 6 pixels high.
                If NumEntries > rs.RecordCount Then NumEntries = rs.RecordCount
                i = 1
                Do Until rs.EOF
                    ' Rows arrive largest first, so the first total is already the maximum and the
                    ' later comparison only confirms it; totals are stored as text because
                    ' DrawBarGraph takes string arrays.
                    If i = 1 Then MyDispMax = CType(rs("Totalsize").Value, Int64)
                    MyData(i) = CType(rs("TotalSize").Value, Int64)
                    MyLabels(i) = rs("FolderPath").Value & " (" & siGlobs.objUtility.CommaNotateNumber(CType(rs("TotalSize").Value, Int64)) & " bytes)"
                    If CInt(InstID) = 0 Then
                        MyLabels(i) = MyLabels(i) & " (Org #" & rs("InstID").Value & ")"
                    End If
                    If CType(rs("TotalSize").Value, Int64) > MyDispMax Then MyDispMax = CType(rs("TotalSize").Value, Int64)
                    i = i + 1
                    rs.MoveNext()
                Loop
            End Using

            Return DrawBarGraph(_GraphWidth, 3, 8, NumEntries, 5, MyLabels, MyDispMax, _LabelBrush, MyData, Color.Green)
        Else
            ' Refusal returns Nothing, so SILGraph_Main sends no image bytes.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Bar graph of the users with the largest summed XferSize over successful XferFromUser log
    ''' actions, excluding the Automation account, each labelled with the user's real name.
    ''' </summary>
    Function TopUploaders(ByRef InstID As String, Optional ByRef NumEntries As Integer = 5) As Byte()

        Dim MyData(NumEntries) As String
        Dim MyLabels(NumEntries) As String
        Dim i As Integer
        Dim MyDispMax As Long = 0

        Dim mySql As String
        Dim mySql_WHERE As String = String.Empty
        ' Same permission rule as FolderBytes.
        If (CType(siGlobs.objUser.Permission, Int32) >= 20) And siGlobs.objUser.InstID = CInt(InstID) Or (CType(siGlobs.objUser.Permission, Int32) >= 40) Then
            If CInt(InstID) > 0 Then
                mySql_WHERE = " AND log.InstID='" & CInt(InstID) & "' "
            End If
            ' users.Username IS NOT NULL drops log rows without a matching user; sums are grouped
            ' per user and institution, so a user active in two institutions can appear twice.
            mySql = "SELECT log.Username,SUM(log.XferSize) AS xsize,users.RealName AS RName,log.InstID FROM log " &
                    "LEFT JOIN users ON log.Username=users.Username " &
                    "WHERE action='" & ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.File.XferFromUser) &
                    "' AND log.Error='0' AND log.username != 'Automation' AND users.Username IS NOT NULL " & mySql_WHERE &
                    "GROUP BY log.Username,users.RealName,log.InstID " &
                    "ORDER BY xsize DESC LIMIT " & NumEntries & ";"

            Dim rs As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            siGlobs.objWrap.DoReadQuery(mySql, rs, True, True)
            Using rs
                If NumEntries > rs.RecordCount Then NumEntries = rs.RecordCount
                i = 1
                Do Until rs.EOF
                    If i = 1 Then MyDispMax = CType(rs("xsize").Value, Int64)
                    MyData(i) = CType(rs("xsize").Value, Int64)
                    MyLabels(i) = rs("RName").Value & " (" & siGlobs.objUtility.CommaNotateNumber(CType(rs("xsize").Value, Int64)) & " bytes)"
                    If CInt(InstID) = 0 Then
                        MyLabels(i) = MyLabels(i) & " (Org #" & rs("InstID").Value & ")"
                    End If
                    If MyData(i) > MyDispMax Then MyDispMax = MyData(i)
                    i = i + 1
                    rs.MoveNext()
                Loop
            End Using

            Return DrawBarGraph(_GraphWidth, 3, 8, NumEntries, 5, MyLabels, MyDispMax, _LabelBrush, MyData, Color.Red)

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same as TopUploaders, but over XferToUser actions and drawn in blue.
    ''' </summary>
    Function TopDownloaders(ByRef InstID As String, Optional ByRef NumEntries As Integer = 5) As Byte()
        Dim MyData(NumEntries) As String
        Dim MyLabels(NumEntries) As String
        Dim i As Integer
        Dim MyDispMax As Long = 0

        Dim mySql As String
        Dim mySql_WHERE As String = String.Empty
        If (CType(siGlobs.objUser.Permission, Int32) >= 20) And siGlobs.objUser.InstID = CInt(InstID) Or (CType(siGlobs.objUser.Permission, Int32) >= 40) Then
            If CInt(InstID) > 0 Then
                mySql_WHERE = " AND log.InstID='" & CInt(InstID) & "' "
            End If
            mySql = "SELECT log.Username,sum(log.XferSize) AS xsize,users.RealName AS RName,log.InstID FROM log " &
                    "LEFT JOIN users ON log.Username=users.Username " &
                    "WHERE action='" & ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.File.XferToUser) &
                    "' AND log.Error='0' AND log.username != 'Automation' AND users.Username IS NOT NULL " & mySql_WHERE &
                    "GROUP BY log.Username,users.RealName,log.InstID " &
                    "ORDER BY xsize DESC LIMIT " & NumEntries & ";"

            Dim rs As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            siGlobs.objWrap.DoReadQuery(mySql, rs, True, True)
            Using rs
                If NumEntries > rs.RecordCount Then NumEntries = rs.RecordCount
                i = 1
                Do Until rs.EOF
                    If i = 1 Then MyDispMax = CType(rs("xsize").Value, Int64)
                    MyData(i) = CType(rs("xsize").Value, Int64)
                    MyLabels(i) = rs("RName").Value & " (" & siGlobs.objUtility.CommaNotateNumber(CType(rs("xsize").Value, Int64)) & " bytes)"
                    If CInt(InstID) = 0 Then
                        MyLabels(i) = MyLabels(i) & " (Org #" & rs("InstID").Value & ")"
                    End If
                    If MyData(i) > MyDispMax Then MyDispMax = MyData(i)
                    i = i + 1
                    rs.MoveNext()
                Loop
            End Using

            Return DrawBarGraph(_GraphWidth, 3, 8, NumEntries, 5, MyLabels, MyDispMax, _LabelBrush, MyData, Color.Blue)
        Else
            Return Nothing
        End If

    End Function

#Region "Transfer Volume Graphs"

    ''' <summary>
    ''' Line graph of successful transfers per day, with XferToUser counts in Data1 (blue) and
    ''' XferFromUser counts in Data2 (red); days without log rows are filled with zero.
    ''' </summary>
    Function TransferCount(ByRef InstID As String, Optional ByRef NumDays As Integer = 10) As Byte()
        Dim DataTotals(NumDays) As String
        Dim Data1(NumDays) As String
        Dim Data2(NumDays) As String
        Dim DataLabels(NumDays) As String

        Dim MyDate As Date
        Dim i As Integer
        Dim MyStart As Long = 0
        Dim MyEnd As Long = Long.MaxValue

        Dim mySql As String
        Dim mySql_Temp As String = ""
        Dim dateCursor As String = ""
        Dim intCursor As String = ""

        Dim dataDate As Date
        Dim dataIntCursor As String = "0"
        Dim dataExtCursor As String = "0"
        Dim dataIntVal As Long = 0
        Dim dataExtVal As Long = 0

        Dim sKey As String = "TransferCount"
        If (CType(siGlobs.objUser.Permission, Int32) >= 20) And siGlobs.objUser.InstID = CInt(InstID) Or (CType(siGlobs.objUser.Permission, Int32) >= 40) Then
            If CInt(InstID) > 0 Then
                mySql_Temp = " AND InstID='" & CInt(InstID) & "' "
            End If
            Dim rsInt As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            Dim rsExt As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            ' Groups by day number, and since all rows in a group share one date, the rounded
            ' averages simply recover its year, month and day; ordering is newest first with LIMIT
            ' NumDays, so only the most recent days that had activity are returned.
            mySql = "SELECT  ROUND(AVG(YEAR(LogTime)),0) as xYear, " &
                    " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " &
                    " ROUND(AVG(DAY(LogTime)),0) as xDay, " &
                    " COUNT(*) AS Frequency FROM log " &
                    " WHERE Action IN ('" & ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.File.XferFromUser) &
                                  "') AND Error='" & 0 & "' " & mySql_Temp &
                     " GROUP BY TO_DAYS(LogTime) ORDER BY xYear DESC, xMonth DESC, xDay DESC" &
                    " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(mySql, rsInt, True, True)
            mySql = "SELECT  ROUND(AVG(YEAR(LogTime)),0) as xYear, " &
                    " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " &
                    " ROUND(AVG(DAY(LogTime)),0) as xDay, " &
                    " COUNT(*) AS Frequency FROM log " &
                    " WHERE Action IN ('" & ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.File.XferToUser) &
                    "') AND Error='" & 0 & "' " & mySql_Temp &
                    " GROUP BY TO_DAYS(LogTime) ORDER BY xYear DESC, xMonth DESC, xDay DESC" &
                    " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(mySql, rsExt, True, True)
            ' rsInt holds XferFromUser days and rsExt XferToUser days; both are walked backwards
            ' with MovePrevious, from their oldest row toward their newest, in step with the day
            ' cursor.
            Using rsInt
                Using rsExt

                    'Start at the end of the Recordsets
                    If Not rsInt.BOF Then rsInt.MoveLast()
                    If Not rsExt.BOF Then rsExt.MoveLast()

                    ' Both values are still 0 here, so the running maximum and minimum both begin
                    ' at 0; with non-negative counts the minimum passed to DrawLineGraph therefore
                    ' stays 0.
                    MyStart = GreaterOf(dataIntVal, dataExtVal)
                    MyEnd = LesserOf(dataIntVal, dataExtVal)

                    ' Walks from NumDays days ago up to today, filling slot NumDays-i, so slot 0
                    ' is the oldest day and slot NumDays is today; DrawLineGraph plots only slots
                    ' 1 to NumDays.
                    For i = NumDays To 0 Step -1
                        'Setup our date cursor
                        MyDate = Now()
                        dataDate = MyDate.Subtract(New TimeSpan(i, 0, 0, 0, 0))
                        dateCursor = dataDate.Month & "/" & dataDate.Day
                        ' Zero-padded yyyymmdd, so comparing these strings as Long orders them by
                        ' date.
                        intCursor = Right("0000" & (dataDate.Year), 4) & Right("00" & (dataDate.Month), 2) & Right("00" & (dataDate.Day), 2)

                        'Get all data between the current date cursor and the beginning of the data structure
                        Do While CLng(dataIntCursor) < CLng(intCursor) And Not rsInt.BOF
                            ' Rows are read until the last one read is on or after the cursor day;
                            ' a row later than the cursor stays held in dataIntVal for a later
                            ' cursor, and once BOF is reached the last row read stays current.
                            dataIntVal = rsInt("Frequency").Value
                            dataIntCursor = Right(("0000" & rsInt("xYear").Value), 4) & Right(("00" & rsInt("xMonth").Value), 2) & Right(("00" & rsInt("xDay").Value), 2)
                            rsInt.MovePrevious()
                        Loop

                        'Get all data between the current date cursor and the beginning of the data structure
                        Do While CLng(dataExtCursor) < CLng(intCursor) And Not rsExt.BOF
                            dataExtVal = rsExt("Frequency").Value
                            dataExtCursor = Right(("0000" & rsExt("xYear").Value), 4) & Right(("00" & rsExt("xMonth").Value), 2) & Right(("00" & rsExt("xDay").Value), 2)
                            rsExt.MovePrevious()
                        Loop

                        'Assign data if found, or 0 to data container
                        If dataIntCursor = intCursor Then Data2(NumDays - i) = dataIntVal Else Data2(NumDays - i) = 0
                        ' A held value counts only when its date equals the cursor; otherwise that
                        ' day had no rows and gets 0.
                        If dataExtCursor = intCursor Then Data1(NumDays - i) = dataExtVal Else Data1(NumDays - i) = 0

                        'Add both Int and Ext together to produce TOTALS.
                        DataTotals(NumDays - i) = CLng(Data1(NumDays - i)) + CLng(Data2(NumDays - i))
                        'Now mark the label for this index.
                        DataLabels(NumDays - i) = dateCursor

                        ' The running maximum over both series becomes MaxData for the graph; the
                        ' string entries are converted to Long for the comparison.
                        MyStart = GreaterOf(MyStart, Data1(NumDays - i))
                        MyStart = GreaterOf(MyStart, Data2(NumDays - i))
                        MyEnd = LesserOf(MyEnd, Data1(NumDays - i))
                        MyEnd = LesserOf(MyEnd, Data2(NumDays - i))
                    Next
                End Using
            End Using

            ' Height 180 and VLabelWidth 24 give the layout traced in DrawLineGraph; MyEnd is
            ' passed as the minimum and MyStart as the maximum.
            Return DrawLineGraph(180, _GraphWidth, 3, 8, NumDays, 3, "Xfers / Day", _AxisColor, True, True, DataLabels, _LabelBrush, 24, MyEnd, MyStart, Data1, Color.Blue, Data2, Color.Red)
        Else
            ' Refusal logs the attempt and returns two zero bytes, which SILGraph_Main writes to
            ' the stream like any image.
            siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev3_Read_Calls_And_Failures, "Possible unauthorized attempt to view " & sKey & " for Org #" & InstID)
            Return New Byte() {0, 0}
        End If

    End Function
    ''' <summary>
    ''' Same algorithm as TransferCount, but summing XferSize per day, so the values are bytes and
    ''' the scale often needs a TenPower above 1.
    ''' </summary>
    Function TransferBytes(ByRef InstID As String, Optional ByRef NumDays As Integer = 10) As Byte()
        Dim DataTotals(NumDays) As String
        Dim Data1(NumDays) As String
        Dim Data2(NumDays) As String
        Dim DataLabels(NumDays) As String

        Dim MyDate As Date
        Dim i As Integer
        Dim MyStart As Long = 0
        Dim MyEnd As Long = Long.MaxValue
        Dim mySql As String

        Dim mySql_Temp As String = ""
        Dim dateCursor As String = ""
        Dim intCursor As String = ""

        Dim dataDate As Date
        Dim dataIntCursor As String = "0"
        Dim dataExtCursor As String = "0"
        Dim dataIntVal As Long = 0
        Dim dataExtVal As Long = 0
        Dim sKey As String = "TransferBytes"

        If (CType(siGlobs.objUser.Permission, Int32) >= 20) And siGlobs.objUser.InstID = CInt(InstID) Or (CType(siGlobs.objUser.Permission, Int32) >= 40) Then
            If CInt(InstID) > 0 Then
                mySql_Temp = " AND InstID='" & CInt(InstID) & "' "
            End If
            Dim rsInt As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            Dim rsExt As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = Nothing
            mySql = "SELECT  ROUND(AVG(YEAR(LogTime)),0) as xYear, " &
                    " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " &
                    " ROUND(AVG(DAY(LogTime)),0) as xDay, " &
                    " SUM(XferSize) AS size FROM log " &
                    " WHERE Action IN ('" & ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.File.XferFromUser) &
                        "') AND Error='" & 0 & "' " & mySql_Temp &
                    " GROUP BY TO_DAYS(LogTime) ORDER BY xYear DESC, xMonth DESC, xDay DESC" &
                    " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(mySql, rsInt, True, True)
            mySql = "SELECT  ROUND(AVG(YEAR(LogTime)),0) as xYear, " &
                    " ROUND(AVG(MONTH(LogTime)),0) as xMonth, " &
                    " ROUND(AVG(DAY(LogTime)),0) as xDay, " &
                    " SUM(XferSize) AS size FROM log " &
                    " WHERE Action IN ('" & ValvoVex.DMZ.Core.AuditLogActions.GetActionString(ValvoVex.DMZ.Core.AuditLogActions.File.XferToUser) &
                        "') AND Error='" & 0 & "' " & mySql_Temp &
                    " GROUP BY TO_DAYS(LogTime) ORDER BY xYear DESC, xMonth DESC, xDay DESC" &
                    " LIMIT " & NumDays & ";"
            siGlobs.objWrap.DoReadQuery(mySql, rsExt, True, True)
            Using rsInt
                Using rsExt
                    'Start at the end of the Recordsets
                    If Not rsInt.BOF Then rsInt.MoveLast()
                    If Not rsExt.BOF Then rsExt.MoveLast()

                    MyStart = GreaterOf(dataIntVal, dataExtVal)
                    MyEnd = LesserOf(dataIntVal, dataExtVal)

                    For i = NumDays To 0 Step -1
                        'Setup our date cursor
                        MyDate = Now()
                        dataDate = MyDate.Subtract(New TimeSpan(i, 0, 0, 0, 0))
                        dateCursor = dataDate.Month & "/" & dataDate.Day
                        intCursor = Right("0000" & (dataDate.Year), 4) & Right("00" & (dataDate.Month), 2) & Right("00" & (dataDate.Day), 2)

                        'Get all data between the current date cursor and the beginning of the data structure
                        Do While CLng(dataIntCursor) < CLng(intCursor) And Not rsInt.BOF
                            dataIntVal = rsInt("size").Value
                            dataIntCursor = Right(("0000" & rsInt("xYear").Value), 4) & Right(("00" & rsInt("xMonth").Value), 2) & Right(("00" & rsInt("xDay").Value), 2)
                            rsInt.MovePrevious()
                        Loop

                        'Get all data between the current date cursor and the beginning of the data structure
                        Do While CLng(dataExtCursor) < CLng(intCursor) And Not rsExt.BOF
                            dataExtVal = rsExt("size").Value
                            dataExtCursor = Right(("0000" & rsExt("xYear").Value), 4) & Right(("00" & rsExt("xMonth").Value), 2) & Right(("00" & rsExt("xDay").Value), 2)
                            rsExt.MovePrevious()
                        Loop

                        'Assign data if found, or 0 to data container
                        If dataIntCursor = intCursor Then Data2(NumDays - i) = dataIntVal Else Data2(NumDays - i) = 0
                        If dataExtCursor = intCursor Then Data1(NumDays - i) = dataExtVal Else Data1(NumDays - i) = 0
                        'Add both Int and Ext together to produce TOTALS.
                        DataTotals(NumDays - i) = CLng(Data1(NumDays - i)) + CLng(Data2(NumDays - i))
                        'Now mark the label for this index.
                        DataLabels(NumDays - i) = dateCursor

                        MyStart = GreaterOf(MyStart, Data1(NumDays - i))
                        MyStart = GreaterOf(MyStart, Data2(NumDays - i))
                        MyEnd = LesserOf(MyEnd, Data1(NumDays - i))
                        MyEnd = LesserOf(MyEnd, Data2(NumDays - i))
                    Next
                End Using
            End Using

            Return DrawLineGraph(180, _GraphWidth, 3, 8, NumDays, 3, "Bytes / Day", _AxisColor, True, True, DataLabels, _LabelBrush, 24, MyEnd, MyStart, Data1, Color.Blue, Data2, Color.Red)
        Else
            siGlobs.objDebug.Log(ClassLib.DebugLevels.Debug_Lev3_Read_Calls_And_Failures, "Possible unauthorized attempt to view " & sKey & " for Org #" & InstID)
            Return New Byte() {0, 0}
        End If

    End Function
    ''' <summary>
    ''' Returns Val2 on ties; used for the running maximum of daily values.
    ''' </summary>
    Function GreaterOf(ByVal Val1 As Long, ByVal Val2 As Long) As Long
        If Val1 > Val2 Then
            Return Val1
        Else
            Return Val2
        End If
    End Function
    ''' <summary>
    ''' Returns Val2 on ties; used for the running minimum of daily values.
    ''' </summary>
    Function LesserOf(ByVal Val1 As Long, ByVal Val2 As Long) As Long
        If Val1 < Val2 Then
            Return Val1
        Else
            Return Val2
        End If
    End Function
#End Region

#End Region

End Class

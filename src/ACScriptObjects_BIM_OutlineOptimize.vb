' Turns closed room outlines (regions or polylines on the source layers) into straight wall
' polylines on a destination layer, dropping segments no longer than the cleaning distance.
' executeFunction does the work inside one document lock and one transaction. It collects the
' outlines, links each outline's segments into a closed ring, orients the ring clockwise, and then
' walks each ring from its longest segment to draw one polyline per wall run. The properties at
' the end of the class feed it the layer filter, the destination layer and the length threshold,
' and the setters reject bad input by keeping the old value.
Imports Bricscad.ApplicationServices

Imports System.Reflection

<Serializable()> Public Class AcScriptObjects_BIM_OutlineOptimize
    Inherits CBoxBase

    ''' <summary>
    ''' Layer filter for the outlines to read. An empty value here is turned into "*" in
    ''' executeFunction, and the SourceLayer setter stores "*" for blank input.
    ''' </summary>
    Private pSourceLayer As String = ""
    ''' <summary>
    ''' Name handed to createLayer for the new polylines. Only the DestLayer setter changes it, and
    ''' that setter rejects names with disallowed characters.
    ''' </summary>
    Private pDestLayer As String = ""
    ''' <summary>
    ''' Length threshold for segments. A segment no longer than this is skipped during the walk, and
    ''' the value also goes to findEndSegment to decide where a wall run ends.
    ''' </summary>
    Private pMaxDistToClean As Double = 0.1
    ''' <summary>
    ''' Deflection tolerance in radians, passed only to findEndSegment. No property in this class
    ''' exposes it, so the run uses this value unless something else sets the field.
    ''' </summary>
    Private pMaxDeflectionAngRad As Double = 0.001

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any language code beginning with "DE", in any case, gets the German text, and every
            ' other code falls back to English. Each language switch in this class uses the same
            ' test.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "BIM-Raum Außengrenze optimieren/segmentieren"
            Else
                Return "BIM-Space-Outline optimize/segment"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "BIM-Raum Außengrenze optimieren/segmentieren"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "BIM-Space-Outline optimize/segment"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the numeric language code, unlike the other texts,
            ' which test the short code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BIMDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "BIM-Raum Außengrenze optimieren/segmentieren"
            Else
                Return "BIM-Space-Outline optimize/segment"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds a multi-line help text by appending lines separated by vbNewLine. It covers the
    ''' purpose, an example and the straight-segment limitation.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim FuncDescriptionLong As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            FuncDescriptionLong = "Diese Funktion evaluiert eine Raumgrenze, entfernt kurze Segmente und legt daraus neue Polylinien an"
            FuncDescriptionLong &= vbNewLine & "Z.B. wenn die Raumgrenze zu einer Türoffnung ein Stück nach außen reicht, wird dies reduziert."
            FuncDescriptionLong &= vbNewLine & "Das Ergebnis sind dann je Raum und je Wand gerade Polylinien vom Startpunkt bis Endpunkt der jeweiligen Wand."
            FuncDescriptionLong &= vbNewLine & "Einschränkung aktuell: nur gerade Segmente."
        Else
            FuncDescriptionLong = "This function evaluates the room outline, removes short segment and creates new polylines."
            FuncDescriptionLong &= vbNewLine & "E.g. if the room boundary to a door opening extends a little outwards, this is reduced."
            FuncDescriptionLong &= vbNewLine & "The result is for each of the walls of a room a straight polyline is created from startpoint to the endpoint of the wall."
            FuncDescriptionLong &= vbNewLine & "Current limitation: straight segments only."
        End If
        Return FuncDescriptionLong
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,priviVio"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2024-12-14"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2025-01-13"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    ''' <summary>
    ''' Does no setup and reports success. The Try only wraps the assignment.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim erg As Boolean = False
        Try
            erg = True
        Catch ex As Exception
        End Try
        Return erg
    End Function
    ''' <summary>
    ''' Returns False when the module is not activated or when an exception is caught. Any other
    ''' path returns True, even when nothing was committed because no outlines were found or an
    ''' unsupported type turned up.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim functionSucceeded As Boolean = True
        Dim thisAsmbly As Assembly = Assembly.GetExecutingAssembly
        If IsActivated(thisAsmbly) Then
            Dim SuccessCreate As Boolean = True
            ' The document lock and the transaction are both disposed by Using. A transaction that
            ' is not committed in the branch further down is discarded on dispose, so a partial
            ' run leaves the drawing unchanged.
            Using acDocLock As DocumentLock = AcadDoc.LockDocument()
                Using acTrans As Teigha.DatabaseServices.Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Try
                        Dim CntOutlinesCreated As Integer = 0
                        Dim acMSpaceTblRcd As Teigha.DatabaseServices.BlockTableRecord

                        'Layername für Filterung aufbereiten
                        Dim LayerFilter As String = pSourceLayer
                        ' Semicolons become commas so that several patterns work as one
                        ' comma-separated layer filter, e.g. "Walls*;Rooms" becomes
                        ' "Walls*,Rooms".
                        If String.IsNullOrWhiteSpace(LayerFilter) Then
                            LayerFilter = "*"
                        Else
                            LayerFilter = LayerFilter.Replace(";", ",")
                        End If

                        'registerAppname
                        CBoxBimBaseFunctions.TORTERIOBimRoom.registerEEDAppName(AcadDoc.Database, acTrans)

                        'Raumgrenzobjekte 
                        Dim acObjIdColl As Teigha.DatabaseServices.ObjectIdCollection =
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", LayerFilter, True, False, False, False, True)
                        ' An empty selection or Nothing skips all processing, posts a message
                        ' naming the configured filter, and prevents the commit.
                        If acObjIdColl IsNot Nothing AndAlso acObjIdColl.Count > 0 Then
                            Dim collOfRoomOutlines As New List(Of CBoxBimBaseFunctions.TORTERIOBimRoomOutline)
                            For Each RoomOL As Teigha.DatabaseServices.ObjectId In acObjIdColl
                                ' Ids that are invalid or already erased are skipped without a
                                ' message.
                                If RoomOL.IsValid AndAlso Not RoomOL.IsErased Then
                                    Dim acDBObj As Teigha.DatabaseServices.DBObject = acTrans.GetObject(RoomOL, Teigha.DatabaseServices.OpenMode.ForRead)
                                    ' Uses exact type equality, so an object of a type derived
                                    ' from Region or Polyline does not match here and goes to the
                                    ' unsupported branch.
                                    If acDBObj.GetType.Equals(GetType(Teigha.DatabaseServices.Region)) Then
                                        Dim acReg As Teigha.DatabaseServices.Region = CType(acDBObj, Teigha.DatabaseServices.Region)
                                        Dim RoomOutl As New CBoxBimBaseFunctions.TORTERIOBimRoomOutline(acReg)
                                        ' Outlines whose wrapper reports isValid False are dropped
                                        ' silently and do not block the run.
                                        If RoomOutl.isValid Then
                                            collOfRoomOutlines.Add(RoomOutl)
                                        End If
                                    ElseIf acDBObj.GetType.Equals(GetType(Teigha.DatabaseServices.Polyline)) Then
                                        Dim acPl As Teigha.DatabaseServices.Polyline = CType(acDBObj, Teigha.DatabaseServices.Polyline)
                                        Dim RoomOutl As New CBoxBimBaseFunctions.TORTERIOBimRoomOutline(acPl)
                                        If RoomOutl.isValid Then
                                            collOfRoomOutlines.Add(RoomOutl)
                                        End If
                                    Else
                                        'Sonstiger Typ - noch keine Aktion möglich
                                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Raumgrenze: Typ (noch) nicht unterstützt: '" & acDBObj.GetType.Name & "' / Handle: &h" & Hex(RoomOL.Handle.Value), Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                                        Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Type of room border not supported (yet): '" & acDBObj.GetType.Name & "' / Handle: &h" & Hex(RoomOL.Handle.Value), Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                                        End If
                                        ' One unsupported object stops the linking, the drawing
                                        ' and the commit for the whole selection. The loop still
                                        ' continues, so every unsupported object gets its own
                                        ' message.
                                        SuccessCreate = False
                                    End If
                                End If
                            Next

                            If SuccessCreate AndAlso collOfRoomOutlines.Count > 0 Then
                                'EIN- und AUSGEHENDES SEGMENT VERBINDEN
                                For Each RomOL As CBoxBimBaseFunctions.TORTERIOBimRoomOutline In collOfRoomOutlines
                                    ' For an outline with a single segment, segStart and segEnd
                                    ' are the same object, the inner loop runs zero times (0 To
                                    ' -1), and the segment becomes its own previous and next.
                                    Dim segStart As CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment = RomOL.Segments(0)
                                    Dim segEnd As CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment = RomOL.Segments(RomOL.Segments.Count - 1)

                                    'Verknüpfe ersten zu letztem Segment
                                    segStart.SegmentPrevious = segEnd

                                    'Verknüpfe alle anderen Segmente
                                    For ixC As Integer = 0 To RomOL.Segments.Count - 2
                                        Dim actSeg As CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment = RomOL.Segments(ixC)
                                        actSeg.SegmentNext = RomOL.Segments(ixC + 1)
                                    Next
                                    'Verknüpfe letztes Segment zu erstem
                                    segEnd.SegmentNext = segStart
                                    ' Marks the segment that wraps from the end of the outline
                                    ' back to its start.
                                    segEnd.pIsClosingSeg = True

                                    ' Runs only after the links are set, once per outline.
                                    RomOL.reorientToClockwise()
                                Next
                            End If

                            ' Repeats the guard from the linking pass, because model space must
                            ' only be opened for write when there is something to draw.
                            If SuccessCreate AndAlso collOfRoomOutlines.Count > 0 Then
                                acMSpaceTblRcd = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                                ' The layer id is created once and shared by all polylines from
                                ' all outlines.
                                Dim DestLayerId As Teigha.DatabaseServices.ObjectId = CBoxToolsCAD.createLayer(acTrans, AcadDoc.Database, pDestLayer)

                                'Bereinigen der einzelnen Objekte
                                For Each actualRoomOL As CBoxBimBaseFunctions.TORTERIOBimRoomOutline In collOfRoomOutlines
                                    ' Starting at the longest segment means the first visit draws
                                    ' a polyline, unless every segment of the outline is within
                                    ' the threshold. In that case each segment is only flagged,
                                    ' and the outline produces nothing.
                                    Dim longestSeg As CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment = actualRoomOL.findLongestSegment
                                    Dim actSeg As CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment = longestSeg
                                    ' Follows SegmentNext around the ring, wrapping over the
                                    ' closing segment, and stops at the first segment already
                                    ' flagged pSegIsHandled. This terminates because the segments
                                    ' were linked into a closed ring above and every segment
                                    ' visited is flagged, short ones included.
                                    While Not actSeg.pSegIsHandled
                                        ' The comparison is strict. With the default 0.1, a
                                        ' segment of length 0.1 is skipped, while one of 0.12
                                        ' starts a wall run.
                                        If actSeg.pDist > Me.MaxDistToClean Then
                                            'Markieren für polyline
                                            ' Finds the last segment of the wall run that starts
                                            ' here, using the length threshold and the deflection
                                            ' tolerance.
                                            Dim EndSeg As CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment = actualRoomOL.findEndSegment(actSeg, pMaxDistToClean, pMaxDeflectionAngRad)

                                            'Polyline zeichnen
                                            actSeg.createPline(acTrans, acMSpaceTblRcd, DestLayerId, EndSeg, actualRoomOL)
                                            ' Counts polylines, not outlines, so one room with
                                            ' four walls adds four to the count that is reported
                                            ' at the end.
                                            CntOutlinesCreated += 1
                                            ' The walk continues after the last segment of the run
                                            ' just drawn, so the segments inside that run are not
                                            ' visited again as start points.
                                            actSeg = EndSeg.SegmentNext
                                        Else
                                            ' A short segment is flagged so that the walk can stop
                                            ' when it comes around to it again, and no polyline
                                            ' starts from it.
                                            actSeg.pSegIsHandled = True
                                            actSeg = actSeg.SegmentNext
                                        End If
                                    End While
                                Next
                            End If
                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Raumgrenzobjekte lt. Layerfilter '" & pSourceLayer & "' gefunden.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No room outlines found based on layerfilter '" & pSourceLayer & "'.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                            End If
                            SuccessCreate = False
                        End If

                        ' The count message and the commit happen together. Without the commit,
                        ' the polylines created above are discarded with the transaction.
                        If SuccessCreate Then
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Raumgrenzen erzeugt: " & CntOutlinesCreated.ToString, True, , True)
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Room borders generated: " & CntOutlinesCreated.ToString, True, , True)
                            End If

                            acTrans.Commit()
                        End If
                    Catch ex As Exception
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung aufgetreten.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during conversion occured.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                        End If
                        functionSucceeded = False
                    End Try
                End Using
            End Using
        Else
            ' The activation check failed, so no lock or transaction is opened. The message names
            ' the registration app and the assembly.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").",
                                            Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").",
                                            Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End If
            functionSucceeded = False
        End If

        Return functionSucceeded
    End Function

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Source Layername")>
    <System.ComponentModel.Description("Layername of Room Outlines to evaluate (wildchar allowed, multiple items separated by ';')." & vbNewLine &
        "Layername der Raumgrenzen, welche zu analysieren sind (WildChar zulässig, Mehrfachangaben durch ';' getrennt)")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property SourceLayer As String
        Get
            ' Returns the stored text unchanged. The conversion of ";" to "," happens only when
            ' executeFunction builds its filter.
            Return pSourceLayer
        End Get
        Set(value As String)
            ' Blank or whitespace input is stored as "*", which means every layer.
            If String.IsNullOrWhiteSpace(value) Then
                pSourceLayer = "*"
            Else
                pSourceLayer = value
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Dest Layername")>
    <System.ComponentModel.Description("Layername für Polyline/Region to create." & vbNewLine &
        "Layername für Polylinie bzw. Region, die erstellt werden.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property DestLayer As String
        Get
            Return pDestLayer
        End Get
        Set(value As String)
            ' A name containing any disallowed character is rejected with a message box, and the
            ' previous name stays in effect. The check runs on the trimmed text, but the untrimmed
            ' value is what gets stored.
            If value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dest Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Dest Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pDestLayer = value
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("MaxDist to Clean")>
    <System.ComponentModel.Description("Minimum distance of segments to remove." & vbNewLine &
        "Minimaldistanz von Segementen, die bereinigt werden sollen")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property MaxDistToClean As Double
        Get
            Return pMaxDistToClean
        End Get
        Set(value As Double)
            ' Zero or negative values are rejected with a message box and the old threshold is
            ' kept. For example, 0 is refused and 0.05 is accepted.
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'MaxDist to Clean' muss > 0.0 sein")
                Else
                    MsgBox("Value for 'MaxDist to Clean' has to be > 0.0")
                End If
            Else
                pMaxDistToClean = value
            End If
        End Set
    End Property
End Class

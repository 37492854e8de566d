' Collects BIM rooms (classified spaces) and 3D solids from the active drawing and from each
' loaded xref that is inserted once. It then turns a room's solid into a floor outline and builds
' section or view geometry from sets of solids. getBIMObjectsFromDWG_SPACE merges xref rooms from
' getObjectsFromXRef_SPACE with host rooms into one dictionary keyed by name, number and
' description; xref rooms keep their insert's BlockTransform and hand out transformed clones of
' their solid. TORTERIOBimRoom.getCreateOutline cuts that solid at its lowest Z into a Region,
' tags the Region with the room data as XData and wraps it in TORTERIOBimRoomOutline, a chain of
' TORTERIOBimRoomOutlineSegment objects. mySOLID and myLineSegment tie solids and curves to rooms,
' and TORTERIOSection.createSectionItems cuts a list of solids with a temporary volume section.
' Messages go to TORTERIOMessaging in German when the short language code starts with DE and in
' English otherwise.
Imports Teigha
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.ApplicationServices

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOGisGlobals
Imports TORTERIO.TORTERIOTools
Imports Bricscad.ApplicationServices
Imports SB = Bricscad.Bim

''' <summary>
''' Holds only Shared helpers and nested types; the only state kept between calls is the caches
''' inside the nested objects.
''' </summary>
Public Class CBoxBimBaseFunctions

    ''' <summary>
    ''' Returns Nothing, not an empty dictionary, when no room is left. Xref rooms are inserted
    ''' first, so when a host room and an xref room share a Key, the xref one is kept and the host
    ''' one is reported and dropped. ExcludeFilterRoomDataName must not be Nothing, because Replace
    ''' is called on it straight away. TrAct is used only for the xref search.
    ''' </summary>
    Public Shared Function getBIMObjectsFromDWG_SPACE(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal ExcludeFilterRoomDataName As String, ByVal SearchXRefs As Boolean) As Dictionary(Of String, TORTERIOBimRoom)
        Dim tRooms As Dictionary(Of String, TORTERIOBimRoom) = Nothing
        Dim tAcadDocDB As Database = AcadDoc.Database
        Dim tExcludeFilter As String = ExcludeFilterRoomDataName
        ' Commas and semicolons both separate entries: "Hall,WC;Store" becomes the three entries
        ' Hall, WC and Store.
        Dim tExcludeList As Array = tExcludeFilter.Replace(",", ";").Split(New Char() {";"c})
        Dim tRoomsAll As New Dictionary(Of String, TORTERIOBimRoom)

        If SearchXRefs Then
            Dim tXRefRooms As Dictionary(Of ObjectId, TORTERIOBimRoom) = getObjectsFromXRef_SPACE(AcadDoc, TrAct)
            If tXRefRooms IsNot Nothing Then
                For Each tXRefRoom As TORTERIOBimRoom In tXRefRooms.Values
                    ' The duplicate test runs before the exclude test, but an excluded room is
                    ' never added, so only a later copy of a kept room triggers this message.
                    If tRoomsAll.ContainsKey(tXRefRoom.Key) Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Raum doppelt vorhanden, Key: '" & tXRefRoom.Key & "', ignored.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("Room exists more than once, key: '" & tXRefRoom.Key & ", ignored.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                    Else
                        ' Excluded rooms are skipped before they can take up a Key.
                        If CBoxToolsCAD.isStringPartOfList(tXRefRoom.RoomName, tExcludeList, False) Then
                            Continue For
                        End If
                        tRoomsAll.Add(tXRefRoom.Key, tXRefRoom)
                    End If
                Next
            End If
        End If

        ' Spaces of the host database are read without a transform, so their solids stay in host
        ' coordinates.
        Dim tSpaceIDs As ObjectIdCollection = SB.BIMClassification.GetAllClassifiedAs(SB.BimTypeElement.BimSpace, tAcadDocDB)
        If tSpaceIDs IsNot Nothing Then
            For Each tSpaceID As ObjectId In tSpaceIDs
                ' The constructor catches its own errors and leaves isValid False for spaces with
                ' no positive area or with failing reads, so such spaces drop out here without
                ' stopping the loop.
                Dim tRoom As New TORTERIOBimRoom(tSpaceID)
                If tRoom IsNot Nothing AndAlso tRoom.isValid Then
                    If tRoomsAll.ContainsKey(tRoom.Key) Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Raum doppelt vorhanden, Key: '" & tRoom.Key & "', ignored.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("Room exists more than once, key: '" & tRoom.Key & ", ignored.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                    Else
                        If CBoxToolsCAD.isStringPartOfList(tRoom.RoomName, tExcludeList, False) Then
                            Continue For
                        End If
                        tRoomsAll.Add(tRoom.Key, tRoom)
                    End If
                End If
            Next
        End If

        ' The result is rebuilt into a fresh dictionary from the merged one, with the exclude list
        ' applied once more.
        If tRoomsAll IsNot Nothing AndAlso tRoomsAll.Count > 0 Then
            tRooms = New Dictionary(Of String, TORTERIOBimRoom)
            For Each tCurRoom As TORTERIOBimRoom In tRoomsAll.Values
                If Not CBoxToolsCAD.isStringPartOfList(tCurRoom.RoomName, tExcludeList, False) Then
                    tRooms.Add(tCurRoom.Key, tCurRoom)
                End If
            Next
        End If

        Return tRooms
    End Function
    ''' <summary>
    ''' Walks every block table record that comes from an attached or overlaid xref and is loaded,
    ''' and reads the classified spaces of that xref's database. Rooms are keyed by the space's
    ''' ObjectId, and each carries the insert's BlockTransform so its solid can be placed in host
    ''' coordinates. An exception for one xref is logged and ends only that xref; rooms already
    ''' added from it stay.
    ''' </summary>
    Private Shared Function getObjectsFromXRef_SPACE(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef TrAct As Teigha.DatabaseServices.Transaction) As Dictionary(Of ObjectId, TORTERIOBimRoom)
        Dim tRooms As New Dictionary(Of ObjectId, TORTERIOBimRoom)
        Dim tBlTbl As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)

        For Each tBlTRecID As ObjectId In tBlTbl
            If tBlTRecID.IsValid AndAlso Not tBlTRecID.IsErased Then
                Dim tBlTRec As BlockTableRecord = TrAct.GetObject(tBlTRecID, OpenMode.ForRead)
                If (tBlTRec.IsFromExternalReference OrElse tBlTRec.IsFromOverlayReference) AndAlso Not tBlTRec.IsUnloaded Then
                    Dim tBlRefIDs As ObjectIdCollection = tBlTRec.GetBlockReferenceIds(True, True)
                    Dim tXRefBlRef As BlockReference = Nothing
                    If tBlRefIDs IsNot Nothing Then
                        ' The transform is taken from a single insert, so any count other than
                        ' one, zero included, leaves tXRefBlRef Nothing, and the xref is skipped
                        ' after the message.
                        If tBlRefIDs.Count = 1 Then
                            tXRefBlRef = TrAct.GetObject(tBlRefIDs(0), OpenMode.ForRead)
                        Else
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("XRef mehr als einmal eingefügt, aktuell nicht unterstützt (" & tBlTRec.Database.Filename & ".", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("XRef is inserted more than one time, not supported currently (" & tBlTRec.Database.Filename & ".", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                        End If
                    End If

                    If tXRefBlRef IsNot Nothing Then
                        Try
                            Dim tXRefDB As Database = tBlTRec.GetXrefDatabase(True)
                            Dim tSpaceIDs As ObjectIdCollection = SB.BIMClassification.GetAllClassifiedAs(SB.BimTypeElement.BimSpace, tXRefDB)
                            If tSpaceIDs IsNot Nothing Then
                                For Each tSpaceID As ObjectId In tSpaceIDs
                                    ' The two-argument constructor stores the xref insert's
                                    ' transform; validity still comes from the space's own area.
                                    Dim tRoom As New TORTERIOBimRoom(tSpaceID, tXRefBlRef)
                                    If tRoom IsNot Nothing AndAlso tRoom.isValid Then
                                        tRooms.Add(tSpaceID, tRoom)
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("XRef meldet Fehler bei Zugriff (" & tBlTRec.Database.Filename & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("XRef access ended with error (" & tBlTRec.Database.Filename & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                        End Try
                    End If
                End If
            End If
        Next

        Return tRooms
    End Function
    ''' <summary>
    ''' Runs the same xref walk as getObjectsFromXRef_SPACE, but collects the 3D solids in each
    ''' xref's model space whose layer matches LayerFilterList. Top-level solids are database
    ''' objects opened through TrAct. Solids found inside block inserts come from explodeBlRef and
    ''' are new objects outside any database, with no ObjectId. Each result carries the insert's
    ''' BlockTransform, which mySOLID.get3DSolid applies later.
    ''' </summary>
    Friend Shared Function getObjectsFromXRef_3DSOLIDS(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal LayerFilterList As Array) As List(Of mySOLID)
        Dim tSolids As New List(Of mySOLID)
        Dim tBlTbl As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)

        For Each tBlTRecID As ObjectId In tBlTbl
            If tBlTRecID.IsValid AndAlso Not tBlTRecID.IsErased Then
                Dim tBlTRec As BlockTableRecord = TrAct.GetObject(tBlTRecID, OpenMode.ForRead)
                If (tBlTRec.IsFromExternalReference OrElse tBlTRec.IsFromOverlayReference) AndAlso Not tBlTRec.IsUnloaded Then
                    Dim tBlRefIDs As ObjectIdCollection = tBlTRec.GetBlockReferenceIds(True, True)
                    Dim tXRefBlRef As BlockReference = Nothing
                    If tBlRefIDs IsNot Nothing Then
                        If tBlRefIDs.Count = 1 Then
                            tXRefBlRef = TrAct.GetObject(tBlRefIDs(0), OpenMode.ForRead)
                        Else
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("XRef mehr als einmal eingefügt, aktuell nicht unterstützt (" & tBlTRec.Database.Filename & ".", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("XRef is inserted more than one time, not supported currently (" & tBlTRec.Database.Filename & ".", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                        End If
                    End If

                    If tXRefBlRef IsNot Nothing Then
                        Try
                            Dim tXRefDB As Database = tBlTRec.GetXrefDatabase(True)
                            Dim tModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, tXRefDB, OpenMode.ForRead)
                            For Each tEntID As ObjectId In tModelSpace
                                ' The DXF name is checked on the ObjectId before opening, so
                                ' entities that are neither solids nor inserts are never opened.
                                If tEntID.ObjectClass.DxfName = "3DSOLID" Then
                                    Dim tSolid As Solid3d = TrAct.GetObject(tEntID, OpenMode.ForRead)
                                    ' Solids on other layers are left to the transaction, which
                                    ' owns them.
                                    If CBoxToolsCAD.isStringPartOfList(tSolid.Layer, LayerFilterList, False) Then
                                        Dim tSolidObj As New mySOLID(tSolid, tXRefBlRef)
                                        tSolids.Add(tSolidObj)
                                    End If
                                ElseIf tEntID.ObjectClass.DxfName = "INSERT" Then
                                    Dim tBlRef As BlockReference = TrAct.GetObject(tEntID, OpenMode.ForRead)
                                    Dim tExpObjs As DBObjectCollection = explodeBlRef(tBlRef)
                                    For Each tExpEnt As Entity In tExpObjs
                                        ' Tests for an exact type match; explodeBlRef has already
                                        ' disposed exploded pieces of any other type.
                                        If tExpEnt.GetType.Equals(GetType(Solid3d)) Then
                                            If CBoxToolsCAD.isStringPartOfList(tExpEnt.Layer, LayerFilterList, False) Then
                                                Dim tSolidObj As New mySOLID(CType(tExpEnt, Solid3d), tXRefBlRef)
                                                tSolids.Add(tSolidObj)
                                            Else
                                                ' A filtered-out exploded solid belongs to no
                                                ' database and nothing else holds it, so it is
                                                ' disposed here.
                                                tExpEnt.Dispose()
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Catch ex As Exception
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("XRef meldet Fehler bei Zugriff (" & tBlTRec.Database.Filename & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("XRef access ended with error (" & tBlTRec.Database.Filename & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                        End Try
                    End If
                End If
            End If
        Next

        Return tSolids
    End Function
    ''' <summary>
    ''' Explodes nested block references recursively, depth first, and returns only the Solid3d
    ''' pieces; everything else is disposed. Any exception is logged and ends the explode, returning
    ''' the pieces gathered so far. The returned objects are not database-resident.
    ''' </summary>
    Private Shared Function explodeBlRef(ByRef BlRef As BlockReference) As DBObjectCollection
        Dim tObjs As New DBObjectCollection
        Dim tExpObjs As New DBObjectCollection

        Try
            ' Explode puts the block's content, with the insert's transform applied, into new
            ' objects that are not in any database; this method owns them and must dispose every
            ' one it does not return.
            BlRef.Explode(tExpObjs)
            If tExpObjs IsNot Nothing AndAlso tExpObjs.Count > 0 Then
                For Each tEnt As Entity In tExpObjs
                    If tEnt.GetType.Equals(GetType(BlockReference)) Then
                        ' A nested call catches its own errors, so a failing inner block loses
                        ' only its own solids, and the outer loop carries on with its siblings.
                        Dim tSubObjs As DBObjectCollection = explodeBlRef(CType(tEnt, BlockReference))
                        If tSubObjs IsNot Nothing Then
                            For Each tSubEnt As Entity In tSubObjs
                                tObjs.Add(tSubEnt)
                            Next
                        End If
                        ' The intermediate insert is disposed once its solids have been taken out.
                        tEnt.Dispose()
                    ElseIf tEnt.GetType.Equals(GetType(Solid3d)) Then
                        tObjs.Add(tEnt)
                    Else
                        tEnt.Dispose()
                    End If
                Next
            End If
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Auflösen eines Blocks, seine 3D-Solids fehlen.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error exploding a block, its 3D solids are missing.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
        End Try

        Return tObjs
    End Function

    ''' <summary>
    ''' Room data read either from a BIM space or from XData, with a solid and an outline built on
    ''' first use. Key joins name, number and description, so rooms are told apart by those texts
    ''' and not by object id.
    ''' </summary>
    Public Class TORTERIOBimRoom
        Private pRoomNumber As String
        Private pRoomName As String
        Private pRoomDescription As String
        Private pRoomArea As Double
        Private pRoomObjID As ObjectId
        ''' <summary>
        ''' Set only by the constructors, never changed afterwards.
        ''' </summary>
        Private pIsValid As Boolean = False
        Private pRoomOutline As TORTERIOBimRoomOutline = Nothing
        Private pIsFromXRef As Boolean = False
        ''' <summary>
        ''' Keeps its default value for host rooms; only the xref constructor overwrites it with the
        ''' insert's BlockTransform, and it is applied only when pIsFromXRef is set.
        ''' </summary>
        Private pXRefProjection As Matrix3d = New Matrix3d
        ''' <summary>
        ''' Cache shared by both get3DSolid overloads; myLineSegment.getSolidsA also reads it
        ''' directly.
        ''' </summary>
        Friend pSolid As Solid3d = Nothing
        Private pSectionLines As List(Of myLineSegment) = Nothing

        Public Const EEDAppName As String = "TORTERIOBimRoom"

        ''' <summary>
        ''' Builds a room from stored values and marks it valid only for a live, unerased id.
        ''' getRoomObjectByEED passes Nothing, which becomes ObjectId.Null, so rooms rebuilt from
        ''' XData report isValid False.
        ''' </summary>
        Public Sub New(ByVal RoomNumber As String, ByVal RoomName As String, ByVal RoomDescription As String, ByVal RoomArea As Double, ByVal RoomObjID As ObjectId)
            MyBase.new()

            pRoomNumber = RoomNumber
            pRoomName = RoomName
            pRoomDescription = RoomDescription
            pRoomArea = RoomArea
            pRoomObjID = RoomObjID

            pIsValid = RoomObjID.IsValid AndAlso Not RoomObjID.IsErased
        End Sub
        ''' <summary>
        ''' Reads number, name, description and area from the BIM space. A space whose area is zero
        ''' or negative leaves every field empty and isValid False. A read that throws is logged
        ''' with the handle in hex and gives the same result.
        ''' </summary>
        Public Sub New(ByRef SpaceObjID As ObjectId)
            MyBase.New()

            Try
                Dim tBIMRoom = New SB.BIMRoom(SpaceObjID)
                If tBIMRoom IsNot Nothing AndAlso tBIMRoom.RoomArea > 0.0 Then
                    pRoomDescription = tBIMRoom.Description
                    pRoomName = tBIMRoom.RoomName
                    pRoomNumber = tBIMRoom.RoomNumber
                    pRoomArea = tBIMRoom.RoomArea
                    pRoomObjID = SpaceObjID

                    pIsValid = True
                End If
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage Raumeigenschaften, Handle: &h" & Hex(SpaceObjID.Handle.Value) & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error evaluating Room/Space poperties, Handle: &h" & Hex(SpaceObjID.Handle.Value) & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Runs the plain constructor first, so validity and data come from the space; then it
        ''' records that the space lives in an xref and keeps the insert's transform.
        ''' </summary>
        Public Sub New(ByRef SpaceObjID As ObjectId, ByRef XRefBlRef As BlockReference)
            Me.New(SpaceObjID)

            pIsFromXRef = True
            pXRefProjection = XRefBlRef.BlockTransform
        End Sub

        ''' <summary>
        ''' Example: name "Office", number "1.01" and an empty description give
        ''' "NAME:Office$$$NUMBER:1.01$$$DESC:". Two spaces with equal texts share a Key, which
        ''' getBIMObjectsFromDWG_SPACE reports as a duplicate.
        ''' </summary>
        Public ReadOnly Property Key As String
            Get
                Return "NAME:" & pRoomName & "$$$NUMBER:" & pRoomNumber & "$$$DESC:" & pRoomDescription
            End Get
        End Property
        Public ReadOnly Property ObjID As ObjectId
            Get
                Return pRoomObjID
            End Get
        End Property
        Public ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property
        Public ReadOnly Property RoomName As String
            Get
                Return pRoomName
            End Get
        End Property
        ''' <summary>
        ''' Only leading and trailing slashes are trimmed. Number "1.01", name "Office" and an empty
        ''' description give "1.01/Office/" and then "1.01/Office", and an empty number gives
        ''' "Office". An empty middle part keeps its double slash, as in "1.01//Kitchen".
        ''' </summary>
        Public ReadOnly Property LabelText As String
            Get
                Return (pRoomNumber & "/" & pRoomName & "/" & pRoomDescription).Trim(New Char() {"/"c})
            End Get
        End Property
        ''' <summary>
        ''' Uses the parameterless get3DSolid, so the first call needs a top transaction on the
        ''' active document; for an xref room the extents are in host coordinates after the
        ''' transform.
        ''' </summary>
        Friend ReadOnly Property Zmin As Double
            Get
                Return get3DSolid.GeometricExtents.MinPoint.Z
            End Get
        End Property
        Friend ReadOnly Property Zmax As Double
            Get
                Return get3DSolid.GeometricExtents.MaxPoint.Z
            End Get
        End Property
        Friend ReadOnly Property XRefMat As Matrix3d
            Get
                Return pXRefProjection
            End Get
        End Property

        ''' <summary>
        ''' The first call opens the space through the active document's top transaction and caches
        ''' the result in pSolid; later calls return the cache whatever transaction is current. For
        ''' an xref room the opened solid is cloned and the clone is transformed, so the xref's own
        ''' object is not altered and the cached solid belongs to no database.
        ''' </summary>
        Public Function get3DSolid() As Solid3d
            If pSolid Is Nothing Then
                Dim TrAct As Teigha.DatabaseServices.Transaction = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.TopTransaction

                Dim tSolid As Solid3d = TrAct.GetObject(pRoomObjID, OpenMode.ForRead)
                If pIsFromXRef Then
                    tSolid = tSolid.Clone()
                    tSolid.TransformBy(pXRefProjection)
                End If

                pSolid = tSolid
            End If

            Return pSolid
        End Function
        ''' <summary>
        ''' Works like the parameterless overload but opens through TrAct. Both overloads fill the
        ''' same pSolid cache, so whichever runs first decides the cached object.
        ''' </summary>
        Public Function get3DSolid(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal OpenType As OpenMode) As Solid3d
            If pSolid Is Nothing Then
                Dim tSolid As Solid3d = TrAct.GetObject(pRoomObjID, OpenMode.ForRead)
                If pIsFromXRef Then
                    tSolid = tSolid.Clone()
                    tSolid.TransformBy(pXRefProjection)
                End If

                pSolid = tSolid
            End If

            Return pSolid
        End Function
        ''' <summary>
        ''' Cuts the room solid with a horizontal plane at its lowest Z, appends the Region to
        ''' DestSpace on DestLayID, tags it through saveToEED and wraps it in an outline. Later
        ''' calls return the cached outline without touching the drawing again. The XData is written
        ''' before the outline is built, so TORTERIOBimRoomOutline picks up the room data from the
        ''' Region.
        ''' </summary>
        Public Function getCreateOutline(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef DestSpace As BlockTableRecord, ByRef DestLayID As ObjectId) As TORTERIOBimRoomOutline
            If pRoomOutline Is Nothing Then
                Dim tSolid As Solid3d = get3DSolid(TrAct, OpenMode.ForRead)
                Dim tZLevel As Double = tSolid.GeometricExtents.MinPoint.Z
                Dim tPosPlane As New Point3d(0, 0, tZLevel)
                Dim tNormPlane As Vector3d = Vector3d.ZAxis
                Dim tReg As Region = tSolid.GetSection(New Plane(tPosPlane, tNormPlane))

                tReg.LayerId = DestLayID
                DestSpace.AppendEntity(tReg)
                TrAct.AddNewlyCreatedDBObject(tReg, True)

                saveToEED(TrAct, tReg)

                ' Compares the Region's area with the space's stored area at a tolerance of 0.001.
                ' A room of 25.000 whose outline measures 24.998 differs by 0.002 and is reported,
                ' but the outline is still kept.
                If Math.Abs(tReg.Area - pRoomArea) > 0.001 Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Flächen unterscheiden sich zwischen Raum-Angabe und Ableitung der Aussenkante (" & Format(pRoomArea, "#.00") & " / " & Format(tReg.Area, "#.00") & "), Raumnummer: " & pRoomNumber.ToString & " / Raumname: " & pRoomName & ".", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Area values don't match between value of room and value of outline (" & Format(pRoomArea, "#.00") & " / " & Format(tReg.Area, "#.00") & "), room number: " & pRoomNumber.ToString & " / room name: " & pRoomName & ".", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                End If

                pRoomOutline = New TORTERIOBimRoomOutline(tReg)
            End If

            Return pRoomOutline
        End Function
        ''' <summary>
        ''' Writes the room as XData under EEDAppName in a fixed order: the application name (1001),
        ''' then number, name and description as strings (1000), then area as a real (1040).
        ''' registerEEDAppName is the method here that adds EEDAppName to the registered-application
        ''' table. Any failure is logged without the exception and returns False.
        ''' </summary>
        Public Function saveToEED(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef DestEnt As Entity) As Boolean
            Dim tOK As Boolean = True

            Try
                ' getRoomObjectByEED reads these values back by position, so the order here and
                ' the order there must stay in step.
                Dim tResBuf As ResultBuffer = _
                    New ResultBuffer(New TypedValue() {New TypedValue(1001, EEDAppName), _
                                      New TypedValue(1000, pRoomNumber), _
                                      New TypedValue(1000, pRoomName), _
                                      New TypedValue(1000, pRoomDescription), _
                                      New TypedValue(1040, pRoomArea)})

                Dim tDBObj As DBObject
                tDBObj = DestEnt
                ' A newly created entity is already open for write, so the entity is reopened only
                ' when the caller passed a read-only one.
                If tDBObj.IsWriteEnabled = False Then
                    tDBObj = TrAct.GetObject(tDBObj.ObjectId, OpenMode.ForWrite)
                End If

                tDBObj.XData = tResBuf
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler beim Schreiben der EED-Daten für Raum.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error saving room data to EED.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                tOK = False
            End Try

            Return tOK
        End Function
        ''' <summary>
        ''' The list is created on first use, so SectionLines is Nothing until a line has been
        ''' added.
        ''' </summary>
        Friend Sub addSectionLine(ByRef Curve As Curve)
            If pSectionLines Is Nothing Then
                pSectionLines = New List(Of myLineSegment)
            End If

            ' Each myLineSegment keeps a back reference to this room.
            pSectionLines.Add(New myLineSegment(Me, Curve))
        End Sub
        Friend ReadOnly Property SectionLines As List(Of myLineSegment)
            Get
                Return pSectionLines
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds a room from the XData written by saveToEED, reading entries by position after
        ''' the application-name entry at index 0. Returns Nothing when the entity has no such XData
        ''' or when number and name are both empty; any room it does return has no ObjectId and
        ''' reports isValid False.
        ''' </summary>
        Public Shared Function getRoomObjectByEED(ByRef Ent As Entity) As TORTERIOBimRoom
            Dim tRoom As TORTERIOBimRoom = Nothing

            Dim tResBuf As ResultBuffer = Ent.GetXDataForApplication(EEDAppName)
            If tResBuf IsNot Nothing AndAlso tResBuf.AsArray.Length > 0 Then
                Dim tRoomNum As String = CType(tResBuf.Cast(Of Object)()(1), TypedValue).Value.ToString
                Dim tRoomName As String = CType(tResBuf.Cast(Of Object)()(2), TypedValue).Value.ToString
                Dim tRoomDesc As String = CType(tResBuf.Cast(Of Object)()(3), TypedValue).Value.ToString
                Dim tRoomArea As Double = Convert.ToDouble(CType(tResBuf.Cast(Of Object)()(4), TypedValue).Value)
                Dim tRoomObjID As Handle = CType(tResBuf.Cast(Of Object)()(5), TypedValue).Value

                ' A description alone is not enough: the number or the name must hold text for a
                ' room to be built.
                If (tRoomNum & tRoomName).Length > 0 Then
                    tRoom = New TORTERIOBimRoom(tRoomNum, tRoomName, tRoomDesc, tRoomArea, Nothing)
                End If
            End If

            Return tRoom
        End Function
        ''' <summary>
        ''' Opens the registered-application table for write and adds EEDAppName once; a second call
        ''' finds the name and changes nothing. The new record is handed to the transaction, so it
        ''' is committed or rolled back with it.
        ''' </summary>
        Public Shared Sub registerEEDAppName(ByRef AcadDocDB As Database, ByRef TrAct As Transaction)
            Dim tRegAppTbl As RegAppTable = TrAct.GetObject(AcadDocDB.RegAppTableId, OpenMode.ForWrite, False)

            If tRegAppTbl.Has(EEDAppName) = False Then
                Dim tNewRegAppRec As RegAppTableRecord = New RegAppTableRecord
                tNewRegAppRec.Name = EEDAppName
                tRegAppTbl.Add(tNewRegAppRec)

                TrAct.TransactionManager.AddNewlyCreatedDBObject(tNewRegAppRec, True)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A floor outline held as a dictionary of segments keyed 0, 1, 2 and so on with no gaps, plus
    ''' the room XData read from the source entity.
    ''' </summary>
    Public Class TORTERIOBimRoomOutline
        ''' <summary>
        ''' Copied onto every polyline that createPline makes for this outline.
        ''' </summary>
        Friend pXData As ResultBuffer = Nothing
        Private pSegs As Dictionary(Of Integer, TORTERIOBimRoomOutlineSegment) = Nothing
        Private pIsValid As Boolean = False

        ''' <summary>
        ''' Explodes the Region into curves and turns each Line or Arc into a segment, in the order
        ''' Explode returns them; each segment orients itself to start at the previous segment's
        ''' end. Segments no longer than minDistTolerance are dropped without using up an index, and
        ''' other curve types are reported and skipped. The outline is valid from three kept
        ''' segments on. Only backward links are set here, and the first segment has none.
        ''' </summary>
        Public Sub New(ByRef SourceEnt As Region)
            MyBase.new()

            pXData = SourceEnt.GetXDataForApplication(TORTERIOBimRoom.EEDAppName)
            pSegs = New Dictionary(Of Integer, TORTERIOBimRoomOutlineSegment)

            Dim tIndex As Integer = 0
            Dim tPrevSeg As TORTERIOBimRoomOutlineSegment = Nothing
            Dim tExpCol As New DBObjectCollection()
            SourceEnt.Explode(tExpCol)
            For Each tObj As Entity In tExpCol
                If tObj.GetType.Equals(GetType(Line)) Then
                    Dim tNewSeg As New TORTERIOBimRoomOutlineSegment(CType(tObj, Line), tPrevSeg)
                    If tNewSeg.pDist > TORTERIOBimRoomOutlineSegment.minDistTolerance Then
                        pSegs.Add(tIndex, tNewSeg)
                        tNewSeg.pSegIndex = tIndex
                        tIndex += 1
                        tPrevSeg = tNewSeg
                    End If
                ElseIf tObj.GetType.Equals(GetType(Arc)) Then
                    ' For an arc only its two end points are kept, so the segment holds the chord:
                    ' pDist is the chord length and pDirection the chord's direction.
                    Dim tNewSeg As New TORTERIOBimRoomOutlineSegment(CType(tObj, Arc), tPrevSeg)
                    If tNewSeg.pDist > TORTERIOBimRoomOutlineSegment.minDistTolerance Then
                        pSegs.Add(tIndex, tNewSeg)
                        tNewSeg.pSegIndex = tIndex
                        tIndex += 1
                        tPrevSeg = tNewSeg
                    End If
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Raumgrenze (Region) enthält Segment vom Typ: " & tObj.GetType.Name & ", aktuell nicht unterstützt.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Room outline (region) contains segment of type: " & tObj.GetType.Name & ", not supported currently.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                End If
            Next

            pIsValid = pSegs.Count >= 3
        End Sub
        ''' <summary>
        ''' Makes one segment per vertex, the last one running from the final vertex back to vertex
        ''' 0 whatever the polyline's Closed flag says; a four-vertex rectangle gives four segments.
        ''' Zero-length segments are dropped as in the Region constructor, and two kept segments
        ''' already make the outline valid.
        ''' </summary>
        Public Sub New(ByRef SourceEnt As Polyline)
            MyBase.new()

            pXData = SourceEnt.GetXDataForApplication(TORTERIOBimRoom.EEDAppName)
            pSegs = New Dictionary(Of Integer, TORTERIOBimRoomOutlineSegment)

            Dim tIndex As Integer = 0
            Dim tPrevSeg As TORTERIOBimRoomOutlineSegment = Nothing
            For ii As Integer = 0 To SourceEnt.NumberOfVertices - 1
                Dim tNewSeg As New TORTERIOBimRoomOutlineSegment(SourceEnt, ii, tPrevSeg)
                If tNewSeg.pDist > TORTERIOBimRoomOutlineSegment.minDistTolerance Then
                    pSegs.Add(tIndex, tNewSeg)
                    tNewSeg.pSegIndex = tIndex
                    tIndex += 1
                    tPrevSeg = tNewSeg
                End If
            Next

            pIsValid = pSegs.Count > 1
        End Sub

        ''' <summary>
        ''' When the ring runs counter-clockwise, rebuilds it in the opposite order with every
        ''' segment reversed and renumbered from 0, then links all segments into a closed ring in
        ''' both directions. With three segments, new 0 is old 2 reversed, new 1 is old 1 reversed
        ''' and new 2 is old 0 reversed. A clockwise ring is left as it is.
        ''' </summary>
        Friend Function reorientToClockwise() As Boolean
            If orientationIsClockwise() = False Then
                Dim tIndexNew As Integer = 0
                Dim tSegsNew As New Dictionary(Of Integer, TORTERIOBimRoomOutlineSegment)
                For ii As Integer = pSegs.Count - 1 To 0 Step -1
                    Dim tSeg As TORTERIOBimRoomOutlineSegment = pSegs(ii)
                    tSeg.reverse()
                    tSegsNew.Add(tIndexNew, tSeg)
                    tIndexNew += 1
                Next

                For jj As Integer = 0 To tSegsNew.Count - 1
                    Dim tSeg As TORTERIOBimRoomOutlineSegment = tSegsNew(jj)
                    If jj > 0 Then
                        tSeg.SegmentPrevious = tSegsNew(jj - 1)
                    Else
                        ' The first segment links back to the last and the last links forward to
                        ' the first, which AngNext, AngPrev and findEndSegment rely on at the ends
                        ' of the ring.
                        tSeg.SegmentPrevious = tSegsNew(tSegsNew.Count - 1)
                    End If
                    If jj < tSegsNew.Count - 1 Then
                        tSeg.SegmentNext = tSegsNew(jj + 1)
                    Else
                        tSeg.SegmentNext = tSegsNew(0)
                    End If
                Next

                pSegs = tSegsNew
            End If
        End Function
        Friend Function orientationIsClockwise() As Boolean
            Dim tTotalDeflectionAngle As Double = 0.0
            ' Reads AngNext of every segment, so every segment needs SegmentNext set before this
            ' runs. The turn at a segment's end is π - AngNext, counted negative where the ring turns
            ' right, so a clockwise ring sums to -2π and a counter-clockwise one to 2π.
            For ii As Integer = 0 To pSegs.Count - 1
                Dim tTurn As Double = Math.PI - pSegs(ii).AngNext
                If Math.Sin(pSegs(ii).AngNext2 - pSegs(ii).pDirection) < 0.0 Then tTurn = -tTurn
                tTotalDeflectionAngle += tTurn
            Next

            Return tTotalDeflectionAngle < 0.0
        End Function

        Friend ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property
        Friend ReadOnly Property Segments As Dictionary(Of Integer, TORTERIOBimRoomOutlineSegment)
            Get
                Return pSegs
            End Get
        End Property
        ''' <summary>
        ''' Keeps the first of several equally long segments, because the test is strictly greater;
        ''' returns Nothing for an outline with no segments.
        ''' </summary>
        Friend Function findLongestSegment() As TORTERIOBimRoomOutlineSegment
            Dim tSeg As TORTERIOBimRoomOutlineSegment = Nothing
            Dim tDistMax As Double = Double.MinValue

            For Each tCurSeg As TORTERIOBimRoomOutlineSegment In pSegs.Values
                If tCurSeg.pDist > tDistMax Then
                    tDistMax = tCurSeg.pDist
                    tSeg = tCurSeg
                End If
            Next

            Return tSeg
        End Function
        ''' <summary>
        ''' Walks forward from StartSeg and returns the last segment it lands on, or StartSeg
        ''' itself. At each step it looks at the next segment. If that segment is unhandled and no
        ''' longer than MaxSideDist, and the segment after it points within MaxDeflectionAngRad of
        ''' StartSeg's direction, the walk jumps to that following segment and marks it handled.
        ''' Marks persist between calls, so a later walk stops where an earlier one has been. Every
        ''' segment reached needs SegmentNext set.
        ''' </summary>
        Friend Function findEndSegment(ByRef StartSeg As TORTERIOBimRoomOutlineSegment, ByVal MaxSideDist As Double, ByVal MaxDeflectionAngRad As Double) As TORTERIOBimRoomOutlineSegment
            Dim tSeg As TORTERIOBimRoomOutlineSegment = StartSeg
            Dim tCurSeg As TORTERIOBimRoomOutlineSegment = StartSeg
            tCurSeg.pSegIsHandled = True
            Do
                Dim tNextSeg As TORTERIOBimRoomOutlineSegment = tCurSeg.SegmentNext
                If tNextSeg.pSegIsHandled = False Then
                    ' Example: StartSeg direction 0, MaxSideDist 0.3 and MaxDeflectionAngRad 0.1.
                    ' A next segment of length 0.2 followed by one pointing at 0.05 passes, and
                    ' the walk moves on; the same short segment followed by one pointing at 0.2
                    ' ends the walk.
                    If tNextSeg.pDist <= MaxSideDist AndAlso getAngDiff(StartSeg.pDirection, tNextSeg.AngNext2) <= MaxDeflectionAngRad Then
                        tCurSeg = tNextSeg.SegmentNext
                        tCurSeg.pSegIsHandled = True
                        tSeg = tCurSeg
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            Return tSeg
        End Function
        Private Function getAngDiff(ByVal AngRad1 As Double, ByVal AngRad2 As Double) As Double
            Dim tAngDiff As Double = Math.Abs(AngRad1 - AngRad2)
            ' Directions lie in [0, 2π), so a difference over π is measured the short way round:
            ' 0.1 and 6.2 give 2π - 6.1, about 0.18.
            If tAngDiff > Math.PI Then
                tAngDiff = PI2 - tAngDiff
            End If

            Return tAngDiff
        End Function
    End Class

    ''' <summary>
    ''' One straight piece of an outline in plan, kept as two 2D points plus a Z value. pDist and
    ''' pDirection are derived from the points and must be recomputed whenever the points change, as
    ''' reverse does.
    ''' </summary>
    Public Class TORTERIOBimRoomOutlineSegment
        ''' <summary>
        ''' Segments no longer than this, in drawing units, are not added to an outline.
        ''' </summary>
        Friend Const minDistTolerance As Double = 0.0001
        ''' <summary>
        ''' Set by the outline when the segment is kept; stays -1 for a dropped one.
        ''' </summary>
        Friend pSegIndex As Integer = -1
        Friend pPnt1 As Point2d
        Friend pPnt2 As Point2d
        Friend pPntZ As Double
        Friend pDist As Double = 0.0
        ''' <summary>
        ''' Angle of the vector from pPnt1 to pPnt2, measured from the X axis as Vector2d.Angle
        ''' gives it.
        ''' </summary>
        Friend pDirection As Double = 0.0
        Friend pIsReversed As Boolean = False
        Friend pIsArc As Boolean = False
        Friend pBulge As Double = 0.0
        Friend pIsClosingSeg As Boolean = False

        Private pSegPrev As TORTERIOBimRoomOutlineSegment = Nothing
        Private pSegNext As TORTERIOBimRoomOutlineSegment = Nothing

        ''' <summary>
        ''' Set by findEndSegment; no method resets it.
        ''' </summary>
        Friend pSegIsHandled As Boolean = False

        ''' <summary>
        ''' Keeps the line's direction unless its start lies farther from the previous segment's end
        ''' than its end does; in that case the points are swapped and pIsReversed is set. Example:
        ''' previous end (10,0) and a line from (10,5) to (10,0). The start is 5 away and the end 0,
        ''' so pPnt1 becomes (10,0), pPnt2 becomes (10,5) and pDirection is π/2. Z is taken from the
        ''' start point and dropped from the points.
        ''' </summary>
        Friend Sub New(ByRef SourceEnt As Line, ByRef PrevSegment As TORTERIOBimRoomOutlineSegment)
            MyBase.new()

            Dim tStartPnt As New Point2d(SourceEnt.StartPoint.X, SourceEnt.StartPoint.Y)
            Dim tEndPnt As New Point2d(SourceEnt.EndPoint.X, SourceEnt.EndPoint.Y)
            pPntZ = SourceEnt.StartPoint.Z
            If PrevSegment IsNot Nothing AndAlso PrevSegment.pPnt2.GetDistanceTo(tStartPnt) > PrevSegment.pPnt2.GetDistanceTo(tEndPnt) Then
                pPnt1 = tEndPnt
                pPnt2 = tStartPnt
                pIsReversed = True
            Else
                pPnt1 = tStartPnt
                pPnt2 = tEndPnt
            End If
            pDist = pPnt1.GetDistanceTo(pPnt2)
            pDirection = pPnt1.GetVectorTo(pPnt2).Angle

            pSegPrev = PrevSegment
        End Sub
        ''' <summary>
        ''' Applies the same orientation rule as the Line constructor to the arc's end points.
        ''' </summary>
        Friend Sub New(ByRef SourceEnt As Arc, ByRef PrevSegment As TORTERIOBimRoomOutlineSegment)
            MyBase.new()

            Dim tStartPnt As New Point2d(SourceEnt.StartPoint.X, SourceEnt.StartPoint.Y)
            Dim tEndPnt As New Point2d(SourceEnt.EndPoint.X, SourceEnt.EndPoint.Y)
            pPntZ = SourceEnt.StartPoint.Z
            If PrevSegment IsNot Nothing AndAlso PrevSegment.pPnt2.GetDistanceTo(tStartPnt) > PrevSegment.pPnt2.GetDistanceTo(tEndPnt) Then
                pPnt1 = tEndPnt
                pPnt2 = tStartPnt
                pIsReversed = True
            Else
                pPnt1 = tStartPnt
                pPnt2 = tEndPnt
            End If
            pDist = pPnt1.GetDistanceTo(pPnt2)
            pDirection = pPnt1.GetVectorTo(pPnt2).Angle

            pSegPrev = PrevSegment
        End Sub
        ''' <summary>
        ''' Takes vertex StartIndex as the start and the following vertex as the end, wrapping to
        ''' vertex 0 after the last vertex and flagging that piece as the closing segment; with four
        ''' vertices, StartIndex 3 runs from vertex 3 to vertex 0. A non-zero bulge at the start
        ''' vertex marks the segment as an arc, but pDist and pDirection still describe the chord.
        ''' </summary>
        Friend Sub New(ByVal SourceEnt As Polyline, ByVal StartIndex As Integer, ByRef PrevSegment As TORTERIOBimRoomOutlineSegment)
            MyBase.new()

            pPnt1 = SourceEnt.GetPoint2dAt(StartIndex)
            pPntZ = SourceEnt.Elevation
            If SourceEnt.GetBulgeAt(StartIndex) <> 0.0 Then
                pBulge = SourceEnt.GetBulgeAt(StartIndex)
                pIsArc = True
            End If

            If SourceEnt.NumberOfVertices = StartIndex + 1 Then
                pPnt2 = SourceEnt.GetPoint2dAt(0)
                pIsClosingSeg = True
            Else
                pPnt2 = SourceEnt.GetPoint2dAt(StartIndex + 1)
            End If

            pDist = pPnt1.GetDistanceTo(pPnt2)
            pDirection = pPnt1.GetVectorTo(pPnt2).Angle

            pSegPrev = PrevSegment
        End Sub
        ''' <summary>
        ''' Swaps the end points and recomputes the direction, which turns it by half a turn. The
        ''' previous and next links are left for the caller to reset, as reorientToClockwise does.
        ''' </summary>
        Friend Sub reverse()
            Dim tPnt1 As Point2d
            tPnt1 = pPnt2
            pPnt2 = pPnt1
            pPnt1 = tPnt1

            pDirection = pPnt1.GetVectorTo(pPnt2).Angle
        End Sub

        Friend Property SegmentPrevious As TORTERIOBimRoomOutlineSegment
            Get
                Return pSegPrev
            End Get
            Set(value As TORTERIOBimRoomOutlineSegment)
                pSegPrev = value
            End Set
        End Property
        Friend Property SegmentNext As TORTERIOBimRoomOutlineSegment
            Get
                Return pSegNext
            End Get
            Set(value As TORTERIOBimRoomOutlineSegment)
                pSegNext = value
            End Set
        End Property
        ''' <summary>
        ''' Angle at pPnt2 between the way back to pPnt1 and the way on to the next segment's end. A
        ''' straight continuation gives an angle of size π, and a square corner one of size π/2.
        ''' SegmentNext must be set; the constructors set only the previous link.
        ''' </summary>
        Friend ReadOnly Property AngNext As Double
            Get
                Dim tVecPrevAtComm As Vector2d = pPnt2.GetVectorTo(pPnt1)
                Dim tVecNextAtComm As Vector2d = pPnt2.GetVectorTo(pSegNext.pPnt2)
                Return tVecPrevAtComm.GetAngleTo(tVecNextAtComm)
            End Get
        End Property
        ''' <summary>
        ''' Angle at pPnt1 between this segment and the way back to the previous segment's start,
        ''' from 0 to π; a square corner gives π/2. SegmentPrevious must be set, so the first
        ''' segment of a freshly built outline cannot give this angle.
        ''' </summary>
        Friend ReadOnly Property AngPrev As Double
            Get
                Dim tVecPrevAtComm As Vector2d = pPnt1.GetVectorTo(pPnt2)
                Dim tVecNextAtComm As Vector2d = pPnt1.GetVectorTo(pSegPrev.pPnt1)
                Return tVecPrevAtComm.GetAngleTo(tVecNextAtComm)
            End Get
        End Property
        ''' <summary>
        ''' The next segment's own direction, an absolute angle like pDirection, not an angle
        ''' between segments.
        ''' </summary>
        Friend ReadOnly Property AngNext2 As Double
            Get
                Return pSegNext.pDirection
            End Get
        End Property
        ''' <summary>
        ''' The corner angle at the start of the previous segment, so it also needs the previous
        ''' segment's own previous link.
        ''' </summary>
        Friend ReadOnly Property AngPrev2 As Double
            Get
                Return pSegPrev.AngPrev
            End Get
        End Property

        ''' <summary>
        ''' Adds a two-vertex polyline from pPnt1 to the foot of toSeg's end point on this segment's
        ''' line, at this segment's Z, on DestLayID, carrying the outline's room XData. Example:
        ''' segment (0,0)-(10,0) with toSeg ending at (7,3) gives a polyline from (0,0) to (7,0).
        ''' The foot is not clamped to the segment, so a point beyond pPnt2 lengthens the line.
        ''' </summary>
        Friend Function createPline(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef DestSpace As BlockTableRecord, ByVal DestLayID As ObjectId, ByVal toSeg As TORTERIOBimRoomOutlineSegment, ByRef Outline As TORTERIOBimRoomOutline) As ObjectId
            Dim tObjID As ObjectId = ObjectId.Null

            Dim tPL As New Polyline
            tPL.AddVertexAt(0, pPnt1, 0, 0, 0)
            Dim tPntP As Point2d = projectPointOnLine(pPnt1, pPnt2, toSeg.pPnt2)
            tPL.AddVertexAt(1, tPntP, 0, 0, 0)
            If tPL.NumberOfVertices > 1 Then
                tPL.Elevation = pPntZ
                tPL.XData = Outline.pXData
                tPL.LayerId = DestLayID
                tObjID = DestSpace.AppendEntity(tPL)
                TrAct.AddNewlyCreatedDBObject(tPL, True)
            End If

            Return tObjID
        End Function
        ''' <summary>
        ''' Projects PntX at right angles onto the infinite line through Pnt1 and Pnt2. X is the dot
        ''' product of Pnt1→PntX with Pnt1→Pnt2, divided by the squared length LL2, and the result
        ''' is placed at that fraction along the line. Example: (0,0), (10,0) and (7,3) give LL2 =
        ''' 100, X = 70 / 100 = 0.7 and the result (7,0); for (12,1), X = 1.2 and the result (12,0)
        ''' lies past Pnt2. Pnt1 and Pnt2 must differ, since LL2 is the divisor.
        ''' </summary>
        Private Function projectPointOnLine(ByRef Pnt1 As Point2d, ByRef Pnt2 As Point2d, ByRef PntX As Point2d) As Point2d
            Dim p0x As Double = Pnt1.X
            Dim p1x As Double = Pnt2.X
            Dim p0y As Double = Pnt1.Y
            Dim p1y As Double = Pnt2.Y
            Dim pax As Double = PntX.X
            Dim pay As Double = PntX.Y

            Dim LL2 As Double = (p1x - p0x) * (p1x - p0x) + (p1y - p0y) * (p1y - p0y)
            Dim X As Double = ((pax - p0x) * (p1x - p0x) + (pay - p0y) * (p1y - p0y)) / LL2
            Dim x_p As Double = p0x + X * (p1x - p0x)
            Dim y_p As Double = p0y + X * (p1y - p0y)

            Return New Point2d(x_p, y_p)
        End Function
    End Class

    ''' <summary>
    ''' A solid whose extents and plan centre are fixed at construction, with an optional xref
    ''' transform applied on demand and a room check made on first use.
    ''' </summary>
    Public Class mySOLID
        Private pObjID As ObjectId
        Private pObj As Solid3d
        Private pExtents As Extents3d
        ''' <summary>
        ''' Centre of the extents in X and Y with Z set to 0, in the solid's own coordinates:
        ''' extents from (0,0,2) to (4,6,5) give (2,3,0).
        ''' </summary>
        Private pExtentsCenterZ0 As Point3d
        Private pRoom As TORTERIOBimRoom = Nothing
        Private pIsFromXRef As Boolean = False
        Private pXRefProjection As Matrix3d = New Matrix3d
        Private pSolid As Solid3d = Nothing

        ''' <summary>
        ''' For a solid of the host drawing; extents are read once here, so later edits to the solid
        ''' are not reflected.
        ''' </summary>
        Friend Sub New(ByRef SolidObj As Solid3d)
            MyBase.new()

            pObj = SolidObj
            pObjID = SolidObj.ObjectId
            pExtents = SolidObj.GeometricExtents
            pExtentsCenterZ0 = New Point3d((pExtents.MinPoint.X + pExtents.MaxPoint.X) / 2.0, (pExtents.MinPoint.Y + pExtents.MaxPoint.Y) / 2.0, 0.0)
        End Sub
        ''' <summary>
        ''' For a solid from an xref, either opened there or exploded out of one of its inserts; the
        ''' insert's transform is kept for ExtentsCenterZ0 and get3DSolid.
        ''' </summary>
        Friend Sub New(ByRef SolidObj As Solid3d, ByRef XRefBlRef As BlockReference)
            MyBase.new()

            pObj = SolidObj
            pObjID = SolidObj.ObjectId
            pExtents = SolidObj.GeometricExtents
            pExtentsCenterZ0 = New Point3d((pExtents.MinPoint.X + pExtents.MaxPoint.X) / 2.0, (pExtents.MinPoint.Y + pExtents.MaxPoint.Y) / 2.0, 0.0)

            pIsFromXRef = True
            pXRefProjection = XRefBlRef.BlockTransform
        End Sub

        ''' <summary>
        ''' Treats the solid as a room when a TORTERIOBimRoom built from its id is valid. Only a
        ''' positive answer is cached, so each call on a non-room builds and tests a new room object
        ''' again.
        ''' </summary>
        Friend ReadOnly Property isRoom As Boolean
            Get
                Dim tIsRoom As Boolean = False

                If pRoom IsNot Nothing Then
                    tIsRoom = True
                Else
                    Dim tRoom As New TORTERIOBimRoom(pObjID)
                    If tRoom IsNot Nothing AndAlso tRoom.isValid Then
                        pRoom = tRoom
                        tIsRoom = True
                    End If
                End If

                Return tIsRoom
            End Get
        End Property
        Friend ReadOnly Property Room As TORTERIOBimRoom
            Get
                Return pRoom
            End Get
        End Property
        ''' <summary>
        ''' The Z of 0 is set before the transform, so for an xref insert with a Z offset the
        ''' returned point carries that offset.
        ''' </summary>
        Friend ReadOnly Property ExtentsCenterZ0 As Point3d
            Get
                Dim tObjPnt As Point3d = pExtentsCenterZ0
                If pIsFromXRef Then
                    tObjPnt = tObjPnt.TransformBy(pXRefProjection)
                End If

                Return tObjPnt
            End Get
        End Property

        ''' <summary>
        ''' For an xref solid, the first call clones it and moves the clone into host coordinates;
        ''' the original stays untouched and the clone is cached. A non-room clone whose colour is
        ''' ByLayer (index 256) gets the layer's colour copied onto it, because createSectionItems
        ''' copies each solid's Color onto the geometry it generates. A host solid is returned as it
        ''' is, not copied.
        ''' </summary>
        Public Function get3DSolid() As Solid3d
            If pSolid Is Nothing Then
                If pIsFromXRef Then
                    pSolid = pObj.Clone
                    pSolid.TransformBy(pXRefProjection)
                    If Not Me.isRoom Then
                        If pSolid.ColorIndex = 256 Then ' Color by Layer
                            ' The layer is opened directly by id and closed again by Using,
                            ' outside any transaction.
                            Using tLayTRec As LayerTableRecord = pSolid.LayerId.Open(OpenMode.ForRead)
                                pSolid.Color = tLayTRec.Color
                            End Using
                        End If
                    End If
                Else
                    pSolid = pObj
                End If
            End If

            Return pSolid
        End Function
    End Class

    ''' <summary>
    ''' One section line along a room's outline, with two lists of solids for views A and B. The
    ''' curve is also kept flattened onto the XY plane, and every plan query here uses that flat
    ''' copy.
    ''' </summary>
    Public Class myLineSegment
        Private pRoomObj As TORTERIOBimRoom = Nothing
        Friend pCurve As Curve = Nothing
        Private pCurve2D As Curve = Nothing
        Private pSolidObjsToViewA As List(Of mySOLID) = Nothing
        Private pSolidObjsToViewB As List(Of mySOLID) = Nothing

        Friend Sub New(ByRef RoomObj As TORTERIOBimRoom, ByRef Curve As Curve)
            MyBase.New()

            pRoomObj = RoomObj
            pCurve = Curve
            ' New Plane is the XY plane through the origin, so the copy keeps X and Y and has Z 0.
            pCurve2D = pCurve.GetOrthoProjectedCurve(New Plane)
        End Sub

        ''' <summary>
        ''' Lists are created on first add, so SolidObjsToViewA and SolidObjsToViewB stay Nothing
        ''' until then.
        ''' </summary>
        Friend Sub addSolidObjsToViewA(ByRef SolidObj As mySOLID)
            If pSolidObjsToViewA Is Nothing Then
                pSolidObjsToViewA = New List(Of mySOLID)
            End If

            pSolidObjsToViewA.Add(SolidObj)
        End Sub
        Friend Sub addSolidObjsToViewB(ByRef SolidObj As mySOLID)
            If pSolidObjsToViewB Is Nothing Then
                pSolidObjsToViewB = New List(Of mySOLID)
            End If

            pSolidObjsToViewB.Add(SolidObj)
        End Sub
        Friend ReadOnly Property SegStartPoint As Point3d
            Get
                Return pCurve2D.StartPoint
            End Get
        End Property
        Friend ReadOnly Property SegEndPoint As Point3d
            Get
                Return pCurve2D.EndPoint
            End Get
        End Property
        ''' <summary>
        ''' Angle of the flat segment within the XY plane, from start point to end point.
        ''' </summary>
        Friend ReadOnly Property SegAngle As Double
            Get
                Return SegVector.AngleOnPlane(New Plane)
            End Get
        End Property
        Friend ReadOnly Property SegVector As Teigha.Geometry.Vector3d
            Get
                Return SegStartPoint.GetVectorTo(SegEndPoint)
            End Get
        End Property
        Friend ReadOnly Property Room As TORTERIOBimRoom
            Get
                Return pRoomObj
            End Get
        End Property
        Friend ReadOnly Property RoomOutlineSegmentCurve As Curve
            Get
                Return pCurve
            End Get
        End Property
        Friend ReadOnly Property SolidObjsToViewA As List(Of mySOLID)
            Get
                Return pSolidObjsToViewA
            End Get
        End Property
        Friend ReadOnly Property SolidObjsToViewB As List(Of mySOLID)
            Get
                Return pSolidObjsToViewB
            End Get
        End Property
        ''' <summary>
        ''' Builds a new collection of the A solids, each through mySOLID.get3DSolid so that xref
        ''' solids come back transformed, and always ends with the room's own solid. That solid is
        ''' read from the room's pSolid cache, so one of the room's get3DSolid overloads must have
        ''' run before.
        ''' </summary>
        Friend ReadOnly Property getSolidsA As DBObjectCollection
            Get
                Dim tSolids As New DBObjectCollection
                If Me.SolidObjsToViewA IsNot Nothing AndAlso Me.SolidObjsToViewA.Count > 0 Then
                    For Each tSol As mySOLID In Me.SolidObjsToViewA
                        tSolids.Add(tSol.get3DSolid)
                    Next
                End If
                tSolids.Add(pRoomObj.pSolid)
                Return tSolids
            End Get
        End Property
        ''' <summary>
        ''' Works like getSolidsA but leaves out the room's solid.
        ''' </summary>
        Friend ReadOnly Property getSolidsB As DBObjectCollection
            Get
                Dim tSolids As New DBObjectCollection
                If Me.SolidObjsToViewB IsNot Nothing AndAlso Me.SolidObjsToViewB.Count > 0 Then
                    For Each tSol As mySOLID In Me.SolidObjsToViewB
                        tSolids.Add(tSol.get3DSolid)
                    Next
                End If
                Return tSolids
            End Get
        End Property

        ''' <summary>
        ''' Plan distance from a point to the flat curve, ignoring Z and without extending the
        ''' curve: for a segment (0,0)-(10,0), point (5,3,8) gives 3 and point (12,0,0) gives 2.
        ''' </summary>
        Friend Function getDistToPoint(ByVal Pnt As Point3d) As Double
            Dim tPnt As New Point3d(Pnt.X, Pnt.Y, 0.0)
            Dim tPntClosestOnSeg As Point3d = pCurve2D.GetClosestPointTo(tPnt, False)
            Return tPntClosestOnSeg.DistanceTo(tPnt)
        End Function
        ''' <summary>
        ''' Cross product of start→point with start→end in plan; it is positive to the right of the
        ''' direction of travel, negative to the left and 0 on the line. Start (0,0) and end (10,0)
        ''' with point (5,3) give 5·0 − 3·10 = −30, and point (5,−3) gives +30. The size is the
        ''' segment length times the point's distance from the line.
        ''' </summary>
        Friend Function getSideAngOfPoint(ByVal Pnt As Point3d) As Double
            Return (Pnt.X - pCurve2D.StartPoint.X) * (pCurve2D.EndPoint.Y - pCurve2D.StartPoint.Y) - (Pnt.Y - pCurve2D.StartPoint.Y) * (pCurve2D.EndPoint.X - pCurve2D.StartPoint.X)
        End Function
    End Class

    ''' <summary>
    ''' Creates a temporary volume section between Pnt1 and Pnt2 spanning Zmin to Zmax, lets it
    ''' generate 2D geometry for each solid in SourceItems and returns all generated entities, which
    ''' are not added to any database. Each entity takes its solid's layer, when that id is valid,
    ''' and its colour; hatches are kept only when includeHatches is set. Nothing or an empty
    ''' SourceItems gives an empty collection without creating a section.
    ''' </summary>
    Public Class TORTERIOSection
        Public Shared Function createSectionItems(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d, ByVal Zmin As Double, ByVal Zmax As Double, ByVal WidthO As Double, ByVal WidthI As Double, ByRef SourceItems As DBObjectCollection, ByVal includeHatches As Boolean) As DBObjectCollection
            Dim tItems As New DBObjectCollection

            Dim tSection As Section = Nothing
            If SourceItems IsNot Nothing AndAlso SourceItems.Count > 0 Then
                Try
                    '*** create section with state SectionState.Volume:
                    tSection = createSection_VOLUME(TrAct, Space, Pnt1, Pnt2, Zmin, Zmax, WidthO, WidthI)

                    ' Every item must be a Solid3d. The cast happens outside the inner Try, so any
                    ' other type ends the whole loop through the outer Catch, keeping what was
                    ' gathered so far.
                    For Each tSolid As Solid3d In SourceItems
                        Dim tHatches, tInter, tBack, tNeverHidden, tTangent As Array
                        tHatches = Nothing : tInter = Nothing : tBack = Nothing : tNeverHidden = Nothing : tTangent = Nothing

                        ' An error for one solid is logged and the loop moves on; if building that
                        ' message also throws, a message without the handle is logged instead.
                        Try
                            Dim tObjs As New DBObjectCollection
                            ' The call fills the five arrays; an array left as Nothing makes the
                            ' For Each over it throw, which counts as a failure for this solid.
                            tSection.GenerateSectionGeometry(tSolid, tTangent, tHatches, tInter, tBack, tNeverHidden)

                            If includeHatches Then
                                For Each tHatch As Entity In tHatches
                                    tObjs.Add(tHatch)
                                Next
                            End If
                            For Each tInt As Entity In tInter
                                tObjs.Add(tInt)
                            Next
                            For Each tbk As Entity In tBack
                                tObjs.Add(tbk)
                            Next
                            For Each tNHid As Entity In tNeverHidden
                                tObjs.Add(tNHid)
                            Next
                            For Each tTan As Entity In tTangent
                                tObjs.Add(tTan)
                            Next

                            ' With an invalid LayerId the generated entities keep their own layer,
                            ' while the colour is copied in every case.
                            If tSolid.LayerId.IsValid Then
                                For Each tObj As Entity In tObjs
                                    tObj.LayerId = tSolid.LayerId
                                Next
                            End If
                            For Each tObj As Entity In tObjs
                                tObj.Color = tSolid.Color
                            Next

                            For Each tObj As Teigha.DatabaseServices.DBObject In tObjs
                                tItems.Add(tObj)
                            Next
                        Catch ex As Exception
                            Try
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Schnitt/Ansicht aufgetreten, Handle: &h" & Hex(tSolid.Handle.Value) & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Error creating view/section, handle. &h" & Hex(tSolid.Handle.Value) & ".", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                                End If
                            Catch exZ1 As Exception
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Schnitt/Ansicht aufgetreten.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Error creating view/section.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                                End If
                            End Try
                        End Try
                    Next
                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler bei Schnitt-/Ansichtserstellung.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error during creation of section/view.", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                Finally
                    ' The temporary section is erased after every solid is processed, and after an
                    ' error as well.
                    If tSection IsNot Nothing Then tSection.Erase()
                End Try
            End If

            Return tItems
        End Function
        ''' <summary>
        ''' Creates a plain two-point section in the given space, with Z as the vertical direction,
        ''' and adds it to the transaction.
        ''' </summary>
        Private Shared Function createSection_PLANE(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef Space As BlockTableRecord, ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d) As Section
            Dim tSection As Section = Nothing

            Dim tPntColl As New Point3dCollection(New Point3d() {Pnt1, Pnt2})
            tSection = New Section(tPntColl, Vector3d.ZAxis)

            Space.AppendEntity(tSection)
            TrAct.AddNewlyCreatedDBObject(tSection, True)

            Return tSection
        End Function
        ''' <summary>
        ''' Builds the volume section used by createSectionItems and adds it to Space through TrAct.
        ''' The box reaches from 0.001 below Zmin to 0.001 above Zmax, and extends WidthO + 0.001 to
        ''' one side of the line and WidthI + 0.001 to the other.
        ''' </summary>
        Private Shared Function createSection_VOLUME(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef Space As BlockTableRecord, ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d, ByVal Zmin As Double, ByVal Zmax As Double, ByVal WidthO As Double, ByVal WidthI As Double) As Section
            Dim tSection As Section = Nothing
            Dim tOffset As Double = 0.001

            ' The section line sits at Zmin, so both heights set below are measured from that
            ' level.
            Dim tLoc1 As New Point3d(Pnt1.X, Pnt1.Y, Zmin)
            Dim tLoc2 As New Point3d(Pnt2.X, Pnt2.Y, Zmin)

            Dim tPntColl As New Point3dCollection(New Point3d() {tLoc1, tLoc2})
            tSection = New Section(tPntColl, Vector3d.ZAxis)
            tSection.State = SectionState.Volume

            Space.AppendEntity(tSection)
            TrAct.AddNewlyCreatedDBObject(tSection, True)

            ' Example: Zmin 0 and Zmax 3 give 3.001 above the line and 0.001 below it, so solids
            ' ending exactly at either level still fall inside the box.
            tSection.SetHeight(SectionHeight.HeightAboveSectionLine, Zmax - Zmin + tOffset)
            tSection.SetHeight(SectionHeight.HeightBelowSectionLine, tOffset)

            Dim tSectionSts As SectionSettings
            tSectionSts = TrAct.GetObject(tSection.Settings, OpenMode.ForWrite)

            ' The 2D section type is made current, with intersection fill, background and curve
            ' tangency lines shown and foreground geometry hidden.
            tSectionSts.SetVisibility(SectionType.Section3d, SectionGeometry.IntersectionBoundary, True)
            tSectionSts.SetVisibility(SectionType.Section2d, SectionGeometry.IntersectionFill, True)
            tSectionSts.SetVisibility(SectionType.Section2d, SectionGeometry.BackgroundGeometry, True)
            tSectionSts.SetVisibility(SectionType.Section2d, SectionGeometry.ForegroundGeometry, False)
            tSectionSts.SetVisibility(SectionType.Section2d, SectionGeometry.CurveTangencyLines, True)
            tSectionSts.CurrentSectionType = SectionType.Section2d

            Dim tAng As Double = tLoc1.GetVectorTo(tLoc2).AngleOnPlane(New Plane)
            ' Each end point is moved sideways by the polar offset; with WidthO 2 the outer
            ' corners lie 2.001 from the section line.
            Dim tLoc1_0_out As Point3d = TORTERIOAcTools.getPolarPoint(tLoc1, WidthO + tOffset, tAng + PIH)
            Dim tLoc2_0_out As Point3d = TORTERIOAcTools.getPolarPoint(tLoc2, WidthO + tOffset, tAng + PIH)
            Dim tLoc2_0_in As Point3d = TORTERIOAcTools.getPolarPoint(tLoc2, WidthI + tOffset, tAng - PIH)
            Dim tLoc1_0_in As Point3d = TORTERIOAcTools.getPolarPoint(tLoc1, WidthI + tOffset, tAng - PIH)
            ' If the first vertex order throws, the same four corners are tried in reverse order;
            ' if that also throws, the first error is logged and the section is returned with
            ' whatever vertices it then has.
            Try
                '*** default "normal" point order:
                tSection.SetVertex(0, tLoc1_0_out)
                tSection.SetVertex(1, tLoc2_0_out)
                tSection.SetVertex(2, tLoc2_0_in)
                tSection.SetVertex(3, tLoc1_0_in)
            Catch ex As Exception
                Try
                    '*** try reverse point order:
                    tSection.SetVertex(0, tLoc1_0_in)
                    tSection.SetVertex(1, tLoc2_0_in)
                    tSection.SetVertex(2, tLoc2_0_out)
                    tSection.SetVertex(3, tLoc1_0_out)
                Catch exZ As Exception
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler bei Schnitt-/Ansichtserstellung (Schnittlinienverlauf).", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error during creation of section/view (Section line geometry).", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                End Try
            End Try

            Return tSection
        End Function
    End Class

End Class

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports Room = TORTERIO.CBox.CBoxBimBaseFunctions.TORTERIOBimRoom
Imports Solid = TORTERIO.CBox.CBoxBimBaseFunctions.mySOLID

''' <summary>
''' Both licence checks in this program always refuse, so these tests run the wall-view command's
''' collecting and cutting steps directly on a drawing built for them.
''' </summary>
Public Class OutlineSegmentsToSectionsTests
    ''' <summary>
    ''' What executeFunction does after the licence check, up to the views: the picked point, the solids
    ''' (with xref solids), the section lines assigned to their rooms, and each solid sorted into band A
    ''' or B of each line, the point typed as "0,10". Returns the rooms, or Nothing where a step stops the run.
    ''' </summary>
    Private Shared Function CollectBehindCheck(doc As Document, tr As Transaction, func As AcScriptObjects_BIM_OutlineSegmentsToSections, ByRef solids As List(Of Solid)) As Dictionary(Of String, Room)
        Dim tPick As Point3d, tPicked As Boolean
        ' CommandLine supplies "0,10" as the answer typed at the prompt; Editor.GetPoint parses it
        ' as x,y with the invariant culture and sets z to 0.
        CommandLine(Sub() tPicked = TORTERIOAcTools.getPoint(doc.Editor, "Startpunkt zeigen: ", tPick), "0,10")
        ' A cancelled pick stops the run with Nothing, as the command does.
        If Not tPicked Then Return Nothing
        ' As in the optimize command, blank means every layer and semicolons become commas.
        Dim tLayers As String = If(String.IsNullOrWhiteSpace(func.SourceLayer_Solids), "*", func.SourceLayer_Solids.Replace(";", ","))
        Dim tIds = TORTERIOAcTools.getSelectionSet(doc.Editor, tLayers, True, False, "").GetObjectIds
        ' The ByRef list is always replaced here, so whatever list the caller passed in is
        ' dropped.
        solids = If(func.SearchXRefsSOLID, CBoxBimBaseFunctions.getObjectsFromXRef_3DSOLIDS(doc, tr, tLayers.Split(","c)), New List(Of Solid))
        Dim tLineIds = TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(doc.Editor, "TORTERIOBimRoom")
        Dim tRooms = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(doc, tr, func.FilterExcludeRoomDateName, func.SearchXRefsSPACE)
        For Each tId As ObjectId In tIds
            ' A reference to an ordinary block is exploded and its solids are kept; xref
            ' references are skipped here, and their solids come only from the xref search above.
            If tId.ObjectClass.DxfName = "INSERT" Then
                Dim tRef As BlockReference = tr.GetObject(tId, OpenMode.ForRead)
                If Not CType(tr.GetObject(tRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).IsFromExternalReference Then
                    Dim tParts As New DBObjectCollection
                    tRef.Explode(tParts)
                    For Each tPart As Solid3d In tParts.OfType(Of Solid3d)
                        ' Each exploded solid takes the reference's layer, so later cuts of it are
                        ' drawn on the block's layer.
                        tPart.LayerId = tRef.LayerId
                        solids.Add(New Solid(tPart))
                    Next
                End If
            ElseIf tId.ObjectClass.DxfName = "3DSOLID" Then
                Dim tSolid As New Solid(CType(tr.GetObject(tId, OpenMode.ForRead), Solid3d))
                ' Solids classified as spaces are left out, so a room is never sorted into the
                ' bands of its own walls.
                If Not tSolid.isRoom Then solids.Add(tSolid)
            End If
        Next
        For Each tId As ObjectId In tLineIds
            ' Objects with room EED that are not curves, such as the region getCreateOutline adds,
            ' are skipped here, so BuildRoom's office gets only its four walls as section lines.
            Dim tCurve As Curve = TryCast(tr.GetObject(tId, OpenMode.ForRead), Curve)
            If tCurve IsNot Nothing Then
                Dim tKey As String = Room.getRoomObjectByEED(tCurve).Key
                ' The line joins the room whose key matches its EED; with no matching room the
                ' null-conditional call drops the line.
                tRooms.Values.FirstOrDefault(Function(r) r.Key = tKey)?.addSectionLine(tCurve)
            End If
        Next
        For Each tSolid As Solid In solids
            ' Every solid is measured against every section line of every room that has any, so
            ' one solid can land in the bands of several walls.
            For Each tLine In tRooms.Values.Where(Function(r) r.SectionLines IsNot Nothing).SelectMany(Function(r) r.SectionLines)
                Dim tDist As Double = tLine.getDistToPoint(tSolid.ExtentsCenterZ0)
                ' A negative side value means the solid's centre lies left of the line's
                ' direction, which for walls walked clockwise is outside the room, so the outside
                ' distances AO and BO apply there.
                Dim tOutside As Boolean = tLine.getSideAngOfPoint(tSolid.ExtentsCenterZ0) < 0
                Dim tA As Double = If(tOutside, func.DistTo3DObjectsAO, func.DistTo3DObjectsAI), tB As Double = If(tOutside, func.DistTo3DObjectsBO, func.DistTo3DObjectsBI)
                ' A centre within 0.00001 of the line goes into band B only, never A.
                If tDist <= 0.00001 Then
                    tLine.addSolidObjsToViewB(tSolid)
                Else
                    ' Band A covers distances up to tA, band B those over tA up to tB, and a solid
                    ' farther away is left out. With the defaults the socket, 0.05 inside the
                    ' bottom wall, goes to A and the cabinet, 0.3 inside, to B.
                    If tDist > tA AndAlso tDist <= tB Then tLine.addSolidObjsToViewB(tSolid)
                    If tDist <= tA Then tLine.addSolidObjsToViewA(tSolid)
                End If
            Next
        Next
        Return tRooms
    End Function

    ''' <summary>
    ''' Office 5 x 4 x 3 (space) with its four walls as polylines walked clockwise and carrying its EED,
    ''' plus a region with the same EED; Socket 0.05 and Cabinet 0.3 inside the bottom wall, Far 2 outside
    ''' it, a block whose solid sits 0.05 inside the right wall, and an xref moved by (2.5, 3.95) whose
    ''' solid (layer FURN, colour 3, ByLayer) lands 0.05 inside the top wall.
    ''' </summary>
    Private Shared Function BuildRoom(tr As Transaction, db As Database) As Room
        Dim tOffice As New Room(AddSpace(tr, db, 0, 0, 5, 4, "1.01", "Office", "").ObjectId)
        Room.registerEEDAppName(db, tr)
        ' Walked in this order the corners go up the left wall, across the top, down the right and
        ' back along the bottom, so the walls run clockwise.
        Dim tCorners = {New Point2d(0, 0), New Point2d(0, 4), New Point2d(5, 4), New Point2d(5, 0), New Point2d(0, 0)}
        For ii As Integer = 0 To 3
            Dim tWall As New Polyline
            tWall.AddVertexAt(0, tCorners(ii), 0, 0, 0)
            tWall.AddVertexAt(1, tCorners(ii + 1), 0, 0, 0)
            tOffice.saveToEED(tr, Append(tr, db, tWall))
        Next
        ' The outline region carries the same EED but is no curve, so it yields no section line.
        tOffice.getCreateOutline(tr, ModelSpace(tr, db), db.Clayer)
        ' Read as corner (2.4,0.03,0.3) and size 0.2 x 0.04 x 0.2, the socket's centre is
        ' (2.5,0.05); the cabinet's works out the same way to (1.5,0.3) and Far's to (2.5,-2).
        Dim tSocket As Solid3d = AddBox(tr, db, 2.4, 0.03, 0.3, 0.2, 0.04, 0.2)
        tSocket.LayerId = CBoxToolsCAD.createLayer(tr, db, "ELEC")
        tSocket.ColorIndex = 1
        AddBox(tr, db, 1, 0.2, 0, 1, 0.2, 2)
        AddBox(tr, db, 2, -2.5, 0, 1, 1, 1)
        Dim tBlocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
        Dim tLamp As New BlockTableRecord With {.Name = "LAMP"}
        tBlocks.Add(tLamp)
        Dim tLampSolid As New Solid3d
        tLampSolid.CreateBox(0.1, 0.1, 0.1)
        tLamp.AppendEntity(tLampSolid)
        ' The lamp's 0.1 box is centred on the block origin, so inserted at (4.95,2,1.5) its
        ' centre lies 0.05 inside the right wall at x 5.
        Append(tr, db, New BlockReference(New Point3d(4.95, 2, 1.5), tLamp.ObjectId))
        Dim xdb As New Database(True, True)
        Using xtr As Transaction = xdb.TransactionManager.StartTransaction
            Dim tFurn As ObjectId = CBoxToolsCAD.createLayer(xtr, xdb, "FURN")
            CType(tFurn.Open(OpenMode.ForWrite), LayerTableRecord).Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 3)
            ' The xref box spans -0.1 to 0.1 about the origin; moved by (2.5,3.95) its centre
            ' lands 0.05 inside the top wall, and its minimum point at (2.4,3.85).
            AddBox(xtr, xdb, -0.1, -0.1, 0, 0.2, 0.2, 0.5).LayerId = tFurn
            xtr.Commit()
        End Using
        AttachOnce(tr, db, xdb, "furniture.dwg", New Vector3d(2.5, 3.95, 0))
        Return tOffice
    End Function

    Private Shared Function Centres(solids As IEnumerable(Of Solid)) As String()
        ' Band lists stay Nothing until a solid is added, so Nothing is read as empty; centres are
        ' rounded to 3 places.
        Return If(solids, {}).Select(Function(s) Math.Round(s.ExtentsCenterZ0.X, 3) & "," & Math.Round(s.ExtentsCenterZ0.Y, 3)).ToArray
    End Function

    <Fact>
    Public Sub OutlineSegmentsToSections_BehindCheck_SortsSolidsIntoBandsBesideEachWall()
        Dim tDoc As Document = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            BuildRoom(tr, tDoc.Database)
            Dim tSolids As List(Of Solid) = Nothing
            Dim tRooms = CollectBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineSegmentsToSections With {.SearchXRefsSOLID = True}, tSolids)

            Dim tLines = tRooms.Values.Single.SectionLines
            ' The section lines keep the clockwise order in which the walls were drawn: left, top,
            ' right, bottom.
            Assert.Equal({"0,0>0,4", "0,4>5,4", "5,4>5,0", "5,0>0,0"}, tLines.Select(Function(l) l.SegStartPoint.X & "," & l.SegStartPoint.Y & ">" & l.SegEndPoint.X & "," & l.SegEndPoint.Y))
            Assert.Equal({"2.5,3.95"}, Centres(tLines(1).SolidObjsToViewA))
            Assert.Equal({"4.95,2"}, Centres(tLines(2).SolidObjsToViewA))
            Assert.Equal({"2.5,0.05"}, Centres(tLines(3).SolidObjsToViewA))
            Assert.Equal({"1.5,0.3"}, Centres(tLines(3).SolidObjsToViewB))
            Assert.Null(tLines(0).SolidObjsToViewA)
            ' Far lies 2 outside the bottom wall, beyond every band, yet it is still among the
            ' collected solids.
            Assert.Contains("2.5,-2", Centres(tSolids))
            Dim tXrefSolid As Solid3d = tLines(1).SolidObjsToViewA.Single.get3DSolid
            ' The xref solid handed over reports colour index 3, which it takes from the xref
            ' layer FURN.
            Assert.Equal(3, tXrefSolid.ColorIndex)
            AssertAt(New Point3d(2.4, 3.85, 0), tXrefSolid.GeometricExtents.MinPoint)
        End Using
    End Sub

    <Fact>
    Public Sub createSectionItems_CutsBandASolidsOnTheirLayers_LeavesNoSection()
        Dim tDoc As Document = NewDrawing()
        Dim db As Database = tDoc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            BuildRoom(tr, db)
            Dim tSolids As List(Of Solid) = Nothing
            Dim tRooms = CollectBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineSegmentsToSections, tSolids)
            Dim tOffice As Room = tRooms.Values.Single
            Dim tWall = tOffice.SectionLines(3)
            ' executeFunction's order: the room's heights first (they cache its solid), then the band's solids
            Dim tZmin As Double = tOffice.Zmin, tZmax As Double = tOffice.Zmax
            Dim tBandA As DBObjectCollection = tWall.getSolidsA
            ' Far is added to band A by hand although it lies 2 from the wall, well beyond the 0.1
            ' depths passed below.
            tBandA.Add(tSolids.Single(Function(s) s.ExtentsCenterZ0.Y = -2).get3DSolid)
            Dim tMs As BlockTableRecord = ModelSpace(tr, db)
            Dim tItems = CBoxBimBaseFunctions.TORTERIOSection.createSectionItems(tr, tMs, tWall.SegStartPoint, tWall.SegEndPoint, tZmin, tZmax, 0.1, 0.1, tBandA, False)

            ' Only layers 0 and ELEC appear, four lines each, and the socket's lines keep its
            ' layer and its colour 1.
            Assert.Equal({"0", "0", "0", "0", "ELEC", "ELEC", "ELEC", "ELEC"}, tItems.Cast(Of Line).Select(Function(l) l.Layer).OrderBy(Function(n) n))
            Dim tSocketView As New Extents3d
            For Each tLine As Line In tItems.Cast(Of Line).Where(Function(l) l.Layer = "ELEC")
                Assert.Equal(1, tLine.ColorIndex)
                tSocketView.AddExtents(tLine.GeometricExtents)
            Next
            ' The socket's lines lie at y -0.101, 0.101 outside the bottom wall's line at y 0, and
            ' span its width 2.4 to 2.6 and height 0.3 to 0.5.
            AssertAt(New Point3d(2.4, -0.101, 0.3), tSocketView.MinPoint)
            AssertAt(New Point3d(2.6, -0.101, 0.5), tSocketView.MaxPoint)
            ' No section object is left in model space after the cut.
            Assert.Empty(tMs.Cast(Of ObjectId).Where(Function(i) i.ObjectClass.DxfName = "SECTIONOBJECT"))
            ' An empty solid collection yields no items at all.
            Assert.Empty(CBoxBimBaseFunctions.TORTERIOSection.createSectionItems(tr, tMs, tWall.SegStartPoint, tWall.SegEndPoint, 0, 3, 0.1, 0.1, New DBObjectCollection, False))
        End Using
    End Sub

    <Fact>
    Public Sub getPoint_TakesTypedXY_EmptyAnswerCancels()
        Dim tEd As Bricscad.EditorInput.Editor = NewDrawing().Editor
        Dim tPnt As Point3d, tOk As Boolean
        ' A typed "x,y" gives z 0.
        CommandLine(Sub() tOk = TORTERIOAcTools.getPoint(tEd, "Startpunkt zeigen: ", tPnt), "12.5,-3")
        Assert.True(tOk)
        Assert.Equal(New Point3d(12.5, -3, 0), tPnt)
        ' An empty answer splits into a single part, fewer than the two required, so GetPoint
        ' cancels and getPoint returns False.
        CommandLine(Sub() tOk = TORTERIOAcTools.getPoint(tEd, "Startpunkt zeigen: ", tPnt), "")
        Assert.False(tOk)
    End Sub

    <Fact>
    Public Sub LineRules_SideSign_DistanceBeyondEnds_SolidOnLineInBandBOnly()
        Dim tRoom As New Room("1", "R", "", 1, ObjectId.Null)
        ' The line lies at z 2 while the test points are at z 0 or 7, and the results below show
        ' that height is ignored.
        tRoom.addSectionLine(New Line(New Point3d(0, 0, 2), New Point3d(4, 0, 2)))
        Dim tLine = tRoom.SectionLines.Single
        ' For the direction (4,0) and the point's offset (1,1), the cross product is 4·1 − 0·1 = 4
        ' and the side value is its negation, −4; for (1,-2) it is −(−8) = 8.
        Assert.Equal(-4.0, tLine.getSideAngOfPoint(New Point3d(1, 1, 0)))
        Assert.Equal(8.0, tLine.getSideAngOfPoint(New Point3d(1, -2, 0)))
        ' The point (5,3) lies beyond the end (4,0), so its distance is taken to that end: √(1² +
        ' 3²) = √10.
        Assert.Equal(Math.Sqrt(10), tLine.getDistToPoint(New Point3d(5, 3, 7)), 9)
        Assert.Equal(3.0, tLine.getDistToPoint(New Point3d(2, -3, 0)), 9)

        Dim tDoc As Document = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            BuildRoom(tr, tDoc.Database)
            ' This box is centred at (0,2), right on the left wall, so its distance is 0 and it
            ' falls into band B only.
            AddBox(tr, tDoc.Database, -0.1, 1.9, 0, 0.2, 0.2, 1)
            Dim tSolids As List(Of Solid) = Nothing
            Dim tRooms = CollectBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineSegmentsToSections, tSolids)
            Dim tLeftWall = tRooms.Values.Single.SectionLines(0)
            Assert.Null(tLeftWall.SolidObjsToViewA)
            Assert.Equal({"0,2"}, Centres(tLeftWall.SolidObjsToViewB))
        End Using
    End Sub

    <Fact>
    Public Sub Settings_AndNames_InGermanAndEnglish()
        Dim tFunc As New AcScriptObjects_BIM_OutlineSegmentsToSections With {.SourceLayer_Solids = "", .DestLayer = "VIEWS",
            .DistTo3DObjectsAI = 0.2, .DistTo3DObjectsAO = 0.15, .DistTo3DObjectsBI = 0.8, .DistTo3DObjectsBO = 0.6}
        Assert.Equal("*", tFunc.SourceLayer_Solids)
        Assert.Equal("VIEWS", tFunc.DestLayer)
        Assert.Equal({0.2, 0.15, 0.8, 0.6}, {tFunc.DistTo3DObjectsAI, tFunc.DistTo3DObjectsAO, tFunc.DistTo3DObjectsBI, tFunc.DistTo3DObjectsBO})
        ' Unlike the optimize function, this one names the base software it needs.
        Assert.Equal("BricsCAD BIM or Ultimate", tFunc.missingBaseSoftwareName)
        AssertNames(tFunc, "BIM-Raum Wandansichten", "BIM-Space to Section/Views")
    End Sub
End Class

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports Outline = TORTERIO.CBox.CBoxBimBaseFunctions.TORTERIOBimRoomOutline
Imports Room = TORTERIO.CBox.CBoxBimBaseFunctions.TORTERIOBimRoom
Imports Segment = TORTERIO.CBox.CBoxBimBaseFunctions.TORTERIOBimRoomOutlineSegment

''' <summary>
''' Both licence checks in this program always refuse, so these tests run the outline-optimize steps
''' that follow the check directly and compare the walls they draw, rounded and sorted.
''' </summary>
Public Class OutlineOptimizeTests
    ''' <summary>What executeFunction does after the licence check, the ring linked as it links it; the polylines made.</summary>
    Private Shared Function OptimizeBehindCheck(doc As Document, tr As Transaction, func As AcScriptObjects_BIM_OutlineOptimize) As List(Of Polyline)
        Dim db As Database = doc.Database
        ' An empty or blank source layer means every layer; semicolons become commas because the
        ' selection filter takes comma-separated wildcard patterns, e.g. "A-*;ROOMS" becomes
        ' "A-*,ROOMS".
        Dim tFilter As String = If(String.IsNullOrWhiteSpace(func.SourceLayer), "*", func.SourceLayer.Replace(";", ","))
        Room.registerEEDAppName(db, tr)
        Dim tOutlines As New List(Of Outline)
        ' The selection test below shows what comes back: regions and polylines on layers matching
        ' the filter, while lines on those same layers are left out.
        For Each tId As ObjectId In TORTERIOAcTools.selectMultipleCurves(doc, "", tFilter, True, False, False, False, True)
            Dim tObj As DBObject = tr.GetObject(tId, OpenMode.ForRead)
            ' Only regions and polylines reach this point, and each has its own Outline
            ' constructor.
            Dim tOutline As Outline = If(TypeOf tObj Is Region, New Outline(CType(tObj, Region)), New Outline(CType(tObj, Polyline)))
            ' An outline is valid only if enough segments are left once tiny ones are dropped (see
            ' the rules test), so the ring linking below never indexes an empty segment list.
            If tOutline.isValid Then tOutlines.Add(tOutline)
        Next
        ' Each outline's segments are linked into a closed ring: with four segments the next links
        ' run 0→1→2→3→0, and segment 0's previous link is segment 3.
        For Each tOutline As Outline In tOutlines
            Dim tSegs = tOutline.Segments
            tSegs(0).SegmentPrevious = tSegs(tSegs.Count - 1)
            For ii As Integer = 0 To tSegs.Count - 2
                tSegs(ii).SegmentNext = tSegs(ii + 1)
            Next
            tSegs(tSegs.Count - 1).SegmentNext = tSegs(0)
            ' The last segment is flagged as the one that closes the ring.
            tSegs(tSegs.Count - 1).pIsClosingSeg = True
            ' Reorienting happens after the ring is linked, so the wall walk below runs clockwise;
            ' a ring already clockwise keeps its order (see the ring-walk test).
            tOutline.reorientToClockwise()
        Next
        Dim tMs As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
        ' The destination layer is made or fetched once, and every polyline drawn goes onto it.
        Dim tLayerId As ObjectId = CBoxToolsCAD.createLayer(tr, db, func.DestLayer)
        Dim tMade As New List(Of ObjectId)
        For Each tOutline As Outline In tOutlines
            ' The walk starts at the longest segment and ends at the first segment it meets that
            ' is already marked handled.
            Dim tSeg = tOutline.findLongestSegment
            While Not tSeg.pSegIsHandled
                ' Only a segment longer than MaxDistToClean starts a wall; one exactly equal
                ' counts as short. findEndSegment reaches past short jogs to the wall's last
                ' segment (tolerance 0.001), createPline draws one straight polyline up to it, and
                ' the walk goes on after it. In NicheRoom(0.05) the top wall, its 0.05 jogs and
                ' the niche piece all become "0,6>10,6".
                If tSeg.pDist > func.MaxDistToClean Then
                    Dim tEnd = tOutline.findEndSegment(tSeg, func.MaxDistToClean, 0.001)
                    tMade.Add(tSeg.createPline(tr, tMs, tLayerId, tEnd, tOutline))
                    tSeg = tEnd.SegmentNext
                Else
                    ' A short segment outside any wall is only marked handled: in a 2 x 1
                    ' rectangle with MaxDistToClean 2 no side is longer than 2, so nothing is
                    ' drawn.
                    tSeg.pSegIsHandled = True
                    tSeg = tSeg.SegmentNext
                End If
            End While
        Next
        ' The ids are reopened for reading so the tests can check each polyline's points, layer
        ' and EED.
        Return tMade.Select(Function(i) CType(i.Open(OpenMode.ForRead), Polyline)).ToList
    End Function

    Private Shared Function ClosedPolyline(ParamArray xy As Double()) As Polyline
        Return LayerPolyline(ObjectId.Null, xy)
    End Function
    Private Shared Function LayerPolyline(layerId As ObjectId, ParamArray xy As Double()) As Polyline
        Dim tPl As New Polyline With {.Closed = True, .LayerId = layerId}
        ' The arguments are read as x,y pairs: (0,0, 10,0) gives vertex 0 at (0,0) and vertex 1 at
        ' (10,0).
        For ii As Integer = 0 To xy.Length - 1 Step 2
            tPl.AddVertexAt(ii \ 2, New Point2d(xy(ii), xy(ii + 1)), 0, 0, 0)
        Next
        Return tPl
    End Function

    ''' <summary>Each polyline as "x1,y1>x2,y2" (rounded to 4 places), sorted.</summary>
    Private Shared Function Walls(pls As IEnumerable(Of Polyline)) As String()
        ' Rounding and sorting make the comparison ignore drawing order and floating noise; a wall
        ' from (0,6) to (10,6) reads "0,6>10,6".
        Return pls.Select(Function(p) String.Join(">", {p.StartPoint, p.EndPoint}.Select(Function(q) Math.Round(q.X, 4) & "," & Math.Round(q.Y, 4)))).OrderBy(Function(s) s).ToArray
    End Function

    ''' <summary>A 10 x 6 room whose top wall has a door niche stepping out by Jog between x 4 and 6.</summary>
    Private Shared Function NicheRoom(jog As Double) As Polyline
        ' The vertices run anticlockwise from the origin; the niche is
        ' (6,6)→(6,6+jog)→(4,6+jog)→(4,6) inside the top edge.
        Return ClosedPolyline(0, 0, 10, 0, 10, 6, 6, 6, 6, 6 + jog, 4, 6 + jog, 4, 6, 0, 6)
    End Function

    <Fact>
    Public Sub OutlineOptimize_BehindCheck_MakesOneStraightPolylinePerWallWithRoomEED()
        ' The office comes from a polyline carrying Room EED, the kitchen from a space outline;
        ' the line on ROOMS must yield no wall, and the office's 0.05 niche must fold into its top
        ' wall.
        Dim tDoc As Document = NewDrawing()
        Dim db As Database = tDoc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim tRoomsLayer As ObjectId = CBoxToolsCAD.createLayer(tr, db, "ROOMS")
            Room.registerEEDAppName(db, tr)
            Dim tOffice As New Room("1.01", "Office", "", 59.9, ObjectId.Null)
            Dim tNiche As Polyline = Append(tr, db, NicheRoom(0.05))
            tNiche.LayerId = tRoomsLayer
            tOffice.saveToEED(tr, tNiche)
            ' The kitchen space spans x 20 to 24 and y 0 to 3, which gives the four walls starting
            ' at x 20 and 24 expected below.
            Dim tKitchen As New Room(AddSpace(tr, db, 20, 0, 4, 3, "1.02", "Kitchen", "").ObjectId)
            tKitchen.getCreateOutline(tr, ModelSpace(tr, db), tRoomsLayer)
            Append(tr, db, New Line(New Point3d(0, 0, 0), New Point3d(9, 9, 0)) With {.LayerId = tRoomsLayer})

            Dim tMade = OptimizeBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineOptimize With {.SourceLayer = "ROOMS", .DestLayer = "A-WALL"})

            Assert.Equal({"0,0>0,6", "0,6>10,6", "10,0>0,0", "10,6>10,0", "20,0>20,3", "20,3>24,3", "24,0>20,0", "24,3>24,0"}, Walls(tMade))
            Assert.All(tMade, Sub(p) Assert.Equal("A-WALL", p.Layer))
            ' Each wall carries the EED of the room it came from, so the walls yield exactly the
            ' two room keys.
            Assert.Equal({tOffice.Key, tKitchen.Key}, tMade.Select(Function(p) Room.getRoomObjectByEED(p).Key).Distinct)
        End Using
    End Sub

    <Fact>
    Public Sub selectMultipleCurves_TakesRegionsAndPolylinesOnMatchingLayersOnly()
        Dim tDoc As Document = NewDrawing()
        Dim db As Database = tDoc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' The filter "a-*,ROOMS" below matches A-ROOM and ROOMS but not OTHER.
            Dim tLayers = {"A-ROOM", "ROOMS", "OTHER"}.Select(Function(n) CBoxToolsCAD.createLayer(tr, db, n)).ToArray
            Dim tPl = Append(tr, db, LayerPolyline(tLayers(0), 0, 0, 1, 0, 1, 1))
            ' CreateFromCurves returns a collection; Single also checks that exactly one region
            ' came out.
            Dim tReg As Region = Region.CreateFromCurves(New DBObjectCollection From {ClosedPolyline(0, 0, 2, 0, 2, 2)}).Cast(Of Region).Single
            tReg.LayerId = tLayers(1)
            Append(tr, db, tReg)
            Append(tr, db, New Line(Point3d.Origin, New Point3d(1, 1, 0)) With {.LayerId = tLayers(1)})
            Append(tr, db, LayerPolyline(tLayers(2), 0, 0, 3, 0, 3, 3))

            Dim tFound = TORTERIOAcTools.selectMultipleCurves(tDoc, "", "a-*,ROOMS", True, False, False, False, True)
            ' The line on ROOMS is skipped, leaving the polyline and the region, in that order.
            Assert.Equal({tPl.ObjectId, tReg.ObjectId}, tFound)
        End Using
    End Sub

    <Fact>
    Public Sub findEndSegment_WallDirectionAcrossZero_IsOnePolyline()
        ' Walked clockwise, wall A runs at just under 2π, a jog of 0.05 steps down, and wall B runs at just over 0.
        Dim tDoc As Document = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            ' As drawn this ring runs anticlockwise, so reorienting reverses it to
            ' (0,0)→(5,-0.002)→(5,-0.052)→(10,-0.051)→(10,-20)→(0,-20); the first and third
            ' segments still merge into one wall, giving four walls.
            Append(tr, tDoc.Database, ClosedPolyline(0, 0, 0, -20, 10, -20, 10, -0.051, 5, -0.052, 5, -0.002))
            Dim tMade = OptimizeBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineOptimize With {.DestLayer = "A-WALL"})
            Assert.Equal(4, tMade.Count)
            Assert.Contains("0,0>10,-0.004", Walls(tMade))
        End Using
    End Sub

    <Fact>
    Public Sub OutlineRules_TinySegmentsDropped_RegionNeedsThree_PolylineTwo_JogOfMaxDistIsShort()
        ' The edge from (5,0) up to (5,0.00005) is tiny and dropped, leaving two segments: enough
        ' for a polyline outline but not for a region.
        Dim tSliver As Polyline = ClosedPolyline(0, 0, 5, 0, 5, 0.00005)
        Assert.Equal(2, New Outline(tSliver).Segments.Count)
        Assert.True(New Outline(tSliver).isValid)
        Dim tSliverRegion As Region = Region.CreateFromCurves(New DBObjectCollection From {tSliver}).Cast(Of Region).Single
        Assert.False(New Outline(tSliverRegion).isValid)
        Assert.True(New Outline(Region.CreateFromCurves(New DBObjectCollection From {ClosedPolyline(0, 0, 5, 0, 5, 3)}).Cast(Of Region).Single).isValid)
        ' Two vertices 0.0001 apart leave no segment long enough to keep.
        Assert.False(New Outline(ClosedPolyline(0, 0, 0.0001, 0)).isValid)

        Dim tDoc As Document = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            Append(tr, tDoc.Database, NicheRoom(0.125))
            ' The niche jogs are exactly 0.125, equal to MaxDistToClean, so they count as short
            ' and the top wall stays one polyline.
            Dim tMade = OptimizeBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineOptimize With {.MaxDistToClean = 0.125})
            Assert.Equal({"0,0>0,6", "0,6>10,6", "10,0>0,0", "10,6>10,0"}, Walls(tMade))
        End Using
    End Sub

    <Fact>
    Public Sub RingWalk_ClockwiseRingKeepsItsDirection_AllSegmentsShortGivesNone()
        Dim tDoc As Document = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            ' Clockwise, its bottom wall bowed inward: four left turns and four right turns.
            Append(tr, tDoc.Database, ClosedPolyline(0, 0, 0, 10, 10, 10, 10, 0, 8, 1, 6, 1.6, 4, 1.6, 2, 1))
            ' Every side is long enough to be its own wall, and each one keeps the clockwise
            ' direction it was drawn in.
            Assert.Equal({"0,0>0,10", "0,10>10,10", "10,0>8,1", "10,10>10,0", "2,1>0,0", "4,1.6>2,1", "6,1.6>4,1.6", "8,1>6,1.6"}, Walls(OptimizeBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineOptimize)))
        End Using
        tDoc = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            Append(tr, tDoc.Database, ClosedPolyline(0, 0, 2, 0, 2, 1, 0, 1))
            ' The longest side, 2, is not greater than MaxDistToClean 2, so every segment is short
            ' and no polyline is made.
            Assert.Empty(OptimizeBehindCheck(tDoc, tr, New AcScriptObjects_BIM_OutlineOptimize With {.MaxDistToClean = 2}))
        End Using
    End Sub

    <Fact>
    Public Sub createPline_ArcPieceOfARaisedOutline_LiesAtItsLevel()
        Dim tDoc As Document = NewDrawing()
        Dim db As Database = tDoc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' The arc is centred at (2,0,3); the outline passed with it lies flat at z 0, yet the
            ' polyline drawn takes the arc's level of 3.
            Dim tArcSeg As New Segment(New Arc(New Point3d(2, 0, 3), 2, 0, Math.PI), Nothing)
            Dim tId As ObjectId = tArcSeg.createPline(tr, ModelSpace(tr, db), db.Clayer, tArcSeg, New Outline(ClosedPolyline(0, 0, 4, 0, 4, 3)))
            Assert.Equal(3.0, CType(tId.Open(OpenMode.ForRead), Polyline).Elevation)
        End Using
    End Sub

    <Fact>
    Public Sub Settings_AndNames_InGermanAndEnglish()
        ' A blank source layer reads back as "*", and this function names no missing base
        ' software.
        Dim tFunc As New AcScriptObjects_BIM_OutlineOptimize With {.SourceLayer = " ", .DestLayer = "A-WALL", .MaxDistToClean = 0.25}
        Assert.Equal("*", tFunc.SourceLayer)
        Assert.Equal("A-WALL", tFunc.DestLayer)
        Assert.Equal(0.25, tFunc.MaxDistToClean)
        Assert.Equal("", tFunc.missingBaseSoftwareName)
        AssertNames(tFunc, "BIM-Raum Außengrenze optimieren/segmentieren", "BIM-Space-Outline optimize/segment")
    End Sub
End Class

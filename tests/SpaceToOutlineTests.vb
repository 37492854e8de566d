Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Room = TORTERIO.CBox.CBoxBimBaseFunctions.TORTERIOBimRoom

Public Class SpaceToOutlineTests
    ''' <summary>Office 5x4 and Kitchen 3x3 at Z 0, Store 2x2 (to be excluded), and an xref moved by (100, 50, 3) holding Bath 2x3.</summary>
    Private Shared Sub BuildHouse(tr As Transaction, db As Database)
        AddSpace(tr, db, 0, 0, 5, 4, "1.01", "Office", "North")
        AddSpace(tr, db, 10, 0, 3, 3, "1.02", "Kitchen", "")
        AddSpace(tr, db, 20, 0, 2, 2, "1.03", "Store", "")
        ' Bath is built in its own in-memory database, saved as bath.dwg and attached, so it
        ' reaches the host only through the xref reference. Its 2x2x... box spans 0..2, 0..3, 0..3
        ' locally, which becomes 100..102, 50..53, 3..6 after the offset.
        Dim xdb As New Database(True, True)
        Using xtr As Transaction = xdb.TransactionManager.StartTransaction
            AddSpace(xtr, xdb, 0, 0, 2, 3, "2.01", "Bath", "")
            xtr.Commit()
        End Using
        AttachOnce(tr, db, xdb, "bath.dwg", New Vector3d(100, 50, 3))
    End Sub

    <Fact>
    Public Sub SpaceToOutline_BehindCheck_MakesOneRegionPerRoomOnDestLayer()
        Dim tDoc As Document = NewDrawing()
        Dim db As Database = tDoc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            BuildHouse(tr, db)
            ' executeFunction's order after the licence check
            Dim tRooms = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(tDoc, tr, "Sto*", True)
            Dim tMs As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
            Dim tLayerId As ObjectId = CBoxToolsCAD.createLayer(tr, db, "A-ROOM")
            ' The outlines are expected to carry xdata under this application name, as the third
            ' test checks, so registration comes before getCreateOutline.
            Room.registerEEDAppName(db, tr)
            Dim tOutlines = tRooms.Values.Select(Function(r) r.getCreateOutline(tr, tMs, tLayerId)).ToList

            Assert.True(tOutlines.All(Function(o) o.isValid))
            Dim tRegions = tMs.Cast(Of ObjectId).Select(Function(i) i.Open(OpenMode.ForRead)).OfType(Of Region).ToList
            Assert.Equal({"A-ROOM", "A-ROOM", "A-ROOM"}, tRegions.Select(Function(r) r.Layer))
            ' The expected areas are Office 5x4=20, Kitchen 3x3=9 and Bath 2x3=6. They are rounded
            ' to 6 places to absorb tessellation noise.
            Assert.Equal({20.0, 9.0, 6.0}, tRegions.Select(Function(r) Math.Round(r.Area, 6)).OrderByDescending(Function(a) a))
            ' Bath is the only region with an area below 7.
            Dim tBath As Region = tRegions.Single(Function(r) r.Area < 7)
            ' The region sits at the solid's lowest Z, so the Bath outline starts exactly at the
            ' xref offset (100, 50, 3).
            Assert.Equal(New Point3d(100, 50, 3), tBath.GeometricExtents.MinPoint)
            ' Each region's EED must resolve back to a distinct room key, giving one region per
            ' room.
            Assert.Equal(tRooms.Keys.OrderBy(Function(k) k), tRegions.Select(Function(r) Room.getRoomObjectByEED(r).Key).OrderBy(Function(k) k))
        End Using
    End Sub

    <Fact>
    Public Sub getBIMObjectsFromDWG_SPACE_KeysRooms_ExcludesByWildcardList_ReadsXrefOnlyWhenAsked()
        Dim tDoc As Document = NewDrawing()
        Using tr As Transaction = tDoc.Database.TransactionManager.StartTransaction
            BuildHouse(tr, tDoc.Database)
            ' Bath is not excluded by its pattern here; it is missing because the xref is not
            ' read. "St?re" removes Store. An empty description still leaves "DESC:" in the key.
            Dim tHostOnly = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(tDoc, tr, "Bath;St?re", False)
            Assert.Equal({"NAME:Office$$$NUMBER:1.01$$$DESC:North", "NAME:Kitchen$$$NUMBER:1.02$$$DESC:"}, tHostOnly.Keys)

            ' Store is expected to be dropped by the lowercase entry after the comma.
            Dim tWithXref = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(tDoc, tr, "x,store", True)
            ' Xref rooms come first, ahead of the host rooms in the order they were created.
            Assert.Equal({"Bath", "Office", "Kitchen"}, tWithXref.Values.Select(Function(r) r.RoomName))
            Dim tBathExt As Extents3d = tWithXref.Values(0).get3DSolid(tr, OpenMode.ForRead).GeometricExtents
            Assert.Equal(New Point3d(100, 50, 3), tBathExt.MinPoint)
            ' The max point is the offset plus the box sizes 2, 3 and the height 3.
            Assert.Equal(New Point3d(102, 53, 6), tBathExt.MaxPoint)
        End Using
    End Sub

    <Fact>
    Public Sub getCreateOutline_RegionAtLowestZ_CarriesRoomEED_SecondCallAppendsNothing()
        Dim db As Database = NewDrawing().Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' The box spans Z -1.5..1.5 and covers 4x2.5 = 10 in plan.
            Dim tSolid As Solid3d = AddSpace(tr, db, 1, 2, 4, 2.5, "0.07", "Hall", "Ground", z:=-1.5)
            Dim tRoom As New Room(tSolid.ObjectId)
            Room.registerEEDAppName(db, tr)
            Dim tMs As BlockTableRecord = ModelSpace(tr, db)
            Dim tLayerId As ObjectId = CBoxToolsCAD.createLayer(tr, db, "OUTL")

            Dim tOutline = tRoom.getCreateOutline(tr, tMs, tLayerId)
            Dim tRegion As Region = tMs.Cast(Of ObjectId).Select(Function(i) i.Open(OpenMode.ForRead)).OfType(Of Region).Single
            ' The region lies in the plane of the solid's lowest Z, not at its top or middle.
            Assert.Equal(-1.5, tRegion.GeometricExtents.MaxPoint.Z)
            Assert.Equal(10.0, tRegion.Area, 9)
            Assert.Equal(tLayerId, tRegion.LayerId)
            ' The xdata order is application name, number, name, description, then the area as
            ' text ("10").
            Assert.Equal({"TORTERIOBimRoom", "0.07", "Hall", "Ground", "10"}, tRegion.GetXDataForApplication("TORTERIOBimRoom").AsArray.Select(Function(v) CStr(v.Value)))
            Assert.Equal(tRoom.Key, Room.getRoomObjectByEED(tRegion).Key)
            Assert.Equal(4, tOutline.Segments.Count)

            ' A repeat call returns the same outline object, even with another layer, and appends
            ' nothing. Model space holds only the solid and the first region.
            Assert.Same(tOutline, tRoom.getCreateOutline(tr, tMs, db.Clayer))
            Assert.Equal(2, tMs.Cast(Of ObjectId).Count)
        End Using
    End Sub

    <Fact>
    Public Sub RoomBranches_RepeatedKeyDropped_ZeroAreaIsNoRoom_BlankLayerInvalid_NoSpacesGivesNothing()
        Dim tDoc As Document = NewDrawing()
        Dim db As Database = tDoc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' A drawing with no spaces yields Nothing rather than an empty dictionary.
            Assert.Null(CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(tDoc, tr, "", False))

            AddSpace(tr, db, 0, 0, 2, 2, "1", "Twin", "")
            AddSpace(tr, db, 5, 0, 2, 2, "1", "Twin", "")
            ' This space has zero width, so it must not become a room.
            AddSpace(tr, db, 9, 0, 0, 2, "2", "Flat", "")
            Dim tRooms As Dictionary(Of String, Room) = Nothing
            Dim tLog As String = CommandLine(Sub() tRooms = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(tDoc, tr, "", False))
            ' Only one Twin survives the repeated key, and Flat is absent.
            Assert.Equal({"NAME:Twin$$$NUMBER:1$$$DESC:"}, tRooms.Keys)
            Assert.Contains("Room exists more than once, key: 'NAME:Twin$$$NUMBER:1$$$DESC:", tLog)

            ' A blank name gives a null ObjectId instead of a layer.
            Assert.False(CBoxToolsCAD.createLayer(tr, db, "  ").IsValid)
            Dim tFirst As ObjectId = CBoxToolsCAD.createLayer(tr, db, "A-ROOM")
            ' Layer lookup ignores case and returns the existing layer.
            Assert.Equal(tFirst, CBoxToolsCAD.createLayer(tr, db, "a-room"))
            ' Neither the blank name nor the case variant added a layer.
            Assert.Equal({"0", "A-ROOM"}, CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable).Cast(Of ObjectId).Select(Function(i) CType(i.Open(OpenMode.ForRead), LayerTableRecord).Name))
        End Using
    End Sub

    <Fact>
    Public Sub Settings_AndNames_InGermanAndEnglish()
        Dim tFunc As New AcScriptObjects_BIM_SpaceToOutline With {.DestLayer = "A-ROOM", .FilterExcludeRoomDateName = "Sto*;Bath"}
        Assert.Equal("A-ROOM", tFunc.DestLayer)
        Assert.Equal("Sto*;Bath", tFunc.FilterExcludeRoomDateName)
        Assert.Equal("BricsCAD BIM or Ultimate", tFunc.missingBaseSoftwareName)
        AssertNames(tFunc, "BIM-Raum Außengrenze zu Polylinie/Region", "BIM-Space Outline to Polyline/Region")
    End Sub
End Class

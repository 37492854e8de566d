' Stand-in for the BricsCAD host's drawing entities (Teigha.DatabaseServices) and colours
' (Teigha.Colors): lines, arcs, polylines, regions, prism-shaped 3D solids, block inserts, texts and
' volume sections, with plain geometry computed for real. Only the members that are called are here.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.Colors
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByAci = 195
    End Enum

    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method : ColorIndex = index
        End Sub
        ''' <summary>Index 256 is ByLayer and 0 ByBlock, whatever the method asked.</summary>
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            If index = 256 Then method = ColorMethod.ByLayer
            If index = 0 Then method = ColorMethod.ByBlock
            Return New Color(method, index)
        End Function
    End Class
End Namespace

Namespace Teigha.DatabaseServices

    Public Structure Extents3d
        Private pIsSet As Boolean
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            pIsSet = True : MinPoint = min : MaxPoint = max
        End Sub
        Public Sub AddPoint(p As Point3d)
            AddExtents(New Extents3d(p, p))
        End Sub
        ''' <summary>Widens these extents to hold Ext; a new, empty Extents3d takes Ext as it is.</summary>
        Public Sub AddExtents(ext As Extents3d)
            If Not ext.pIsSet Then Return
            If Not pIsSet Then
                pIsSet = True : _MinPoint = ext.MinPoint : _MaxPoint = ext.MaxPoint
            Else
                _MinPoint = New Point3d(Math.Min(MinPoint.X, ext.MinPoint.X), Math.Min(MinPoint.Y, ext.MinPoint.Y), Math.Min(MinPoint.Z, ext.MinPoint.Z))
                _MaxPoint = New Point3d(Math.Max(MaxPoint.X, ext.MaxPoint.X), Math.Max(MaxPoint.Y, ext.MaxPoint.Y), Math.Max(MaxPoint.Z, ext.MaxPoint.Z))
            End If
        End Sub
        Friend Shared Function Of_(points As IEnumerable(Of Point3d)) As Extents3d
            Dim tExt As New Extents3d
            For Each tP As Point3d In points
                tExt.AddPoint(tP)
            Next
            Return tExt
        End Function
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property LayerId As ObjectId
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)

        Public Property Layer As String
            Get
                Return If(LayerId.IsValid, CType(LayerId.Obj, LayerTableRecord).Name, "0")
            End Get
            Set(value As String)
                LayerId = If(pDatabase, Database.Working).LayerTable(value)
            End Set
        End Property
        Public Property ColorIndex As Integer
            Get
                Return Color.ColorIndex
            End Get
            Set(value As Integer)
                Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property
        Public MustOverride ReadOnly Property GeometricExtents As Extents3d
        Public MustOverride Sub TransformBy(m As Matrix3d)
        ''' <summary>Adds the pieces of this entity to EntitySet; refused where an entity has none.</summary>
        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New InvalidOperationException("eNotApplicable")
        End Sub
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride ReadOnly Property StartPoint As Point3d
        Public MustOverride ReadOnly Property EndPoint As Point3d
        ''' <summary>The points of the curve in order, arcs as short chords.</summary>
        Friend MustOverride Function Points() As List(Of Point3d)

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                ' For an Arc the extents come from its 17 sample points, so a side of the circle
                ' that lies between two samples is cut short; the host gives the exact bounds of
                ' the arc.
                Return Extents3d.Of_(Points)
            End Get
        End Property
        ''' <summary>The nearest point on the curve; with Extend, its ends run on as straight lines.</summary>
        Public Function GetClosestPointTo(p As Point3d, extend As Boolean) As Point3d
            ' On an Arc this searches the 16 chords that Points gives, so the result can fall
            ' slightly inside the true arc, and with Extend it runs on straight from the chord
            ' ends; the host instead returns a point on the arc itself or, when extended, on its
            ' full circle.
            Dim tPts As List(Of Point3d) = Points()
            If tPts.Count = 1 Then Return tPts(0)
            Dim tBest As Point3d = tPts(0)
            For ii As Integer = 0 To tPts.Count - 2
                Dim tV As Vector3d = tPts(ii).GetVectorTo(tPts(ii + 1))
                Dim tLen2 As Double = tV.DotProduct(tV)
                Dim tT As Double = If(tLen2 = 0, 0, tPts(ii).GetVectorTo(p).DotProduct(tV) / tLen2)
                If Not (extend AndAlso ii = 0) Then tT = Math.Max(tT, 0)
                If Not (extend AndAlso ii = tPts.Count - 2) Then tT = Math.Min(tT, 1)
                Dim tCand As Point3d = tPts(ii) + tV * tT
                If ii = 0 OrElse tCand.DistanceTo(p) < tBest.DistanceTo(p) Then tBest = tCand
            Next
            Return tBest
        End Function
        ''' <summary>A copy projected straight onto the plane.</summary>
        Public Function GetOrthoProjectedCurve(pl As Plane) As Curve
            Dim n As Vector3d = pl.Normal
            Dim d As Double = Point3d.Origin.GetVectorTo(pl.PointOnPlane).DotProduct(n)
            Dim tCopy As Curve = CType(Clone(), Curve)
            tCopy.TransformBy(New Matrix3d(New Double() {
                1 - n.X * n.X, -n.X * n.Y, -n.X * n.Z, d * n.X,
                -n.Y * n.X, 1 - n.Y * n.Y, -n.Y * n.Z, d * n.Y,
                -n.Z * n.X, -n.Z * n.Y, 1 - n.Z * n.Z, d * n.Z,
                0, 0, 0, 1}))
            Return tCopy
        End Function
    End Class

    Public Class Line
        Inherits Curve
        Private pStart, pEnd As Point3d
        Friend Overrides ReadOnly Property DxfName As String = "LINE"
        Public Sub New()
        End Sub
        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            pStart = startPoint : pEnd = endPoint
        End Sub
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return pStart
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return pEnd
            End Get
        End Property
        Friend Overrides Function Points() As List(Of Point3d)
            Return New List(Of Point3d) From {pStart, pEnd}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            pStart = pStart.TransformBy(m) : pEnd = pEnd.TransformBy(m)
        End Sub
    End Class

    ''' <summary>An arc in a plane parallel to XY, counter-clockwise from StartAngle to EndAngle.</summary>
    Public Class Arc
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        Friend Overrides ReadOnly Property DxfName As String = "ARC"
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center : Me.Radius = radius : Me.StartAngle = startAngle : Me.EndAngle = endAngle
        End Sub
        Private Function PointAt(ang As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(ang), Center.Y + Radius * Math.Sin(ang), Center.Z)
        End Function
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return PointAt(StartAngle)
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return PointAt(EndAngle)
            End Get
        End Property
        Friend Overrides Function Points() As List(Of Point3d)
            Dim tSweep As Double = EndAngle - StartAngle
            If tSweep <= 0 Then tSweep += 2 * Math.PI
            Return Enumerable.Range(0, 17).Select(Function(i) PointAt(StartAngle + tSweep * i / 16)).ToList
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            ' Only the centre, a uniform scale and a turn about Z carry over. The arc stays
            ' parallel to XY, and a mirror does not reverse its direction. The host moves the
            ' arc's normal and angles under any transform.
            Dim tX As Vector3d = Vector3d.XAxis.TransformBy(m)
            Dim tTurn As Double = Math.Atan2(tX.Y, tX.X)
            Center = Center.TransformBy(m)
            Radius *= tX.Length
            StartAngle += tTurn : EndAngle += tTurn
        End Sub
    End Class

    ''' <summary>A lightweight polyline in a plane parallel to XY at Elevation.</summary>
    Public Class Polyline
        Inherits Curve
        Private pVerts As New List(Of Point2d)
        Private pBulges As New List(Of Double)
        Public Property Elevation As Double
        Public Property Closed As Boolean
        Friend Overrides ReadOnly Property DxfName As String = "LWPOLYLINE"

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            ' StartWidth and EndWidth are dropped here, while the host polyline keeps a width pair
            ' for each vertex.
            pVerts.Insert(index, pt)
            pBulges.Insert(index, bulge)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return pVerts.Count
            End Get
        End Property
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return pVerts(index)
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(pVerts(index).X, pVerts(index).Y, Elevation)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return pBulges(index)
        End Function
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return GetPoint3dAt(If(Closed, 0, pVerts.Count - 1))
            End Get
        End Property
        Friend Overrides Function Points() As List(Of Point3d)
            ' Bulges are ignored, so bulged segments count as straight chords for extents and
            ' closest points; on the host polyline those segments are arcs.
            Dim tPts As List(Of Point3d) = Enumerable.Range(0, pVerts.Count).Select(Function(i) GetPoint3dAt(i)).ToList
            If Closed Then tPts.Add(tPts(0))
            Return tPts
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim tPts As List(Of Point3d) = Enumerable.Range(0, pVerts.Count).Select(Function(i) GetPoint3dAt(i).TransformBy(m)).ToList
            pVerts = tPts.Select(Function(p) New Point2d(p.X, p.Y)).ToList
            If tPts.Count > 0 Then Elevation = tPts(0).Z
        End Sub
        Protected Overrides Sub CopyLists()
            pVerts = New List(Of Point2d)(pVerts)
            pBulges = New List(Of Double)(pBulges)
        End Sub
    End Class

    ''' <summary>A plane area bounded by one closed loop of straight edges, kept counter-clockwise about +Z.</summary>
    Public Class Region
        Inherits Entity
        Private pLoop As New List(Of Point3d)
        Friend Overrides ReadOnly Property DxfName As String = "REGION"
        Public Sub New()
        End Sub
        Friend Sub New(loopPoints As IEnumerable(Of Point3d))
            pLoop = loopPoints.ToList
            If SignedArea(pLoop) < 0 Then pLoop.Reverse()
        End Sub
        ''' <summary>One region per closed polyline among Curves.</summary>
        Public Shared Function CreateFromCurves(curves As DBObjectCollection) As DBObjectCollection
            Dim tRegions As New DBObjectCollection
            ' Only closed polylines make regions here, and lines, arcs and other curves in the set
            ' are skipped. The host also joins such curves end to end into closed loops.
            For Each tPl As Polyline In curves.OfType(Of Polyline).Where(Function(p) p.Closed)
                tRegions.Add(New Region(tPl.Points.Take(tPl.NumberOfVertices)))
            Next
            Return tRegions
        End Function
        Friend Shared Function SignedArea(pts As List(Of Point3d)) As Double
            Dim tSum As Double = 0
            For ii As Integer = 0 To pts.Count - 1
                Dim a As Point3d = pts(ii), b As Point3d = pts((ii + 1) Mod pts.Count)
                tSum += a.X * b.Y - b.X * a.Y
            Next
            Return tSum / 2
        End Function
        Public ReadOnly Property Area As Double
            Get
                Return Math.Abs(SignedArea(pLoop))
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of_(pLoop)
            End Get
        End Property
        ''' <summary>The edges as Lines, in loop order.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For ii As Integer = 0 To pLoop.Count - 1
                entitySet.Add(New Line(pLoop(ii), pLoop((ii + 1) Mod pLoop.Count)) With {.LayerId = LayerId, .Color = Color})
            Next
        End Sub
        Public Overrides Sub TransformBy(m As Matrix3d)
            pLoop = pLoop.Select(Function(p) p.TransformBy(m)).ToList
            If SignedArea(pLoop) < 0 Then pLoop.Reverse()
        End Sub
        Protected Overrides Sub CopyLists()
            pLoop = New List(Of Point3d)(pLoop)
        End Sub
    End Class

    ''' <summary>A prism: a closed footprint loop swept along a height vector.</summary>
    Public Class Solid3d
        Inherits Entity
        Private pLoop As New List(Of Point3d)
        Private pHeight As Vector3d
        Friend Overrides ReadOnly Property DxfName As String = "3DSOLID"

        ''' <summary>A box centred on the origin.</summary>
        Public Sub CreateBox(xLen As Double, yLen As Double, zLen As Double)
            pLoop = New List(Of Point3d) From {New Point3d(-xLen / 2, -yLen / 2, -zLen / 2), New Point3d(xLen / 2, -yLen / 2, -zLen / 2),
                New Point3d(xLen / 2, yLen / 2, -zLen / 2), New Point3d(-xLen / 2, yLen / 2, -zLen / 2)}
            pHeight = New Vector3d(0, 0, zLen)
        End Sub
        ''' <summary>The footprint's area, as seen from above.</summary>
        Friend ReadOnly Property FootprintArea As Double
            Get
                Return Math.Abs(Region.SignedArea(pLoop))
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of_(pLoop.Concat(pLoop.Select(Function(p) p + pHeight)))
            End Get
        End Property
        ''' <summary>The cut with a horizontal plane inside the solid's height, as a Region.</summary>
        Public Function GetSection(pl As Plane) As Region
            Dim tZ As Double = pl.PointOnPlane.Z
            Dim tZ0 As Double = pLoop(0).Z
            ' Only a cut parallel to XY is accepted. The host also sections a solid with tilted or
            ' vertical planes.
            If Math.Abs(pl.Normal.Z) < 0.999999 OrElse pHeight.Z = 0 OrElse (tZ - tZ0) / pHeight.Z < -0.000001 OrElse (tZ - tZ0) / pHeight.Z > 1.000001 Then
                Throw New InvalidOperationException("eInvalidInput: plane does not cut the solid")
            End If
            Return New Region(pLoop.Select(Function(p) p + pHeight * ((tZ - p.Z) / pHeight.Z)))
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            pLoop = pLoop.Select(Function(p) p.TransformBy(m)).ToList
            pHeight = pHeight.TransformBy(m)
        End Sub
        Protected Overrides Sub CopyLists()
            pLoop = New List(Of Point3d)(pLoop)
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public ReadOnly Property BlockTableRecord As ObjectId
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                ' This covers position and rotation about Z only. The host's block transform also
                ' holds the insert's scale factors and normal, which this stub does not have.
                Return Matrix3d.Displacement(Point3d.Origin.GetVectorTo(Position)) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin)
            End Get
        End Property
        ''' <summary>Transformed copies of the block's entities.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each tEnt As Entity In CType(BlockTableRecord.Obj, BlockTableRecord).pEntities.Where(Function(e) Not e.IsErased)
                Dim tCopy As Entity = CType(tEnt.Clone, Entity)
                tCopy.TransformBy(BlockTransform)
                entitySet.Add(tCopy)
            Next
        End Sub
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim tParts As New DBObjectCollection
                Explode(tParts)
                Dim tExt As New Extents3d(Position, Position)
                For Each tEnt As Entity In tParts
                    tExt.AddExtents(tEnt.GeometricExtents)
                Next
                Return tExt
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim tX As Vector3d = Vector3d.XAxis.TransformBy(m)
            Position = Position.TransformBy(m)
            Rotation += Math.Atan2(tX.Y, tX.X)
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum
    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 1
        Public Property TextString As String = ""
        Public Property HorizontalMode As TextHorizontalMode
        Public Property VerticalMode As TextVerticalMode
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"
        ''' <summary>A box of the text's height and a width of 0.8 height per character, from its anchor.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                ' The host measures the actual glyphs of the text style; here the box is only an
                ' estimate from the character count.
                Dim tAnchor As Point3d = If(HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase, Position, AlignmentPoint)
                Return New Extents3d(tAnchor, tAnchor + New Vector3d(TextString.Length * Height * 0.8, Height, 0))
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            AlignmentPoint = AlignmentPoint.TransformBy(m)
        End Sub
    End Class

    Public Enum SectionState
        Plane = 1
        Boundary = 2
        Volume = 4
    End Enum
    Public Enum SectionHeight
        HeightAboveSectionLine = 1
        HeightBelowSectionLine = 2
    End Enum
    Public Enum SectionType
        LiveSection = 1
        Section2d = 2
        Section3d = 4
    End Enum
    Public Enum SectionGeometry
        IntersectionBoundary = 1
        IntersectionFill = 2
        BackgroundGeometry = 4
        ForegroundGeometry = 8
        CurveTangencyLines = 16
    End Enum

    Public Class SectionSettings
        Inherits DBObject
        Private ReadOnly pVisible As New Dictionary(Of String, Boolean)
        Public Property CurrentSectionType As SectionType
        Friend Overrides ReadOnly Property DxfName As String = "SECTIONOBJECTSETTINGS"
        Public Sub SetVisibility(type As SectionType, geometry As SectionGeometry, visible As Boolean)
            pVisible(type & "/" & geometry) = visible
        End Sub
    End Class

    ''' <summary>A section: a line of vertices; as a volume, the area they enclose between heights below and above the line.</summary>
    Public Class Section
        Inherits Entity
        Private pVerts As List(Of Point3d)
        Private ReadOnly pHeights As New Dictionary(Of SectionHeight, Double)
        Private ReadOnly pSettings As New SectionSettings
        Public Property State As SectionState = SectionState.Plane
        Friend Overrides ReadOnly Property DxfName As String = "SECTIONOBJECT"

        Public Sub New(points As Point3dCollection, verticalDirection As Vector3d)
            ' VerticalDirection is not kept here, while the host section uses it for its vertical
            ' orientation.
            pVerts = points.ToList
        End Sub
        Public Sub SetHeight(kind As SectionHeight, value As Double)
            pHeights(kind) = value
        End Sub
        Public Sub SetVertex(index As Integer, pt As Point3d)
            If index < pVerts.Count Then
                pVerts(index) = pt
            ElseIf index = pVerts.Count Then
                pVerts.Add(pt)
            Else
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End If
        End Sub
        Public ReadOnly Property Settings As ObjectId
            Get
                If pSettings.Database Is Nothing AndAlso pDatabase IsNot Nothing Then pDatabase.AddObject(pSettings)
                Return pSettings.ObjectId
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of_(pVerts)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            pVerts = pVerts.Select(Function(p) p.TransformBy(m)).ToList
        End Sub

        ''' <summary>
        ''' For an entity whose extents reach into the volume: the outline of those extents within the
        ''' volume's heights, projected onto the vertical plane through vertices 0 and 1, as four Lines in
        ''' Background. Every other array, and Background where there is nothing, comes back empty.
        ''' </summary>
        Public Sub GenerateSectionGeometry(ent As Entity, ByRef intBoundary As Array, ByRef intFill As Array, ByRef background As Array, ByRef foreground As Array, ByRef curveTangency As Array)
            ' The section type and geometry visibility set through Settings do not change the
            ' output here, while the host generates the kinds of geometry those settings ask for.
            intBoundary = New Entity() {} : intFill = New Entity() {} : foreground = New Entity() {} : curveTangency = New Entity() {}
            background = New Entity() {}
            Dim tExt As Extents3d = ent.GeometricExtents
            Dim tZLo As Double = pVerts(0).Z - HeightOf(SectionHeight.HeightBelowSectionLine)
            Dim tZHi As Double = pVerts(0).Z + HeightOf(SectionHeight.HeightAboveSectionLine)
            Dim tZ0 As Double = Math.Max(tExt.MinPoint.Z, tZLo), tZ1 As Double = Math.Min(tExt.MaxPoint.Z, tZHi)
            Dim tBox As New List(Of Point3d) From {tExt.MinPoint, New Point3d(tExt.MaxPoint.X, tExt.MinPoint.Y, 0), tExt.MaxPoint, New Point3d(tExt.MinPoint.X, tExt.MaxPoint.Y, 0)}
            If tZ0 > tZ1 OrElse Not ConvexOverlap(pVerts, tBox) Then Return
            Dim tDir As Vector3d = New Vector3d(pVerts(1).X - pVerts(0).X, pVerts(1).Y - pVerts(0).Y, 0).GetNormal
            Dim tU As List(Of Double) = tBox.Select(Function(p) New Vector3d(p.X - pVerts(0).X, p.Y - pVerts(0).Y, 0).DotProduct(tDir)).ToList
            Dim tAt = Function(u As Double, z As Double) New Point3d(pVerts(0).X + tDir.X * u, pVerts(0).Y + tDir.Y * u, z)
            Dim tC As Point3d() = {tAt(tU.Min, tZ0), tAt(tU.Max, tZ0), tAt(tU.Max, tZ1), tAt(tU.Min, tZ1)}
            background = Enumerable.Range(0, 4).Select(Function(i) New Line(tC(i), tC((i + 1) Mod 4))).ToArray
        End Sub
        Private Function HeightOf(kind As SectionHeight) As Double
            Dim tH As Double = 0
            pHeights.TryGetValue(kind, tH)
            Return tH
        End Function
        ''' <summary>Whether two convex outlines overlap in XY (separating axis test).</summary>
        Private Shared Function ConvexOverlap(a As List(Of Point3d), b As List(Of Point3d)) As Boolean
            For Each tPoly As List(Of Point3d) In {a, b}
                For ii As Integer = 0 To tPoly.Count - 1
                    Dim p As Point3d = tPoly(ii), q As Point3d = tPoly((ii + 1) Mod tPoly.Count)
                    Dim nx As Double = q.Y - p.Y, ny As Double = p.X - q.X
                    Dim tA = a.Select(Function(v) v.X * nx + v.Y * ny), tB = b.Select(Function(v) v.X * nx + v.Y * ny)
                    If tA.Max < tB.Min OrElse tB.Max < tA.Min Then Return False
                Next
            Next
            Return True
        End Function
    End Class

End Namespace

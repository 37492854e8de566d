' Stand-in for the BricsCAD host's Teigha.Geometry namespace: points, vectors, matrices and planes,
' computed for real, with only the members that the plug-in and its tests call.
Namespace Teigha.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetDistanceTo(p As Point2d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p.X - X, p.Y - Y)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & ")"
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property
        ''' <summary>Angle to the X axis, from 0 to under 2π; 0 for a zero vector.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim tAng As Double = Math.Atan2(Y, X)
                Return If(tAng < 0, tAng + 2 * Math.PI, tAng)
            End Get
        End Property
        ''' <summary>Unsigned angle between the vectors, from 0 to π.</summary>
        Public Function GetAngleTo(v As Vector2d) As Double
            If Length = 0 OrElse v.Length = 0 Then Return 0.0
            Return Math.Abs(Math.Atan2(X * v.Y - Y * v.X, X * v.X + Y * v.Y))
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m(0, 0) * X + m(0, 1) * Y + m(0, 2) * Z + m(0, 3),
                               m(1, 0) * X + m(1, 1) * Y + m(1, 2) * Z + m(1, 3),
                               m(2, 0) * X + m(2, 1) * Y + m(2, 2) * Z + m(2, 3))
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly ZAxis As New Vector3d(0, 0, 1)
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Return If(Length = 0, Me, Me * (1 / Length))
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim tP As Point3d = New Point3d(X, Y, Z).TransformBy(m)
            Dim tOrig As Point3d = Point3d.Origin.TransformBy(m)
            Return tOrig.GetVectorTo(tP)
        End Function
        ''' <summary>Angle of the vector projected on the plane, from the plane's X axis about its normal, 0 to under 2π.</summary>
        Public Function AngleOnPlane(pl As Plane) As Double
            Dim tN As Vector3d = pl.Normal
            Dim tX As Vector3d = pl.XAxis
            Dim tY As Vector3d = tN.CrossProduct(tX)
            Dim tAng As Double = Math.Atan2(DotProduct(tY), DotProduct(tX))
            Return If(tAng < 0, tAng + 2 * Math.PI, tAng)
        End Function
        Public Shared Operator *(v As Vector3d, f As Double) As Vector3d
            Return New Vector3d(v.X * f, v.Y * f, v.Z * f)
        End Operator
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    ''' <summary>A 4x4 affine transform; New Matrix3d is the zero matrix.</summary>
    Public Structure Matrix3d
        Private pM As Double(,)

        Public Sub New(values As Double())
            pM = New Double(3, 3) {}
            For ii As Integer = 0 To 15
                pM(ii \ 4, ii Mod 4) = values(ii)
            Next
        End Sub
        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                Return If(pM Is Nothing, 0.0, pM(row, col))
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function
        ''' <summary>Rotation by Angle (right hand) about Axis through Center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim n As Vector3d = axis.GetNormal
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim tRot As New Matrix3d(New Double() {
                t * n.X * n.X + c, t * n.X * n.Y - s * n.Z, t * n.X * n.Z + s * n.Y, 0,
                t * n.X * n.Y + s * n.Z, t * n.Y * n.Y + c, t * n.Y * n.Z - s * n.X, 0,
                t * n.X * n.Z - s * n.Y, t * n.Y * n.Z + s * n.X, t * n.Z * n.Z + c, 0,
                0, 0, 0, 1})
            Dim tC As Vector3d = Point3d.Origin.GetVectorTo(center)
            Return Displacement(tC) * tRot * Displacement(tC * -1)
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim tV(15) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        tV(r * 4 + c) += a(r, k) * b(k, c)
                    Next
                Next
            Next
            Return New Matrix3d(tV)
        End Operator
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(Me(0, 3), Me(1, 3), Me(2, 3)),
                    New Vector3d(Me(0, 0), Me(1, 0), Me(2, 0)), New Vector3d(Me(0, 1), Me(1, 1), Me(2, 1)))
            End Get
        End Property
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d
        Public ReadOnly Xaxis As Vector3d
        Public ReadOnly Yaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis
        End Sub
    End Structure

    Public Class Plane
        Public ReadOnly Property PointOnPlane As Point3d
        Public ReadOnly Property Normal As Vector3d
        ''' <summary>The XY plane through the origin.</summary>
        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub
        Public Sub New(origin As Point3d, normal As Vector3d)
            PointOnPlane = origin
            Me.Normal = normal.GetNormal
        End Sub
        ''' <summary>The plane's X direction: world X projected on it, or world Y where the normal is X.</summary>
        Friend ReadOnly Property XAxis As Vector3d
            Get
                Dim tRef As Vector3d = If(Math.Abs(Normal.X) > 0.999999, Vector3d.YAxis, Vector3d.XAxis)
                Return (tRef - Normal * tRef.DotProduct(Normal)).GetNormal
            End Get
        End Property
    End Class

    Public Class Point3dCollection
        Inherits List(Of Point3d)
        Public Sub New()
        End Sub
        Public Sub New(points As Point3d())
            MyBase.New(points)
        End Sub
    End Class

End Namespace

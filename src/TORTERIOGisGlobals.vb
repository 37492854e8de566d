Namespace Global.TORTERIO

    ''' <summary>
    ''' Constants for geometry.
    ''' </summary>
    Public NotInheritable Class TORTERIOGisGlobals
        ''' <summary>A full turn, 2π.</summary>
        Public Const PI2 As Double = 2 * Math.PI
        ''' <summary>A quarter turn, π/2.</summary>
        Public Const PIH As Double = Math.PI / 2
    End Class

End Namespace

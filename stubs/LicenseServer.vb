' Stand-in for the module licence server that CBoxBase.IsActivated asks. The server can't be had
' here, so this stand-in always refuses.
Namespace TORTERIO.TORTERIOLicensing

    Public NotInheritable Class TORTERIOLicenseServer
        ''' <summary>Whether the module is activated for this installation: always refused.</summary>
        Public Shared Function IsModuleActivated(regAppName As String, regAppID As String, assemblyName As String) As Boolean
            Return False
        End Function
    End Class

End Namespace

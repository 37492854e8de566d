Imports Bricscad.ApplicationServices
Imports Teigha.Runtime

''' <summary>
''' The start: the commands that the host calls, one per function. Each creates its function and
''' runs it on the active document.
''' </summary>
Public Class CBoxCommands

    <CommandMethod("AcScriptObjects_BIM_SpaceToOutline")>
    Public Sub AcScriptObjects_BIM_SpaceToOutline()
        runFunction(New AcScriptObjects_BIM_SpaceToOutline)
    End Sub

    <CommandMethod("AcScriptObjects_BIM_OutlineOptimize")>
    Public Sub AcScriptObjects_BIM_OutlineOptimize()
        runFunction(New AcScriptObjects_BIM_OutlineOptimize)
    End Sub

    <CommandMethod("AcScriptObjects_BIM_OutlineSegmentsToSections")>
    Public Sub AcScriptObjects_BIM_OutlineSegmentsToSections()
        runFunction(New AcScriptObjects_BIM_OutlineSegmentsToSections)
    End Sub

    ''' <summary>
    ''' Initialises the function with the plug-in's folder and executes it; its result. Where the host
    ''' lacks the edition the function needs, says so and runs nothing.
    ''' </summary>
    Friend Shared Function runFunction(ByVal CBoxFunction As CBoxBase) As Boolean
        Dim tMissing As String = CBoxFunction.missingBaseSoftwareName
        If tMissing <> "" Then
            If CBoxBase.LanguageCodeShort.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion benötigt " & tMissing & ".")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function needs " & tMissing & ".")
            End If
            Return False
        End If
        Dim tPath As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        Return CBoxFunction.initAssembly(tPath) AndAlso CBoxFunction.executeFunction(Application.DocumentManager.MdiActiveDocument)
    End Function

End Class

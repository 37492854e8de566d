Public Class StartTests
    Private Shared Function RunCommand(name As String) As String
        NewDrawing()
        Dim tCommand = GetType(CBoxCommands).GetMethods.Single(Function(m) m.GetCustomAttributes(GetType(Teigha.Runtime.CommandMethodAttribute), False).
            Cast(Of Teigha.Runtime.CommandMethodAttribute).Any(Function(a) a.GlobalName = name))
        Return CommandLine(Sub() tCommand.Invoke(New CBoxCommands, Nothing))
    End Function

    <Theory>
    <InlineData("AcScriptObjects_BIM_SpaceToOutline")>
    <InlineData("AcScriptObjects_BIM_OutlineOptimize")>
    <InlineData("AcScriptObjects_BIM_OutlineSegmentsToSections")>
    Public Sub Command_WithoutActivation_IsRefused(name As String)
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", RunCommand(name))
        Dim tFunction As CBoxBase = CType(Activator.CreateInstance(GetType(CBoxBase).Assembly.GetType("TORTERIO.CBox." & name)), CBoxBase)
        Assert.False(CommandLineResult(Function() CBoxCommands.runFunction(tFunction)))
    End Sub

    <Fact>
    Public Sub Command_UnderGermanCulture_RefusesInGerman()
        WithCulture("de-DE", Sub() Assert.Contains("Modul nicht aktiviert (CBox_Advanced/TORTERIOCBox).", RunCommand("AcScriptObjects_BIM_OutlineOptimize")))
    End Sub

    Private Shared Function CommandLineResult(work As Func(Of Boolean)) As Boolean
        Dim tResult As Boolean
        CommandLine(Sub() tResult = work())
        Return tResult
    End Function
End Class

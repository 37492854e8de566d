''' <summary>
''' Checks that commands refuse to run on a host lacking the needed product or module, with refusal
''' text that follows the UI culture. RunCommand opens a fresh drawing, finds the single
''' CBoxCommands method whose CommandMethod attribute carries the given global name, invokes it on a
''' new instance and returns the captured command-line text. Each case then also creates the
''' function by type name and expects runFunction to return False.
''' </summary>
Public Class StartTests
    Private Shared Function RunCommand(name As String) As String
        NewDrawing()
        Dim tCommand = GetType(CBoxCommands).GetMethods.Single(Function(m) m.GetCustomAttributes(GetType(Teigha.Runtime.CommandMethodAttribute), False).
            Cast(Of Teigha.Runtime.CommandMethodAttribute).Any(Function(a) a.GlobalName = name))
        Return CommandLine(Sub() tCommand.Invoke(New CBoxCommands, Nothing))
    End Function

    <Theory>
    <InlineData("AcScriptObjects_BIM_SpaceToOutline", "Function needs BricsCAD BIM or Ultimate.")>
    <InlineData("AcScriptObjects_BIM_OutlineOptimize", "Module not activated (CBox_Advanced/TORTERIOCBox).")>
    <InlineData("AcScriptObjects_BIM_OutlineSegmentsToSections", "Function needs BricsCAD BIM or Ultimate.")>
    Public Sub Command_OnRefusingHost_IsRefused(name As String, refusal As String)
        Assert.Equal(refusal, RunCommand(name).Trim)
        ' The class is looked up as "TORTERIO.CBox." plus the command name, so each command name
        ' must equal its class name.
        Dim tFunction As CBoxBase = CType(Activator.CreateInstance(GetType(CBoxBase).Assembly.GetType("TORTERIO.CBox." & name)), CBoxBase)
        Assert.False(CommandLineResult(Function() CBoxCommands.runFunction(tFunction)))
    End Sub

    <Theory>
    <InlineData("AcScriptObjects_BIM_SpaceToOutline", "Funktion benötigt BricsCAD BIM or Ultimate.")>
    <InlineData("AcScriptObjects_BIM_OutlineOptimize", "Modul nicht aktiviert (CBox_Advanced/TORTERIOCBox).")>
    Public Sub Command_UnderGermanCulture_RefusesInGerman(name As String, refusal As String)
        WithCulture("de-DE", Sub() Assert.Equal(refusal, RunCommand(name).Trim))
    End Sub

    Private Shared Function CommandLineResult(work As Func(Of Boolean)) As Boolean
        Dim tResult As Boolean
        ' The result is captured inside the lambda so that the refusal printed by runFunction goes
        ' to the captured console.
        CommandLine(Sub() tResult = work())
        Return tResult
    End Function
End Class

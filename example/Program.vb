''' <summary>
''' Plays the host's part: opens a new drawing as the active document and runs the command named on
''' the command line through the plug-in's start class, as the host does for a typed command.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: mono Example.exe <command name>")
            Return 2
        End If
        ' The host's command line shows any text, umlauts too, whatever the system locale's charset.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Bricscad.ApplicationServices.Application.DocumentManager.Add("")
        Dim tStart As Type = GetType(TORTERIO.CBox.CBoxCommands)
        Dim tCommand = tStart.GetMethods.FirstOrDefault(Function(m) m.GetCustomAttributes(GetType(Teigha.Runtime.CommandMethodAttribute), False).
            Cast(Of Teigha.Runtime.CommandMethodAttribute).Any(Function(a) String.Equals(a.GlobalName, args(0), StringComparison.OrdinalIgnoreCase)))
        If tCommand Is Nothing Then
            Console.Error.WriteLine("Unknown command: " & args(0))
            Return 2
        End If
        tCommand.Invoke(Activator.CreateInstance(tStart), Nothing)
        Console.WriteLine()
        Return 0
    End Function
End Module

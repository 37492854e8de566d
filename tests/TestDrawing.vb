Imports Bricscad.ApplicationServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Plays the host for the tests: a new active drawing, and the command line's text.</summary>
Friend Module TestDrawing
    Friend Function NewDrawing() As Document
        Return Application.DocumentManager.Add("")
    End Function

    ''' <summary>Runs Work with Input as the user's answers and returns what the command line showed.</summary>
    Friend Function CommandLine(work As Action, Optional input As String = "") As String
        Dim tOut As New IO.StringWriter, tOldOut As IO.TextWriter = Console.Out, tOldIn As IO.TextReader = Console.In
        Console.SetOut(tOut) : Console.SetIn(New IO.StringReader(input))
        Try
            work()
        Finally
            Console.SetOut(tOldOut) : Console.SetIn(tOldIn)
        End Try
        Return tOut.ToString
    End Function
End Module

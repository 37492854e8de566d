Imports Teigha.DatabaseServices
Imports Teigha.Geometry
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

''' <summary>Builds the drawings that the tests use.</summary>
Friend Module TestBuilder
    Friend Function ModelSpace(tr As Transaction, db As Database) As BlockTableRecord
        Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)
    End Function

    Friend Function Append(Of T As Entity)(tr As Transaction, db As Database, ent As T) As T
        ModelSpace(tr, db).AppendEntity(ent)
        tr.AddNewlyCreatedDBObject(ent, True)
        Return ent
    End Function

    ''' <summary>A box solid from (x, y, z) with the sizes given.</summary>
    Friend Function AddBox(tr As Transaction, db As Database, x As Double, y As Double, z As Double, dx As Double, dy As Double, dz As Double) As Solid3d
        Dim tSolid As New Solid3d
        tSolid.CreateBox(dx, dy, dz)
        tSolid.TransformBy(Matrix3d.Displacement(New Vector3d(x + dx / 2, y + dy / 2, z + dz / 2)))
        Return Append(tr, db, tSolid)
    End Function

    ''' <summary>A box solid classified as BIM space with its room data.</summary>
    Friend Function AddSpace(tr As Transaction, db As Database, x As Double, y As Double, dx As Double, dy As Double, number As String, name As String, description As String, Optional z As Double = 0) As Solid3d
        Dim tSolid As Solid3d = AddBox(tr, db, x, y, z, dx, dy, 3)
        Bricscad.Bim.BIMClassification.ClassifyAs(tSolid.ObjectId, Bricscad.Bim.BimTypeElement.BimSpace)
        Dim tRoom As New Bricscad.Bim.BIMRoom(tSolid.ObjectId) With {.RoomNumber = number, .RoomName = name, .Description = description}
        Return tSolid
    End Function

    ''' <summary>Attaches the drawing Xdb once, displaced by Offset, to the active drawing.</summary>
    Friend Sub AttachOnce(tr As Transaction, db As Database, xdb As Database, fileName As String, offset As Vector3d)
        xdb.SaveAs(fileName)
        Append(tr, db, New BlockReference(Point3d.Origin + offset, db.AttachXref(fileName, IO.Path.GetFileNameWithoutExtension(fileName))))
    End Sub

    Friend Sub AssertAt(expected As Point3d, actual As Point3d)
        Assert.True(expected.DistanceTo(actual) < 0.000000001, "expected " & expected.ToString & ", got " & actual.ToString)
    End Sub

    ''' <summary>The function's names and descriptions under a German and an English user interface.</summary>
    Friend Sub AssertNames(func As CBoxBase, german As String, english As String)
        For Each tCase As String() In {New String() {"de-DE", german, "BIM-Diverses", "Diese Funktion"}, New String() {"en-US", english, "BIM-Miscellaneous", "This function"}}
            WithCulture(tCase(0), Sub()
                                      Assert.Equal(tCase(1), func.AcScriptItemName)
                                      Assert.Equal(tCase(1), func.AcScriptItemName_DISPLAY)
                                      Assert.Equal(tCase(2) & ": " & vbCrLf & tCase(1), func.AcScriptItemDescription)
                                      Assert.StartsWith(tCase(3), func.AcScriptItemDescriptionsLong)
                                  End Sub)
        Next
    End Sub

    Friend Sub WithCulture(name As String, work As Action)
        Dim tOld As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(name)
        Try
            work()
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = tOld
        End Try
    End Sub
End Module

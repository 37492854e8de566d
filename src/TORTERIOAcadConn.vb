Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' Reading from and writing to the drawing: model space, selections, picked points, texts.
    ''' </summary>
    Public NotInheritable Class TORTERIOAcTools

        Public Shared Function getModelSpace(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Dim tBlTbl As BlockTable = TrAct.GetObject(AcadDB.BlockTableId, OpenMode.ForRead)
            Return TrAct.GetObject(tBlTbl(BlockTableRecord.ModelSpace), Mode)
        End Function

        ''' <summary>
        ''' The model space entities of the drawing on layers matching LayerFilter (wildcards, ','
        ''' separated) for which Accept is True.
        ''' </summary>
        Private Shared Function findEntities(ByVal AcadDB As Database, ByVal LayerFilter As String, ByVal CaseSensitive As Boolean, ByVal Accept As Func(Of Entity, Boolean)) As ObjectId()
            Dim tIDs As New List(Of ObjectId)
            Dim tLayers As Array = LayerFilter.Split(","c)
            Using tTrans As Transaction = AcadDB.TransactionManager.StartTransaction()
                For Each tID As ObjectId In getModelSpace(tTrans, AcadDB, OpenMode.ForRead)
                    Dim tEnt As Entity = tTrans.GetObject(tID, OpenMode.ForRead)
                    If Global.TORTERIO.CBox.CBoxToolsCAD.isStringPartOfList(tEnt.Layer, tLayers, CaseSensitive) AndAlso Accept(tEnt) Then
                        tIDs.Add(tID)
                    End If
                Next
                tTrans.Commit()
            End Using
            Return tIDs.ToArray
        End Function

        ''' <summary>
        ''' The curves and regions of the active drawing on layers matching LayerFilter, of the kinds
        ''' asked for: polylines, lines, arcs, circles, regions.
        ''' </summary>
        Public Shared Function selectMultipleCurves(ByRef AcadDoc As Document, ByVal Prompt As String, ByVal LayerFilter As String, ByVal Polylines As Boolean, ByVal Lines As Boolean, ByVal Arcs As Boolean, ByVal Circles As Boolean, ByVal Regions As Boolean) As ObjectIdCollection
            Dim tDxfNames As New List(Of String)
            If Polylines Then tDxfNames.AddRange({"LWPOLYLINE", "POLYLINE"})
            If Lines Then tDxfNames.Add("LINE")
            If Arcs Then tDxfNames.Add("ARC")
            If Circles Then tDxfNames.Add("CIRCLE")
            If Regions Then tDxfNames.Add("REGION")
            If Not String.IsNullOrEmpty(Prompt) Then
                TORTERIOAcConn.AcSendMessage(Prompt, True)
            End If
            Return New ObjectIdCollection(findEntities(AcadDoc.Database, LayerFilter, False,
                Function(tEnt) tDxfNames.Contains(tEnt.ObjectId.ObjectClass.DxfName)))
        End Function

        ''' <summary>
        ''' The entities of the editor's drawing on layers matching LayerFilter (wildcards, ','
        ''' separated), block inserts only with IncludeInserts, and only of the DXF names in
        ''' DxfNameFilter (',' separated) unless it is empty.
        ''' </summary>
        Public Shared Function getSelectionSet(ByRef AcadEd As Editor, ByVal LayerFilter As String, ByVal IncludeInserts As Boolean, ByVal CaseSensitive As Boolean, ByVal DxfNameFilter As String) As SelectionSet
            Dim tDxfNames As Array = DxfNameFilter.Split(","c)
            Return SelectionSet.FromObjectIds(findEntities(AcadEd.Document.Database, LayerFilter, CaseSensitive,
                Function(tEnt)
                    Dim tDxfName As String = tEnt.ObjectId.ObjectClass.DxfName
                    Return (IncludeInserts OrElse tDxfName <> "INSERT") AndAlso
                        (DxfNameFilter = "" OrElse Global.TORTERIO.CBox.CBoxToolsCAD.isStringPartOfList(tDxfName, tDxfNames, False))
                End Function))
        End Function

        ''' <summary>The entities of the editor's drawing that carry extended data of AppName.</summary>
        Public Shared Function getSelectionObjIDs_ByEEDAppName(ByRef AcadEd As Editor, ByVal AppName As String) As ObjectIdCollection
            Return New ObjectIdCollection(findEntities(AcadEd.Document.Database, "*", False,
                Function(tEnt) tEnt.GetXDataForApplication(AppName) IsNot Nothing))
        End Function

        ''' <summary>Asks the user for a point; False when the user cancels.</summary>
        Public Shared Function getPoint(ByRef AcadEd As Editor, ByVal Prompt As String, ByRef Pnt As Point3d) As Boolean
            Dim tResult As PromptPointResult = AcadEd.GetPoint(New PromptPointOptions(Prompt))
            If tResult.Status = PromptStatus.OK Then
                Pnt = tResult.Value
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Places the text at Pnt: by its Position when it is left and base aligned, else by its
        ''' alignment point.
        ''' </summary>
        Public Shared Sub setPositionPoint(ByRef Txt As DBText, ByVal Pnt As Point3d)
            If Txt.HorizontalMode = TextHorizontalMode.TextLeft AndAlso Txt.VerticalMode = TextVerticalMode.TextBase Then
                Txt.Position = Pnt
            Else
                Txt.AlignmentPoint = Pnt
            End If
        End Sub

        ''' <summary>The point at Distance from Pnt in the direction AngleRad (in the XY plane).</summary>
        Public Shared Function getPolarPoint(ByVal Pnt As Point3d, ByVal Distance As Double, ByVal AngleRad As Double) As Point3d
            Return New Point3d(Pnt.X + Distance * Math.Cos(AngleRad), Pnt.Y + Distance * Math.Sin(AngleRad), Pnt.Z)
        End Function

    End Class

    ''' <summary>
    ''' Connection to the host's command line.
    ''' </summary>
    Public NotInheritable Class TORTERIOAcConn

        ''' <summary>
        ''' Writes Message to the active document's command line, on a new line when NewLine is set.
        ''' A progress line begins with vbCr to be written over by the next one, so no line feed
        ''' follows it even when NewLineAfter is set.
        ''' </summary>
        Public Shared Sub AcSendMessage(ByVal Message As String, ByVal NewLine As Boolean, Optional ByVal Progress As Boolean = False, Optional ByVal NewLineAfter As Boolean = False)
            Dim tDoc As Document = Application.DocumentManager.MdiActiveDocument
            If tDoc IsNot Nothing Then
                tDoc.Editor.WriteMessage(If(NewLine, vbLf, "") & Message & If(NewLineAfter AndAlso Not Progress, vbLf, ""))
            End If
        End Sub

    End Class

End Namespace

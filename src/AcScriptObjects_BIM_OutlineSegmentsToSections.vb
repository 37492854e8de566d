' Builds flat wall views from room outline segments. The user first picks a drop point. Solids are
' then gathered from a layer-filtered selection, and optionally from external references. Curves
' tagged with the room extended-data application name are matched to rooms by key, and each solid
' is sorted into a near band (A) or far band (B) of every segment, by its distance from the
' segment and the side it lies on. For each room, in label order, both bands of each segment go
' through the section builder. The results are rotated, moved and stood upright into a row
' starting at the drop point, grouped with the segment and labelled, and the rows stack upward
' room by room. One document lock and one transaction cover the whole run, and the transaction is
' committed only when every stage succeeded.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools


''' <summary>
''' Script item whose settings are shown in a property grid through the Browsable and Category
''' attributes, and are serialized with the item. executeFunction does all the work and reads only
''' these settings and the user's picks.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_BIM_OutlineSegmentsToSections
    Inherits CBoxBase

    ''' <summary>
    ''' Layer filter for the 3D objects. Several patterns are separated by ';' and become ',' before
    ''' selection. The field starts empty, and executeFunction treats a blank value as "*".
    ''' </summary>
    Private pSourceLayer_Solids As String = ""
    ''' <summary>
    ''' Base name of the result layers. executeFunction also creates the "_TXT" and "_ERR" variants
    ''' of this name. The field starts empty, and only the DestLayer setter checks the characters.
    ''' </summary>
    Private pDestLayer As String = ""
    ''' <summary>
    ''' Band A limit on the room side. A solid at distance d on the inside with d &lt;= this value
    ''' goes into view A. With the default 0.1, a socket 0.05 from the wall lands in A.
    ''' </summary>
    Private pDistTo3DObjectsAI As Double = 0.1
    ''' <summary>
    ''' Band A limit on the outside, used the same way as the inside limit for points whose side
    ''' angle is negative.
    ''' </summary>
    Private pDistTo3DObjectsAO As Double = 0.1
    ''' <summary>
    ''' Band B upper limit on the room side: AI &lt; d &lt;= BI puts a solid into view B. With the
    ''' defaults 0.1 and 0.5, d = 0.3 gives B, and d = 0.7 gives neither view.
    ''' </summary>
    Private pDistTo3DObjectsBI As Double = 0.5
    ''' <summary>
    ''' Band B upper limit on the outside. It is also passed as the outside depth when the B view is
    ''' built.
    ''' </summary>
    Private pDistTo3DObjectsBO As Double = 0.5
    ''' <summary>
    ''' Exclude filter handed unchanged to the room lookup, so rooms whose data name matches are
    ''' never returned.
    ''' </summary>
    Private pFilterExcludeRoomDateName As String = ""
    ''' <summary>
    ''' When True, the room lookup also searches external references.
    ''' </summary>
    Private pSearchXRefsSPACES As Boolean = False
    ''' <summary>
    ''' When True, solids from external references are read on the given layers before the user's
    ''' selection is processed.
    ''' </summary>
    Private pSearchXRefsSOLIDS As Boolean = False
    Private Const useDistA_for_NearestWallOnly As Boolean = False

#Region "Shared Properties"


    ''' <summary>
    ''' Every language switch in this class uses the same test: German text when LanguageCodeShort
    ''' starts with "DE" in any letter case, and English text otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "BIM-Raum Wandansichten"
            Else
                Return "BIM-Space to Section/Views"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Puts the group name and a line break in front of the short title.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "BIM-Raum Wandansichten"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "BIM-Space to Section/Views"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Group name taken from a shared table indexed by the numeric language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BIMDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "BIM-Raum Wandansichten"
            Else
                Return "BIM-Space to Section/Views"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Long help text, built in the selected language by appending sentence parts.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sDescriptions As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sDescriptions = "Diese Funktion geht durch alle OutlineSegmente (generiert von 'BIM-Raum Außengrenze optimieren/segmentieren')"
            sDescriptions = sDescriptions & vbCrLf & "und erzeugt eine Ansicht der Wand, möglichst mit Öffnungen und den 3D-Solid-Elementen,"
            sDescriptions = sDescriptions & "die im Bereich der Wand zu finden sind, z.B. Steckdosen, Lichtschalter, ..."
        Else
            sDescriptions = "This function searches for outline segments created by 'BIM-Space-Outline optimize/segment'"
            sDescriptions = sDescriptions & vbCrLf & "and creates sectionviews from this wall, including openings as well as views of 3D-Solid objects"
            sDescriptions = sDescriptions & vbCrLf & "which are close to this wall, like electrical outlets, light switch, ..."
        End If
        Return sDescriptions
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,priviVio"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2025-01-08"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2025-01-08"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    ''' <summary>
    ''' Returns an empty string when the BIM feature is licensed. Otherwise it names the platform
    ''' editions this item needs.
    ''' </summary>
    <Browsable(True), ComponentModel.ReadOnly(False), XmlIgnore(), Category("Global")> Public Overrides ReadOnly Property missingBaseSoftwareName() As String
        Get
            Dim sPlatform As String = ""
            If Not Bricscad.Licensing.License.IsFeatureAvailable(Bricscad.Licensing.LicensedFeature.BIM) Then
                sPlatform = "BricsCAD BIM or Ultimate"
            End If
            Return sPlatform
        End Get
    End Property

#End Region

#Region "Init"

    ''' <summary>
    ''' Nothing in the Try can throw, so this always returns True and the Path argument is not used.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim bResult As Boolean = False
        Try
            bResult = True
        Catch ex As Exception

        End Try
        Return bResult
    End Function

#End Region

#Region "Properties"


#End Region

#Region "Function Properties"

    ''' <summary>
    ''' Plain pass-through with no checks. The string goes to the room lookup unchanged.
    ''' </summary>
    <Browsable(True)> <DisplayName("Exclude-Filter RoomData Name")> <Description("Exclude-Filter string for RoomData-Name (Wildchar allowed, multiple values separated by ';')." & vbCrLf &
                                                                                    "Ausschluss-Filter für Raumdaten-Name (Wildchar zulässig, Mehrfachangaben durch ';' getrennt).")> <Category("Function-Details")> Public Property FilterExcludeRoomDateName As String
        Get
            Return pFilterExcludeRoomDateName
        End Get
        Set(value As String)
            pFilterExcludeRoomDateName = value
        End Set
    End Property
    <Browsable(True)> <DisplayName("Search XRefs for SPACE")> <Description("Search XRefs for Space/Room." & vbCrLf &
                                                                           "XRefs nach Room/Space durchsuchen.")> <Category("Function-Details")> Public Property SearchXRefsSPACE As Boolean
        Get
            Return pSearchXRefsSPACES
        End Get
        Set(value As Boolean)
            pSearchXRefsSPACES = value
        End Set
    End Property
    <Browsable(True)> <DisplayName("Search XRefs for 3DSolids")> <Description("Search XRefs for 3DSolids (like door, window, ...)." & vbCrLf &
                                                                              "XRefs nach 3D-Solids durchsuchen (wie z.B. Tür, Fenster, ..:).")> <Category("Function-Details")> Public Property SearchXRefsSOLID As Boolean
        Get
            Return pSearchXRefsSOLIDS
        End Get
        Set(value As Boolean)
            pSearchXRefsSOLIDS = value
        End Set
    End Property
    ''' <summary>
    ''' A blank or whitespace value is stored as "*", meaning all layers. Only the initial field
    ''' value can still be empty.
    ''' </summary>
    <Browsable(True)> <DisplayName("Layernames of 3D Objects")> <Description("Layernames of 3D objects to be used for view generation (wildchar allowed, multiple items separated by ';')." & vbCrLf &
                                                                             "Layernamen der Objekt, die in der Ansicht darzustellen sind (WildChar zulässig, Mehrfachangaben durch ';' getrennt)")> <Category("Function-Details")> Public Property SourceLayer_Solids As String
        Get
            Return pSourceLayer_Solids
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                pSourceLayer_Solids = "*"
            Else
                pSourceLayer_Solids = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' After trimming, the value is tested for any disallowed character. If one is found, a message
    ''' box is shown and the previous layer name is kept. Otherwise the untrimmed value is stored.
    ''' </summary>
    <Browsable(True)> <DisplayName("Layername Ergebnis")> <Description("Layername for Result." & vbCrLf &
                                                                        "Layernamen der Ergebnisdarstellung.")> <Category("Function-Details")> Public Property DestLayer As String
        Get
            Return pDestLayer
        End Get
        Set(value As String)
            If Not value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) < 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dest Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Dest Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').", MsgBoxStyle.OkOnly)
                End If
            Else
                pDestLayer = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' All four distance setters share this rule: zero or negative input shows a message and leaves
    ''' the old value in place, so every band limit stays strictly positive.
    ''' </summary>
    <Browsable(True)> <DisplayName("Dist A (inside) to Base-Line")> <Description("Distance A from base-line (inside room) to find 3D objects for section/view." & vbCrLf &
                                                                                 "Distanz A von Segment/Basislinie (innerhalb Raum) zu 3D-Objekten, um diese in die Ansicht/den Schnitt mit aufzunehmen.")> <Category("Function-Details")> Public Property DistTo3DObjectsAI As Double
        Get
            Return pDistTo3DObjectsAI
        End Get
        Set(value As Double)
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Dist A (inside) to Base-Line' muss > 0.0 sein", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Value for 'Dist A (inside) to Base-Line' has to be > 0.0", MsgBoxStyle.OkOnly)
                End If
            Else
                pDistTo3DObjectsAI = value
            End If
        End Set
    End Property
    <Browsable(True)> <DisplayName("Dist A (outside) to Base-Line")> <Description("Distance A from base-line (outside room) to find 3D objects for section/view." & vbCrLf &
                                                                                  "Distanz A von Segment/Basislinie (außerhalb Raum) zu 3D-Objekten, um diese in die Ansicht/den Schnitt mit aufzunehmen.")> <Category("Function-Details")> Public Property DistTo3DObjectsAO As Double
        Get
            Return pDistTo3DObjectsAO
        End Get
        Set(value As Double)
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Dist A (outside) to Base-Line' muss > 0.0 sein", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Value for 'Dist A (outside) to Base-Line' has to be > 0.0", MsgBoxStyle.OkOnly)
                End If
            Else
                pDistTo3DObjectsAO = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' For a B band to exist on the inside, this value must be larger than the inside A limit. If
    ''' BI &lt;= AI, the test AI &lt; d &lt;= BI can never pass, and view B stays empty on that
    ''' side.
    ''' </summary>
    <Browsable(True)> <DisplayName("Dist B (inside) to Base-Line")> <Description("Distance B from base-line (inside room) to find 3D objects for section/view." & vbCrLf &
                                                                             "Distanz B von Segment/Basislinie (innerhalb Raum) zu 3D-Objekten, um diese in die Ansicht/den Schnitt mit aufzunehmen.")> <Category("Function-Details")> Public Property DistTo3DObjectsBI As Double
        Get
            Return pDistTo3DObjectsBI
        End Get
        Set(value As Double)
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Dist B (inside) to Base-Line' muss > 0.0 sein", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Value for 'Dist B (inside) to Base-Line' has to be > 0.0", MsgBoxStyle.OkOnly)
                End If
            Else
                pDistTo3DObjectsBI = value
            End If
        End Set
    End Property
    <Browsable(True)> <DisplayName("Dist B (outside) to Base-Line")> <Description("Distance B from base-line (outside room) to find 3D objects for section/view." & vbCrLf &
                                                                                  "Distanz B von Segment/Basislinie (außerhalb Raum) zu 3D-Objekten, um diese in die Ansicht/den Schnitt mit aufzunehmen.")> <Category("Function-Details")> Public Property DistTo3DObjectsBO As Double
        Get
            Return pDistTo3DObjectsBO
        End Get
        Set(value As Double)
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Dist B (outside) to Base-Line' muss > 0.0 sein", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Value for 'Dist B (outside) to Base-Line' has to be > 0.0", MsgBoxStyle.OkOnly)
                End If
            Else
                pDistTo3DObjectsBO = value
            End If
        End Set
    End Property


#End Region

#Region "Function"

    ''' <summary>
    ''' Returns False only when the module is not activated or an exception is caught. A user cancel
    ''' or an empty selection stops the later stages without committing, yet still returns True.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim bResult As Boolean = True
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) Then

            ' Gates each stage below. Once it turns False, every later block is skipped and the
            ' transaction is disposed without a commit.
            Dim bCommitTransOK As Boolean = True
            Dim DocumentLock As DocumentLock = Nothing
            Dim myTrans As Transaction = Nothing
            ' Declared outside the Try so that the Finally block can dispose the exploded block
            ' solids even after an error.
            Dim oSOLIDS_Blocks As New List(Of CBoxBimBaseFunctions.mySOLID)
            Try
                'lock document/database
                DocumentLock = AcadDoc.LockDocument()
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction
                Dim AcObjIDs_Pline3DSolids As ObjectIdCollection = Nothing
                Dim AcObjIDs_SectionLine As ObjectIdCollection = Nothing
                Dim RoomObjects As Dictionary(Of String, CBoxBimBaseFunctions.TORTERIOBimRoom) = Nothing

                ' Holds every candidate solid: first the external-reference solids, then the
                ' directly selected solids and those taken from blocks.
                Dim oSOLIDS As New List(Of CBoxBimBaseFunctions.mySOLID)

                ' Semicolons become commas because the selection layer filter takes a
                ' comma-separated list of wildcard patterns.
                Dim sSourceLayer_Solids As String = pSourceLayer_Solids
                If String.IsNullOrWhiteSpace(sSourceLayer_Solids) Then
                    sSourceLayer_Solids = "*"
                Else
                    sSourceLayer_Solids = sSourceLayer_Solids.Replace(";", ",")
                End If

                Dim ptDrop As Point3d = Point3d.Origin
                Dim ptOrigin As Point3d
                If bCommitTransOK Then
                    ptDrop = Point3d.Origin
                    ' The point comes back in UCS coordinates, and the next line converts it to
                    ' world coordinates. ptOrigin keeps this first pick as the left margin that
                    ' every row of views returns to.
                    If Not TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getPoint(AcadDoc.Editor, "Startpunkt zeigen: ", ptDrop) Then
                        bCommitTransOK = False
                    End If
                    ptDrop = ptDrop.TransformBy(AcadDoc.Editor.CurrentUserCoordinateSystem)
                    ptOrigin = ptDrop
                End If

                If bCommitTransOK Then

                    ' If the selection is empty or cancelled, a message is recorded and nothing
                    ' further runs.
                    Dim myselection As Bricscad.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, sSourceLayer_Solids, True, False, "")
                    If Not myselection Is Nothing AndAlso myselection.Count > 0 Then
                        AcObjIDs_Pline3DSolids = New ObjectIdCollection(myselection.GetObjectIds)
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine 3D-Objekte gefunden lt. Layerfilter '" & pSourceLayer_Solids & "' gefunden.")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No 3d objects found based on layerfilter '" & pSourceLayer_Solids & "'.")
                        End If
                        bCommitTransOK = False
                    End If
                End If

                ' The layer list is rebuilt from the raw setting and split on commas into the
                ' array the external-reference reader expects.
                If bCommitTransOK AndAlso Me.pSearchXRefsSOLIDS Then
                    'XREF 3D-Solids
                    Dim sLayers As Array
                    Dim sLayerNames As String = pSourceLayer_Solids
                    If String.IsNullOrWhiteSpace(sLayerNames) Then
                        sLayerNames = "*"
                    End If
                    sLayers = sLayerNames.Replace(";", ",").Split(",")

                    Dim oList3dSOLIDS As List(Of CBoxBimBaseFunctions.mySOLID)
                    oList3dSOLIDS = CBoxBimBaseFunctions.getObjectsFromXRef_3DSOLIDS(AcadDoc, myTrans, sLayers)
                    If Not oList3dSOLIDS Is Nothing AndAlso oList3dSOLIDS.Count > 0 Then
                        For Each osolid As CBoxBimBaseFunctions.mySOLID In oList3dSOLIDS
                            oSOLIDS.Add(osolid)
                        Next
                    End If
                    ' oSOLIDS holds only external-reference solids at this point, so the count
                    ' reported is theirs.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "XRef 3D-Solids gefunden: " & oSOLIDS.Count.ToString & "              ", True, True, False)
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "XRef 3D-Solids found: " & oSOLIDS.Count.ToString & "              ", True, True, False)
                    End If
                End If

                If bCommitTransOK Then

                    ' Segment curves are found by the room extended-data application name. Without
                    ' any, there is nothing to draw and the run stops.
                    AcObjIDs_SectionLine = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(AcadDoc.Editor, CBoxBimBaseFunctions.TORTERIOBimRoom.EEDAppName)
                    If Not AcObjIDs_SectionLine Is Nothing AndAlso AcObjIDs_SectionLine.Count > 0 Then
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Basislinien-Elemente gefunden.")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No baseline-objects found'.")
                        End If
                        bCommitTransOK = False
                    End If

                End If

                If bCommitTransOK Then
                    ' Rooms are keyed by string. An empty result stops the run, because segments
                    ' could not be assigned to any room.
                    RoomObjects = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(AcadDoc, myTrans, pFilterExcludeRoomDateName, Me.pSearchXRefsSPACES)
                    If Not RoomObjects Is Nothing AndAlso RoomObjects.Count > 0 Then
                        bCommitTransOK = True
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Räume gefunden: " & RoomObjects.Count.ToString & "              ", True, True, False)
                        Else
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Rooms found: " & RoomObjects.Count.ToString & "              ", True, True, False)
                        End If
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Raum-Elemente gefunden lt. Layerfilter '" & pSourceLayer_Solids & "' gefunden.")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No room-objects found based on layerfilter '" & pSourceLayer_Solids & "'.")
                        End If
                        bCommitTransOK = False
                    End If
                End If

                ' Only INSERT and 3DSOLID entries are used, and all other selected types are
                ' ignored. Inserts of external or overlay references are never exploded here,
                ' whatever the XRef setting is.
                If bCommitTransOK Then
                    Dim objID As ObjectId
                    For Each objID In AcObjIDs_Pline3DSolids
                        If objID.IsValid AndAlso (Not objID.IsErased) Then
                            If objID.ObjectClass.DxfName = "INSERT" Then
                                'BlockReference
                                Dim myBlkRef As BlockReference = myTrans.GetObject(objID, OpenMode.ForRead)
                                Dim myBlockDefinition As BlockTableRecord = myTrans.GetObject(myBlkRef.BlockTableRecord, OpenMode.ForRead)
                                If myBlockDefinition.IsFromExternalReference OrElse myBlockDefinition.IsFromOverlayReference Then
                                    'will be read anyway by XREF-Solids!
                                Else
                                    'explode insert to get entities inside block
                                    Dim objCol As New DBObjectCollection
                                    ' Explode yields new entities that are not in the database.
                                    ' Only direct Solid3d children are kept, and nested block
                                    ' references and all other types are disposed at once. The
                                    ' kept solids are also listed in oSOLIDS_Blocks so they are
                                    ' disposed after the views are built.
                                    myBlkRef.Explode(objCol)
                                    For Each ObjectSUB As Entity In objCol
                                        ' An exact type match: only plain Solid3d children of the
                                        ' block are kept.
                                        If ObjectSUB.GetType.Equals(GetType(Solid3d)) Then
                                            'Solid3d
                                            ObjectSUB.LayerId = myBlkRef.LayerId
                                            If ObjectSUB.ColorIndex = 0 Then ObjectSUB.Color = myBlkRef.Color
                                            Dim my3DSolid As New CBoxBimBaseFunctions.mySOLID(CType(ObjectSUB, Solid3d))
                                            oSOLIDS.Add(my3DSolid)
                                            oSOLIDS_Blocks.Add(my3DSolid)
                                        Else
                                            ObjectSUB.Dispose()
                                        End If
                                    Next
                                End If
                            ElseIf objID.ObjectClass.DxfName = "3DSOLID" Then
                                ' Database-resident solid opened in the transaction. It is not
                                ' added to oSOLIDS_Blocks, so it is never disposed by hand. Solids
                                ' that report themselves as rooms are skipped.
                                Dim mySolid As Solid3d = myTrans.GetObject(objID, OpenMode.ForRead)
                                Dim myTORTERIOSolid As New CBoxBimBaseFunctions.mySOLID(mySolid)
                                If myTORTERIOSolid.isRoom Then
                                Else
                                    oSOLIDS.Add(myTORTERIOSolid)
                                End If
                            End If
                        End If
                    Next

                End If

                'assign Section Lines to Rooms
                If bCommitTransOK Then
                    Dim objID As ObjectId
                    ' Each curve reads its room from its own extended data, and it is attached to
                    ' the first room in RoomObjects with the same Key. Non-curves, and curves
                    ' whose room is not in the dictionary (for example one removed by the exclude
                    ' filter), are dropped without a message.
                    For Each objID In AcObjIDs_SectionLine
                        If objID.IsValid AndAlso (Not objID.IsErased) Then
                            Dim curveSectLine As Curve = TryCast(myTrans.GetObject(objID, OpenMode.ForRead), Curve)
                            If Not curveSectLine Is Nothing Then
                                Dim myRoom As CBoxBimBaseFunctions.TORTERIOBimRoom = CBoxBimBaseFunctions.TORTERIOBimRoom.getRoomObjectByEED(curveSectLine)
                                If Not myRoom Is Nothing Then
                                    For Each room As CBoxBimBaseFunctions.TORTERIOBimRoom In RoomObjects.Values
                                        If room.Key = myRoom.Key Then
                                            room.addSectionLine(curveSectLine)
                                            Exit For
                                        End If
                                    Next
                                Else
                                End If
                            End If
                        End If
                    Next

                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' The count reported is every collected segment id, including those that
                        ' could not be assigned.
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Section Lines gefunden und zugewiesen: " & AcObjIDs_SectionLine.Count.ToString & "              ", True, True, False)
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Section Lines found and assigned: " & AcObjIDs_SectionLine.Count.ToString & "              ", True, True, False)
                    End If
                End If

                If bCommitTransOK Then

                    ' Every solid is tested against every segment of every room, so one solid can
                    ' appear in the views of several segments. Distance and side are both measured
                    ' at the solid's ExtentsCenterZ0 point.
                    For Each oSOLID As CBoxBimBaseFunctions.mySOLID In oSOLIDS

                        Dim distToSec_curr As Double = Double.MaxValue

                        For Each oRoomCurr As CBoxBimBaseFunctions.TORTERIOBimRoom In RoomObjects.Values
                            'now check whether outline of RoomCurr is 'near' by SolidCurr
                            If oRoomCurr.SectionLines Is Nothing Then
                            Else
                                For Each oSecLine As CBoxBimBaseFunctions.myLineSegment In oRoomCurr.SectionLines
                                    distToSec_curr = oSecLine.getDistToPoint(oSOLID.ExtentsCenterZ0)
                                    Dim sideAng As Double = oSecLine.getSideAngOfPoint(oSOLID.ExtentsCenterZ0)
                                    ' A point within 0.00001 of the segment is treated as lying on
                                    ' it and goes to view B only.
                                    If distToSec_curr <= 0.00001 Then
                                        'right on line
                                        oSecLine.addSolidObjsToViewB(oSOLID)
                                    Else
                                        ' A negative side angle is the outside, tested against the
                                        ' AO and BO limits. The other side uses AI and BI. Within
                                        ' one side, A (d <= A limit) and B (A limit < d <= B
                                        ' limit) cannot both match. With defaults on the outside,
                                        ' d = 0.1 gives A and d = 0.4 gives B.
                                        If sideAng < 0 Then '<180° => outside...
                                            If distToSec_curr > DistTo3DObjectsAO AndAlso distToSec_curr <= DistTo3DObjectsBO Then
                                                oSecLine.addSolidObjsToViewB(oSOLID)
                                            End If
                                            If distToSec_curr <= DistTo3DObjectsAO Then
                                                oSecLine.addSolidObjsToViewA(oSOLID)
                                            End If
                                        Else '>180° inside...
                                            If distToSec_curr > DistTo3DObjectsAI AndAlso distToSec_curr <= DistTo3DObjectsBI Then
                                                oSecLine.addSolidObjsToViewB(oSOLID)
                                            End If
                                            If distToSec_curr <= DistTo3DObjectsAI Then
                                                oSecLine.addSolidObjsToViewA(oSOLID)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next

                    Next

                End If

                'create View
                If bCommitTransOK Then
                    ' Model space is opened for writing, and the result layers are created or
                    ' fetched before any view is added.
                    Dim oBlkRecord As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(myTrans, AcadDoc.Database, OpenMode.ForWrite)
                    Dim objID_Layer_Result As ObjectId = CBoxToolsCAD.createLayer(myTrans, AcadDoc.Database, Me.pDestLayer, False)
                    Dim objID_Layer_Result_Txt As ObjectId = CBoxToolsCAD.createLayer(myTrans, AcadDoc.Database, Me.pDestLayer & "_TXT", False)
                    Dim objID_Layer_Result_ERR As ObjectId = CBoxToolsCAD.createLayer(myTrans, AcadDoc.Database, Me.pDestLayer & "_ERR", False)

                    Dim dictGrp As DBDictionary = CType(myTrans.GetObject(AcadDoc.Database.GroupDictionaryId, OpenMode.ForWrite), DBDictionary)

                    ' Rooms are ordered by label, and duplicate labels get a counter suffix to
                    ' stay unique. Three rooms labelled "Bath" become "Bath", "Bath[1]" and
                    ' "Bath[2]".
                    Dim oRoomsSorted As New SortedList(Of String, CBoxBimBaseFunctions.TORTERIOBimRoom)
                    For Each oRoom As CBoxBimBaseFunctions.TORTERIOBimRoom In RoomObjects.Values
                        Dim s As String = oRoom.LabelText
                        Dim iD As Integer = 0
                        Do While oRoomsSorted.ContainsKey(s)
                            iD += 1
                            s = oRoom.LabelText & "[" & iD.ToString & "]"
                        Loop
                        oRoomsSorted.Add(s, oRoom)
                    Next


                    ' Angle of the UCS X-axis in the world XY plane. For a UCS whose X-axis is
                    ' (0,1,0), it is π/2. The rotation about Z through ptOrigin is applied to all
                    ' results at the end.
                    Dim angUCs As Double = Math.Atan2(AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Xaxis.Y, AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Xaxis.X)
                    Dim matWCS2UCS As Matrix3d = Matrix3d.Rotation(angUCs, Vector3d.ZAxis, ptOrigin)
                    ' Collects every entity created for the views and titles, so the final UCS
                    ' rotation reaches all of them.
                    Dim dbCollExplRes As New Teigha.DatabaseServices.DBObjectCollection

                    ' Progress counters. iCtD3 adds up the solids passed to every view that
                    ' produced entities.
                    Dim iCtRm As Integer = 0
                    Dim iCtD3 As Integer = 0
                    For Each oRoomCurr As CBoxBimBaseFunctions.TORTERIOBimRoom In oRoomsSorted.Values
                        iCtRm += 1
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Raum Index: " & iCtRm.ToString & " / 3D-Solids: " & iCtD3.ToString, False, True, False)
                        Else
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Room Index: " & iCtRm.ToString & " / 3D-Solids: " & iCtD3.ToString, False, True, False)
                        End If
                        ' The segment number starts at 1 and advances only for segments that
                        ' produced a view, so the labels "(n)" in a room have no gaps.
                        ' ViewCurrMaxHeight tracks the tallest view in the room for the row step.
                        Dim iCtSecLineInRoom As Integer = 1
                        Dim ViewCurrMaxHeight As Double = 0.0
                        Dim bFoundViewInRoom As Boolean = False
                        If oRoomCurr.SectionLines Is Nothing Then
                        Else
                            Dim oGrpRmCur As Group
                            For Each oSecLine As CBoxBimBaseFunctions.myLineSegment In oRoomCurr.SectionLines
                                ' Setting the name "*" adds an anonymous group. A new group is
                                ' made for each segment, even one that produces no view, in which
                                ' case it holds only the segment curve.
                                oGrpRmCur = New Group
                                dictGrp.SetAt("*", oGrpRmCur)
                                myTrans.AddNewlyCreatedDBObject(oGrpRmCur, True)

                                'add ObjectId of SecLine to Group
                                oGrpRmCur.Append(oSecLine.pCurve.ObjectId)
                                Dim bFoundView As Boolean = False

                                Dim dbCollExplSec As DBObjectCollection

                                Dim matStartSec2UCS As Matrix3d
                                Dim matRoomOrigin As Matrix3d
                                Dim MatStartSec2World As Matrix3d
                                Dim matProjectUpDown As Matrix3d
                                matStartSec2UCS = Matrix3d.Rotation(-TORTERIOGisGlobals.PIH, oSecLine.SegVector, oSecLine.SegStartPoint)
                                ' Rotates about Z at the segment start by 2π minus SegAngle, which
                                ' is a clockwise turn by SegAngle. With SegAngle = π/2, the turn
                                ' is 3π/2, the same as −π/2.
                                MatStartSec2World = Matrix3d.Rotation(TORTERIOGisGlobals.PI2 - oSecLine.SegAngle, Vector3d.ZAxis, oSecLine.SegStartPoint)
                                ' Moves the segment start onto the current drop point, so each
                                ' view begins where the previous one ended.
                                matRoomOrigin = Matrix3d.Displacement(oSecLine.SegStartPoint.GetVectorTo(ptDrop))
                                ' A −π/2 turn about the X-axis through ptDrop maps (x, y, z)
                                ' relative to it onto (x, z, −y). Height above the drop point
                                ' becomes a +Y offset, so the wall elevation lies in the XY plane.
                                matProjectUpDown = Matrix3d.Rotation(-TORTERIOGisGlobals.PIH, Vector3d.XAxis, ptDrop)
                                ' Subtracts the room's Zmin in Y, so the room floor lands at the
                                ' drop point's Y (when ptDrop.Z is 0). With Zmin = 3, a point at z
                                ' = 3 ends up at ptDrop.Y.
                                Dim vecMoveDown As Matrix3d = Matrix3d.Displacement(New Vector3d(0, -oSecLine.Room.Zmin, 0.0))

                                ' Width of the wider of the two band views, used to step ptDrop
                                ' right past this segment.
                                Dim distMaxView As Double = 0.0
                                Dim iSub As Integer = 0
                                ' Runs exactly twice. Pass 0 builds view A from the near solids
                                ' with the A depths, and pass 1 builds view B from the far solids
                                ' with the B depths.
                                Do
                                    Dim InObjsCurr As DBObjectCollection = oSecLine.getSolidsA
                                    Dim iSideDist_Inside As Double = pDistTo3DObjectsAI
                                    Dim iSideDist_Outside As Double = pDistTo3DObjectsAO
                                    If iSub = 1 Then
                                        InObjsCurr = oSecLine.getSolidsB
                                        iSideDist_Inside = pDistTo3DObjectsBI
                                        iSideDist_Outside = pDistTo3DObjectsBO
                                    End If

                                    ' The section builder takes the segment end points, the room's
                                    ' Z range, the outside and inside depths and the band's
                                    ' solids. An empty or missing result means this band has no
                                    ' view.
                                    dbCollExplSec = CBoxBimBaseFunctions.TORTERIOSection.createSectionItems(myTrans, oBlkRecord, oSecLine.SegStartPoint, oSecLine.SegEndPoint, oRoomCurr.Zmin, oRoomCurr.Zmax, iSideDist_Outside, iSideDist_Inside, InObjsCurr, False)
                                    If Not dbCollExplSec Is Nothing AndAlso dbCollExplSec.Count > 0 Then
                                        iCtD3 += InObjsCurr.Count

                                        'now move view to the right, just below the last view/section
                                        Dim extEntities As New Extents3d
                                        ' The transform order matters: align the segment with +X,
                                        ' move to the drop point, stand the view up, then lower it
                                        ' by Zmin. Layer names containing '|' belong to external
                                        ' references, so those entities are moved to the result
                                        ' layer.
                                        For Each oEnt As Entity In dbCollExplSec
                                            bFoundViewInRoom = True
                                            bFoundView = True
                                            oEnt.TransformBy(MatStartSec2World)
                                            oEnt.TransformBy(matRoomOrigin)
                                            oEnt.TransformBy(matProjectUpDown)
                                            oEnt.TransformBy(vecMoveDown)
                                            If oEnt.Layer.Contains("|") Then
                                                oEnt.LayerId = objID_Layer_Result
                                            End If
                                            oBlkRecord.AppendEntity(oEnt)
                                            myTrans.AddNewlyCreatedDBObject(oEnt, True)
                                            ' A new Extents3d holds the origin, so the first
                                            ' entity's extents start the measure.
                                            If oEnt Is dbCollExplSec(0) Then
                                                extEntities = oEnt.GeometricExtents
                                            Else
                                                extEntities.AddExtents(oEnt.GeometricExtents)
                                            End If
                                            oGrpRmCur.Append(oEnt.ObjectId)
                                            dbCollExplRes.Add(oEnt)
                                        Next
                                        ' Always True here once the loop placed at least one
                                        ' entity, so each band that produced geometry gets its own
                                        ' label.
                                        If bFoundViewInRoom Then
                                            'create Text with room name
                                            Dim viewWidthCurr As Double = extEntities.MaxPoint.X - extEntities.MinPoint.X
                                            If viewWidthCurr > distMaxView Then
                                                distMaxView = viewWidthCurr
                                            End If
                                            ' The label uses the room label and the current
                                            ' segment number. Both bands place their label at the
                                            ' same ptDrop, because ptDrop only moves after both
                                            ' passes.
                                            Dim oTxt As New Teigha.DatabaseServices.DBText
                                            oTxt.LayerId = objID_Layer_Result
                                            oTxt.Height = 10
                                            oTxt.TextString = oRoomCurr.LabelText & " (" & iCtSecLineInRoom.ToString & ")"
                                            oTxt.Position = ptDrop
                                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(oTxt, ptDrop)
                                            oBlkRecord.AppendEntity(oTxt)
                                            myTrans.AddNewlyCreatedDBObject(oTxt, True)
                                            oGrpRmCur.Append(oTxt.ObjectId)
                                            dbCollExplRes.Add(oTxt)
                                            ' The height of this band view feeds the room's row
                                            ' height.
                                            Dim viewHeightCurr As Double = extEntities.MaxPoint.Y - extEntities.MinPoint.Y
                                            If viewHeightCurr > ViewCurrMaxHeight Then
                                                ViewCurrMaxHeight = viewHeightCurr
                                            End If
                                        End If
                                    End If
                                    iSub += 1
                                Loop Until iSub > 1
                                ' Only a segment that produced a view gets an index text and
                                ' moves ptDrop on.
                                If bFoundView Then
                                    ' Numbered text at the segment's midpoint in plan, on the
                                    ' "_TXT" layer. The number matches the "(n)" in the view
                                    ' labels, linking plan and view.
                                    Dim oTxtIdx As New Teigha.DatabaseServices.DBText
                                    oTxtIdx.LayerId = objID_Layer_Result_Txt
                                    oTxtIdx.Height = 5
                                    oTxtIdx.TextString = iCtSecLineInRoom.ToString
                                    iCtSecLineInRoom += 1
                                    Dim ptModelTmp As New Point3d((oSecLine.SegStartPoint.X + oSecLine.SegEndPoint.X) / 2, (oSecLine.SegStartPoint.Y + oSecLine.SegEndPoint.Y) / 2, (oSecLine.SegStartPoint.Z + oSecLine.SegEndPoint.Z) / 2)
                                    oTxtIdx.VerticalMode = Teigha.DatabaseServices.TextVerticalMode.TextVerticalMid
                                    oTxtIdx.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextMid
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(oTxtIdx, ptModelTmp)
                                    oBlkRecord.AppendEntity(oTxtIdx)
                                    myTrans.AddNewlyCreatedDBObject(oTxtIdx, True)
                                    oGrpRmCur.Append(oTxtIdx.ObjectId)
                                    ' Steps right by the widest band view plus a 100 gap, and sets
                                    ' Z to 0. With ptDrop.X = 0 and views 400 and 350 wide, the
                                    ' next segment starts at X = 500.
                                    ptDrop = New Point3d(ptDrop.X + distMaxView + 100, ptDrop.Y, 0.0)
                                End If
                            Next
                        End If

                        ' The room title is right-aligned 50 units left of ptOrigin at the row's
                        ' Y, and it is not put in any group. The next row then starts at
                        ' ptOrigin.X, raised by 1.1 times the tallest view: a 250-tall row moves
                        ' up by 275.
                        If bFoundViewInRoom Then
                            Dim oTxt As New Teigha.DatabaseServices.DBText
                            oTxt.LayerId = objID_Layer_Result
                            oTxt.Height = 100
                            oTxt.TextString = oRoomCurr.LabelText
                            oTxt.VerticalMode = Teigha.DatabaseServices.TextVerticalMode.TextBottom
                            oTxt.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextRight
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(oTxt, New Point3d(ptOrigin.X - 50, ptDrop.Y, 0.0))
                            oBlkRecord.AppendEntity(oTxt)
                            myTrans.AddNewlyCreatedDBObject(oTxt, True)
                            dbCollExplRes.Add(oTxt)
                            ptDrop = New Point3d(ptOrigin.X, ptDrop.Y + ViewCurrMaxHeight * 1.1, 0.0)
                        End If

                    Next

                    'transform floor views to fill UCS XY-Plane for better reading
                    If Not dbCollExplRes Is Nothing AndAlso dbCollExplRes.Count > 0 Then
                        Dim oEntResult As Teigha.DatabaseServices.Entity
                        For Each oEntResult In dbCollExplRes
                            oEntResult.TransformBy(matWCS2UCS)
                            If TypeOf oEntResult Is Curve Then
                                Dim c As Curve = DirectCast(oEntResult, Curve)
                                If c.StartPoint.Z <> 0.0 Then
                                    Dim d As Double = c.StartPoint.Z
                                    Dim moveZdown As Matrix3d = Matrix3d.Displacement(New Vector3d(0, 0, -d))
                                    c.TransformBy(moveZdown)
                                End If
                            End If
                        Next
                    End If

                End If

                ' Commits only when every stage succeeded. Otherwise disposing the transaction in
                ' the Finally block discards all created entities, groups and layers.
                If bCommitTransOK Then
                    myTrans.Commit()
                End If

            Catch ex As Exception
                ' Any exception records a message, skips the commit and makes the function return
                ' False. Cleanup still runs in the Finally block.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung aufgetreten.", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during conversion occured.", ex)
                End If
                bResult = False
            Finally
                ' The exploded block solids are owned here, not by the database. They are disposed
                ' only after every view has been created from them, whether or not the transaction
                ' is committed, and after an error as well.
                If Not oSOLIDS_Blocks Is Nothing Then
                    For Each oSolidCurr As CBoxBimBaseFunctions.mySOLID In oSOLIDS_Blocks
                        oSolidCurr.get3DSolid.Dispose()
                    Next
                End If
                ' The transaction is disposed after the block solids, and the document lock is
                ' released last.
                If Not myTrans Is Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
                If Not DocumentLock Is Nothing Then DocumentLock.Dispose() : DocumentLock = Nothing

            End Try

        Else
            ' When the module is not activated, the message names the registration application and
            ' this assembly, and nothing in the drawing is touched.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            bResult = False
        End If
        Return bResult
    End Function

#End Region

#Region "Methods"


#End Region

End Class

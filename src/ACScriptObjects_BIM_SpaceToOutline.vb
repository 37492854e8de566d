Imports Bricscad.ApplicationServices

Imports System.Reflection

''' <summary>
''' Command that creates a polyline or region from the outline of each BIM space, on the destination
''' layer or else the current layer.
''' </summary>
<Serializable()> Public Class AcScriptObjects_BIM_SpaceToOutline
    Inherits CBoxBase

    ''' <summary>
    ''' Blank means the current layer is used.
    ''' </summary>
    Private pDestLayer As String = ""
    ''' <summary>
    ''' Decides only whether the EED app name is registered before outlines are created. The
    ''' property grid shows it read-only, so users cannot toggle it there.
    ''' </summary>
    Private pSaveRoomDataAsEED As Boolean = True
    ''' <summary>
    ''' Wildcards are allowed and entries are separated by ';'. The value is passed on unchanged,
    ''' with no separator conversion here.
    ''' </summary>
    Private pFilterExcludeRoomDateName As String = ""
    ''' <summary>
    ''' Off by default, so XRefs are not searched unless enabled.
    ''' </summary>
    Private pSearchXRefs As Boolean = False

    ''' <summary>
    ''' The German text is chosen whenever the upper-cased short language code starts with "DE", so
    ''' "de" and "DE-AT" both match, and any other code falls back to English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "BIM-Raum Außengrenze zu Polylinie/Region"
            Else
                Return "BIM-Space Outline to Polyline/Region"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name from AcScriptItemGroupName comes first, then a line break, then the same text
    ''' as AcScriptItemName, so the group and the item name sit on separate lines.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "BIM-Raum Außengrenze zu Polylinie/Region"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                        "BIM-Space Outline to Polyline/Region"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group text is looked up with LanguageCodeAsInt, not with the "DE" prefix test the other
    ''' text properties use.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BIMDIV(LanguageCodeAsInt)
        End Get
    End Property
    ''' <summary>
    ''' Returns True unconditionally. The activation check happens at run time inside
    ''' executeFunction instead.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' This repeats the text of AcScriptItemName exactly, so both must be edited together or the
    ''' list and display labels will differ.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "BIM-Raum Außengrenze zu Polylinie/Region"
            Else
                Return "BIM-Space Outline to Polyline/Region"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The text is built by appending lines separated by vbNewLine. The room-data block and the
    ''' straight-segment limit it mentions are not handled in this class, which leaves outline
    ''' building to getCreateOutline.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim FuncDescriptionLong As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            FuncDescriptionLong = "Diese Funktion evaluiert aus dem Objekt 'BIM-Space' die Außenkontur und generiert daraus eine Polylinie bzw. Region."
            FuncDescriptionLong &= vbNewLine & "Wenn der Space über Raumdaten verfügt, werden diese in einen Block innerhalb der Polylinie dargestellt."
            FuncDescriptionLong &= vbNewLine & "Einschränkung aktuell: nur gerade Segmente."
        Else
            FuncDescriptionLong = "This function evaluates objects of type 'BIM-Space' and generates a polyline or region for the base-contour."
            FuncDescriptionLong &= vbNewLine & "If this object has room data then a block will be inserted containing these values."
            FuncDescriptionLong &= vbNewLine & "Current limitation: straight segments only."
        End If

        Return FuncDescriptionLong
    End Function
    ''' <summary>
    ''' Returns a comma-separated list of patterns, one of which ends in a '*' wildcard.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,priviVio"
        End Get
    End Property
    ''' <summary>
    ''' Both date properties return the same fixed year-month-day string. DateFunctionLastUpdate is
    ''' the one to change when behaviour changes.
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2024-12-09"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2024-12-09"
        End Get
    End Property
    ''' <summary>
    ''' This name also appears in the "Module not activated" message, so renaming it changes what
    ''' users read there.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.ReadOnly(False)>
    <System.Xml.Serialization.XmlIgnore>
    <System.ComponentModel.Category("Global")>
    Public Overrides ReadOnly Property missingBaseSoftwareName() As String
        Get
            'If Not Boolean To Check on base framework is true, then return string indicating missing module/product/...
            Dim strBaseModuleCheck As String = ""
            ' The license is checked on every read, so a change in licensing is seen without
            ' reloading.
            If Not Bricscad.Licensing.License.IsFeatureAvailable(Bricscad.Licensing.LicensedFeature.BimModule) Then
                strBaseModuleCheck = "BricsCAD BIM or Ultimate"
            End If
            ' An empty string means nothing is missing. A non-empty string names the product
            ' needed for the BIM feature.
            Return strBaseModuleCheck
        End Get
    End Property

    ''' <summary>
    ''' Returns True for any Path, because the Try block holds only the assignment.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim erg As Boolean = False
        Try
            erg = True
        Catch ex As Exception
        End Try
        Return erg
    End Function
    ''' <summary>
    ''' Returns False only when the module is not activated or an exception occurs. Finding no
    ''' spaces logs a message and returns True, but commits nothing.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' Starts True and is cleared only when the module is not activated or an exception is
        ' caught. Finding no spaces leaves it True.
        Dim functionSucceeded As Boolean = True
        ' IsActivated checks the executing assembly, and the same assembly's name is used in the
        ' not-activated message.
        Dim thisAsmbly As Assembly = Assembly.GetExecutingAssembly
        If IsActivated(thisAsmbly) Then
            Dim SuccessCreate As Boolean = True
            ' The lock is taken before the transaction starts. Because of the nested Using blocks,
            ' the transaction is disposed first and the lock is released afterwards.
            Using acDocLock As DocumentLock = AcadDoc.LockDocument()
                ' A Teigha transaction that is disposed without Commit is aborted. On an
                ' exception, or when no spaces are found, nothing written in this run stays in the
                ' drawing.
                Using acTrans As Teigha.DatabaseServices.Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Try
                        Dim CntOutlinesCreated As Integer = 0
                        'Erstellen der Raumgrenzen
                        Dim collOfTORTERIOBimRoom As Dictionary(Of String, CBoxBimBaseFunctions.TORTERIOBimRoom) = CBoxBimBaseFunctions.getBIMObjectsFromDWG_SPACE(AcadDoc, acTrans,
                            pFilterExcludeRoomDateName, pSearchXRefs)
                        ' The dictionary already has the exclude filter and the XRef flag applied
                        ' by getBIMObjectsFromDWG_SPACE. A result of Nothing is handled the same
                        ' as an empty one.
                        If collOfTORTERIOBimRoom IsNot Nothing AndAlso collOfTORTERIOBimRoom.Count > 0 Then
                            ' Model space is opened for write once. The same record is then handed
                            ' to every getCreateOutline call, so all outlines go there.
                            Dim acMSpaceTblRcd As Teigha.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
                            ' Defaults to the current layer (CLAYER). A blank name, or an invalid
                            ' id from createLayer, keeps that default.
                            Dim DestLayerId As Teigha.DatabaseServices.ObjectId = AcadDoc.Database.Clayer
                            If Not String.IsNullOrWhiteSpace(pDestLayer) Then
                                ' The name is passed untrimmed, because the DestLayer setter trims
                                ' only for its character check and stores the value as entered.
                                Dim acDestLayerId As Teigha.DatabaseServices.ObjectId = CBoxToolsCAD.createLayer(acTrans, AcadDoc.Database, pDestLayer)
                                If acDestLayerId.IsValid Then
                                    DestLayerId = acDestLayerId
                                End If
                            End If
                            ' Registered once per run, before any outline is created, and only
                            ' when the flag is set.
                            If pSaveRoomDataAsEED Then
                                ' Registration runs in the same transaction as the outlines, so it
                                ' is rolled back with them if the run fails.
                                CBoxBimBaseFunctions.TORTERIOBimRoom.registerEEDAppName(AcadDoc.Database, acTrans)
                            End If
                            ' Rooms are processed in the dictionary's enumeration order, all
                            ' inside one transaction, on the single layer resolved above.
                            For Each ActualTORTERIOBimRoom As CBoxBimBaseFunctions.TORTERIOBimRoom In collOfTORTERIOBimRoom.Values
                                ' One outline is requested per room. The count includes only
                                ' outlines that report isValid.
                                Dim NewRoomOutline As CBoxBimBaseFunctions.TORTERIOBimRoomOutline = ActualTORTERIOBimRoom.getCreateOutline(acTrans, acMSpaceTblRcd, DestLayerId)
                                If NewRoomOutline.isValid Then
                                    ' For example, 5 spaces with 4 valid outlines give a count of
                                    ' 4, and that is the number reported below.
                                    CntOutlinesCreated += 1
                                End If
                            Next
                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Space-/Raum-Objekte in DWG vorhanden.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Space-/Room-objects available.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                            End If
                            ' Setting this to False skips the commit, so the disposed transaction
                            ' aborts. The function still returns True in this case.
                            SuccessCreate = False
                        End If
                        If SuccessCreate Then
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                ' The count is reported with ToString, for example "Raumgrenzen
                                ' erzeugt: 4" for four valid outlines.
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Raumgrenzen erzeugt: " & CntOutlinesCreated.ToString, True, , True)
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Room borders generated: " & CntOutlinesCreated.ToString, True, , True)
                            End If
                            ' Commits whenever at least one space was found, even if no outline
                            ' turned out valid.
                            acTrans.Commit()
                        End If
                    Catch ex As Exception
                        ' This catches exceptions from collecting spaces, creating the layer,
                        ' building outlines, or the commit itself. Any changes not yet committed
                        ' are then aborted when the transaction is disposed.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung aufgetreten.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during conversion occured.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                        End If
                        ' Only this path and the not-activated branch make the function return
                        ' False.
                        functionSucceeded = False
                    End Try
                End Using
            End Using
        Else
            ' In this branch no lock or transaction is opened, so the drawing is left untouched.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").",
                                            Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").",
                                            Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            End If
            functionSucceeded = False
        End If

        Return functionSucceeded
    End Function


    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Exclude-Filter RoomData Name")>
    <System.ComponentModel.Description("Exclude-Filter string for RoomData-Name (Wildchar allowed, multiple values separated by ';')." & vbNewLine &
        "Ausschluss-Filter für Raumdaten-Name (Wildchar zulässig, Mehrfachangaben durch ';' getrennt).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property FilterExcludeRoomDateName As String
        Get
            ' Read by executeFunction on each run, so a changed filter applies the next time the
            ' command runs.
            Return pFilterExcludeRoomDateName
        End Get
        Set(value As String)
            ' Stored as given, without validation.
            pFilterExcludeRoomDateName = value
        End Set
    End Property


    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Dest Layername")>
    <System.ComponentModel.Description("Layername for Polyline/Region." & vbNewLine &
        "Layername für Polylinie bzw. Region")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property DestLayer As String
        Get
            ' Returns the name exactly as stored, including any leading or trailing spaces.
            Return pDestLayer
        End Get
        Set(value As String)
            ' On invalid characters a message is shown and the previous name is kept.
            If value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                ' IndexOfAny treats DisallowedCharForNAMES as a set of single characters, so any
                ' one of them anywhere in the trimmed value rejects the whole name. The value must
                ' not be Nothing, because Trim is called on it.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dest Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Dest Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                ' An empty or whitespace-only value is accepted here, and executeFunction then
                ' falls back to the current layer.
                pDestLayer = value
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Search XRefs")>
    <System.ComponentModel.Description("Search XRefs for Space/Room." & vbNewLine &
    "XRefs nach Room/Space durchsuchen.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property SearchXRefs As Boolean
        Get
            ' Passed to getBIMObjectsFromDWG_SPACE on each run, so a change takes effect the next
            ' time executeFunction runs.
            Return pSearchXRefs
        End Get
        Set(value As Boolean)
            ' Accepted without any check, since both True and False are meaningful.
            pSearchXRefs = value
        End Set
    End Property


    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.ReadOnly(True)>
    <System.ComponentModel.DisplayName("Save RoomData As EED")>
    <System.ComponentModel.Description("Save Room Data like Number/Description/... into EED of outline to have them available in future CBox functions." & vbNewLine &
        "Raumdaten in EED der Umgrenzung sichern, um auf diese in nachfolgenden Funktionen zugreifen zu können.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property SaveRoomDataAsEED As Boolean
        Get
            ' Read only once per run, before the outlines are created, to decide whether the EED
            ' app name is registered.
            Return pSaveRoomDataAsEED
        End Get
        Set(value As Boolean)
            ' The ReadOnly attribute limits only the property grid, so code can still change the
            ' flag through this setter.
            pSaveRoomDataAsEED = value
        End Set
    End Property

End Class

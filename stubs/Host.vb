' Stand-in for the BricsCAD host program: its documents and command line (Bricscad.ApplicationServices,
' Bricscad.EditorInput), its BIM classification (Bricscad.Bim), its licence check (Bricscad.Licensing,
' which always refuses) and its command attribute (Teigha.Runtime). Only what is called is here.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        ''' <summary>The active document; the host sets it, and so may whoever plays the host.</summary>
        Public Property MdiActiveDocument As Document
        ''' <summary>Opens a new, empty drawing and makes it the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            MdiActiveDocument = New Document(New Database(True, False))
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor
        Public Sub New(db As Database)
            Database = db
            Editor = New EditorInput.Editor(Me)
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None = 5000
        OK = 5100
        Cancel = -5002
    End Enum

    Public Class PromptPointOptions
        Public ReadOnly Property Message As String
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, value As Point3d)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()
        Private Sub New(ids As ObjectId())
            pIds = ids
        End Sub
        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return CType(pIds.Clone, ObjectId())
        End Function
    End Class

    ''' <summary>The command line: it writes to standard output and reads answers from standard input.</summary>
    Public Class Editor
        Public ReadOnly Property Document As ApplicationServices.Document
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
        Friend Sub New(doc As ApplicationServices.Document)
            Document = doc
        End Sub
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Out.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
            Console.Out.Flush()
        End Sub
        ''' <summary>Reads "x,y[,z]" from standard input; anything else, or no input, cancels.</summary>
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            WriteMessage(vbLf & options.Message)
            Dim tAnswer As String = Console.In.ReadLine
            Dim tNums As Double() = Nothing
            If tAnswer IsNot Nothing Then
                Dim tParts As String() = tAnswer.Split(","c)
                Dim tVal As Double
                If tParts.Length >= 2 AndAlso tParts.Length <= 3 AndAlso tParts.All(Function(s) Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tVal)) Then
                    tNums = tParts.Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray
                End If
            End If
            If tNums Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, Point3d.Origin)
            Return New PromptPointResult(PromptStatus.OK, New Point3d(tNums(0), tNums(1), If(tNums.Length = 3, tNums(2), 0.0)))
        End Function
    End Class

End Namespace

Namespace Bricscad.Bim

    Public Enum BimTypeElement
        BimSpace = 1
    End Enum

    Public NotInheritable Class BIMClassification
        Public Shared Sub ClassifyAs(id As ObjectId, type As BimTypeElement)
            id.Open(OpenMode.ForWrite).pBimType = type
        End Sub
        ''' <summary>The objects of the drawing's model space classified as Type.</summary>
        Public Shared Function GetAllClassifiedAs(type As BimTypeElement, db As Database) As ObjectIdCollection
            Return New ObjectIdCollection(db.ModelSpaceRecord.pEntities.Where(
                Function(e) Not e.IsErased AndAlso Equals(e.pBimType, type)).Select(Function(e) e.ObjectId).ToArray)
        End Function
    End Class

    ''' <summary>The room data of a space; its area is the space solid's footprint, 0 for what is no space.</summary>
    Public Class BIMRoom
        Private ReadOnly pObj As DBObject
        ''' <summary>The room data of the object; a null id stands for no object, so for no space.</summary>
        Public Sub New(id As ObjectId)
            If Not id.IsNull Then pObj = id.Open(OpenMode.ForRead)
        End Sub
        Public Property RoomName As String
            Get
                Return pObj.pRoomData(0)
            End Get
            Set(value As String)
                pObj.pRoomData(0) = value
            End Set
        End Property
        Public Property RoomNumber As String
            Get
                Return pObj.pRoomData(1)
            End Get
            Set(value As String)
                pObj.pRoomData(1) = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return pObj.pRoomData(2)
            End Get
            Set(value As String)
                pObj.pRoomData(2) = value
            End Set
        End Property
        Public ReadOnly Property RoomArea As Double
            Get
                Dim tSolid As Solid3d = TryCast(pObj, Solid3d)
                If tSolid Is Nothing OrElse Not Equals(pObj.pBimType, BimTypeElement.BimSpace) Then Return 0.0
                Return tSolid.FootprintArea
            End Get
        End Property
    End Class

End Namespace

Namespace Bricscad.Licensing

    Public Enum LicensedFeature
        BIM = 1
        BimModule = 2
    End Enum

    ''' <summary>The host's feature licence: this stand-in has none to give, so it always refuses.</summary>
    Public NotInheritable Class License
        Public Shared Function IsFeatureAvailable(feature As LicensedFeature) As Boolean
            Return False
        End Function
    End Class

End Namespace

Namespace Teigha.Runtime

    ''' <summary>Marks a method as a command of the host's command line under GlobalName.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

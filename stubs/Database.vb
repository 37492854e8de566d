' Stand-in for the BricsCAD host's Teigha.DatabaseServices namespace (database, tables, transactions,
' ids, extended data). It keeps a drawing in memory; only the members that the plug-in and its tests
' call are here.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Class RXClass
        Public ReadOnly Property DxfName As String
        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>Refers to its object, of whichever database; Null refers to none.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(If(Obj Is Nothing, "", Obj.DxfName))
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return If(Obj Is Nothing, Nothing, Obj.Database)
            End Get
        End Property
        Public Function Open(mode As OpenMode) As DBObject
            If Obj Is Nothing Then Throw New InvalidOperationException("eNullObjectId")
            Return Obj
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            MyBase.New(ids)
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue), IDisposable
        Private ReadOnly pValues As List(Of TypedValue)
        Public Sub New(ParamArray values As TypedValue())
            pValues = New List(Of TypedValue)(values)
        End Sub
        Public Function AsArray() As TypedValue()
            Return pValues.ToArray
        End Function
        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return pValues.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An object of a drawing, or one not yet added to any.</summary>
    Public MustInherit Class DBObject
        Implements IDisposable
        Friend pDatabase As Database
        Friend pHandle As Long
        Friend pErased As Boolean
        Friend pWriteEnabled As Boolean = True
        ''' <summary>Extended data per application name, each list starting with its 1001 entry.</summary>
        Friend pXData As New Dictionary(Of String, List(Of TypedValue))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>BIM classification and room data (name, number, description) kept by Bricscad.Bim.</summary>
        Friend pBimType As Object
        Friend pRoomData As String() = {"", "", ""}

        Friend MustOverride ReadOnly Property DxfName As String

        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDatabase Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pWriteEnabled
            End Get
        End Property
        Public Sub [Erase]()
            pErased = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>All extended data; setting it replaces the applications it names, which must be registered.</summary>
        Public Property XData As ResultBuffer
            Get
                If pXData.Count = 0 Then Return Nothing
                Return New ResultBuffer(pXData.Values.SelectMany(Function(l) l).ToArray)
            End Get
            Set(value As ResultBuffer)
                If value Is Nothing Then Return
                Dim tDb As Database = If(pDatabase, Database.Working)
                Dim tList As List(Of TypedValue) = Nothing
                For Each tVal As TypedValue In value
                    If tVal.TypeCode = 1001 Then
                        Dim tApp As String = CStr(tVal.Value)
                        If tDb Is Nothing OrElse Not tDb.RegAppTable.Has(tApp) Then
                            Throw New InvalidOperationException("eRegappIdNotFound: " & tApp)
                        End If
                        tList = New List(Of TypedValue)
                        pXData(tApp) = tList
                    ElseIf tList Is Nothing Then
                        Throw New InvalidOperationException("eBadDxfSequence")
                    End If
                    tList.Add(tVal)
                Next
            End Set
        End Property
        Public Function GetXDataForApplication(appName As String) As ResultBuffer
            Dim tList As List(Of TypedValue) = Nothing
            If pXData.TryGetValue(appName, tList) Then Return New ResultBuffer(tList.ToArray)
            Return Nothing
        End Function

        ''' <summary>A copy outside any database.</summary>
        Public Overridable Function Clone() As Object
            Dim tCopy As DBObject = CType(MemberwiseClone(), DBObject)
            tCopy.pDatabase = Nothing
            tCopy.pHandle = 0
            tCopy.pErased = False
            tCopy.pXData = New Dictionary(Of String, List(Of TypedValue))(StringComparer.OrdinalIgnoreCase)
            For Each tKV In pXData
                tCopy.pXData.Add(tKV.Key, New List(Of TypedValue)(tKV.Value))
            Next
            tCopy.CopyLists()
            Return tCopy
        End Function
        ''' <summary>Gives a fresh clone its own copies of the lists it holds.</summary>
        Protected Overridable Sub CopyLists()
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Friend Overrides ReadOnly Property DxfName As String = "LAYER"
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String = "APPID"
    End Class

    ''' <summary>A named table of records; enumerates the ids of those not erased.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly pRecords As New List(Of SymbolTableRecord)

        Private Function Find(name As String) As SymbolTableRecord
            Return pRecords.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim tRec As SymbolTableRecord = Find(name)
                ' A missing name throws a .NET KeyNotFoundException in this stub. The host throws
                ' its own runtime exception with the key-not-found status instead.
                If tRec Is Nothing Then Throw New KeyNotFoundException(name)
                Return tRec.ObjectId
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            ' The stub never checks that the table was opened ForWrite. The host throws
            ' eNotOpenForWrite when a record is added to a table opened ForRead, so createLayer's
            ' reopen ForWrite matters there.
            If Has(record.Name) Then Throw New InvalidOperationException("eDuplicateRecordName: " & record.Name)
            pRecords.Add(record)
            pDatabase.AddObject(record)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pRecords.Where(Function(r) Not r.IsErased).Select(Function(r) r.ObjectId).GetEnumerator
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "BLOCK_TABLE"
    End Class
    Public Class LayerTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "LAYER_TABLE"
    End Class
    Public Class RegAppTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "APPID_TABLE"
    End Class

    ''' <summary>A block definition: model space, or an attached drawing held in memory.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly pEntities As New List(Of Entity)
        Friend pXrefDatabase As Database
        Friend Overrides ReadOnly Property DxfName As String = "BLOCK_RECORD"

        ''' <summary>
        ''' The stub never checks whether the block record was opened ForWrite. The host requires
        ''' that before AppendEntity and throws otherwise.
        ''' </summary>
        Public Function AppendEntity(ent As Entity) As ObjectId
            pEntities.Add(ent)
            pDatabase.AddObject(ent)
            If ent.LayerId.IsNull Then ent.LayerId = pDatabase.Clayer
            Return ent.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntities.Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).GetEnumerator
        End Function
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return pXrefDatabase IsNot Nothing
            End Get
        End Property
        ''' <summary>
        ''' This is fixed at False in this stub, whatever kind of attachment the block came from. In
        ''' the host, it is True for an overlaid reference.
        ''' </summary>
        Public ReadOnly Property IsFromOverlayReference As Boolean = False
        Public Property IsUnloaded As Boolean
        Public Function GetXrefDatabase(includeUnresolved As Boolean) As Database
            ' The stub ignores both includeUnresolved and IsUnloaded and returns the attached
            ' drawing or Nothing. The host can return Nothing for an unresolved reference when
            ' includeUnresolved is False.
            Return pXrefDatabase
        End Function
        ''' <summary>The inserts of this block in its drawing's model space.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            ' Only the model space of the block's drawing is searched, and directOnly and
            ' forceValidity are ignored. The host finds inserts in every layout and block of the
            ' database.
            Dim tMs As BlockTableRecord = pDatabase.ModelSpaceRecord
            Return New ObjectIdCollection(tMs.pEntities.OfType(Of BlockReference).Where(
                Function(b) Not b.IsErased AndAlso b.BlockTableRecord.Obj Is Me).Select(Function(b) b.ObjectId).ToArray)
        End Function
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly pItems As New Dictionary(Of String, DBObject)(StringComparer.OrdinalIgnoreCase)
        Friend Overrides ReadOnly Property DxfName As String = "DICTIONARY"
        ''' <summary>Adds the object under Key; "*" gives it a new anonymous name.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            If key = "*" Then key = "*A" & (pItems.Count + 1).ToString
            pItems(key) = value
            If value.Database Is Nothing Then pDatabase.AddObject(value)
            Return value.ObjectId
        End Function
    End Class

    Public Class Group
        Inherits DBObject
        Private ReadOnly pIds As New List(Of ObjectId)
        Friend Overrides ReadOnly Property DxfName As String = "GROUP"
        Public Sub Append(id As ObjectId)
            pIds.Add(id)
        End Sub
    End Class

    ''' <summary>A drawing in memory: block table with model space, layer "0" as CLAYER, regapp table, groups.</summary>
    Public Class Database
        Implements IDisposable
        Private Shared ReadOnly pSaved As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)
        Private pNextHandle As Long = 1
        Friend ReadOnly BlockTable As New BlockTable
        Friend ReadOnly LayerTable As New LayerTable
        Friend ReadOnly RegAppTable As New RegAppTable
        Private ReadOnly pGroups As New DBDictionary
        Public ReadOnly Property TransactionManager As TransactionManager
        Public Property Filename As String = ""
        Public Property Clayer As ObjectId

        ''' <summary>
        ''' Both arguments are ignored here, so every database gets the default drawing this stub
        ''' builds. In the host, buildDefaultDrawing False gives an empty database.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            For Each tObj As DBObject In New DBObject() {BlockTable, LayerTable, RegAppTable, pGroups}
                AddObject(tObj)
            Next
            BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            Clayer = LayerTable.Add(New LayerTableRecord With {.Name = "0"})
            RegAppTable.Add(New RegAppTableRecord With {.Name = "ACAD"})
        End Sub
        ''' <summary>The active document's database, the one that objects outside any drawing are checked against.</summary>
        Friend Shared ReadOnly Property Working As Database
            Get
                Dim tDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                Return If(tDoc Is Nothing, Nothing, tDoc.Database)
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return RegAppTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property GroupDictionaryId As ObjectId
            Get
                Return pGroups.ObjectId
            End Get
        End Property
        Friend ReadOnly Property ModelSpaceRecord As BlockTableRecord
            Get
                Return CType(BlockTable(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
            End Get
        End Property

        ''' <summary>Makes the object part of this drawing, noted by the open transaction.</summary>
        Friend Sub AddObject(obj As DBObject)
            obj.pDatabase = Me
            obj.pHandle = pNextHandle
            pNextHandle += 1
            If TransactionManager.TopTransaction IsNot Nothing Then TransactionManager.TopTransaction.pAdded.Add(obj)
        End Sub

        ''' <summary>Keeps this drawing in memory under FileName, for AttachXref.</summary>
        Public Sub SaveAs(fileName As String)
            ' Unlike the host, no file is written. The drawing is only kept in memory under this
            ' name.
            Filename = fileName
            pSaved(fileName) = Me
        End Sub
        ''' <summary>
        ''' Attaches a drawing saved in memory as block BlockName; insert it with a BlockReference. As in
        ''' the host, its layers but "0" take the xref-dependent name BlockName|Layer.
        ''' </summary>
        Public Function AttachXref(fileName As String, blockName As String) As ObjectId
            Dim tXDb As Database = Nothing
            If Not pSaved.TryGetValue(fileName, tXDb) Then Throw New IO.FileNotFoundException(fileName)
            ' This renames the layers of the saved drawing itself, so the layers of that drawing
            ' keep the new names after the attach. In the host, the xref file stays unchanged and
            ' the dependent names exist only in the attaching drawing.
            For Each tLayer As SymbolTableRecord In tXDb.LayerTable.pRecords.Where(Function(r) r.Name <> "0")
                tLayer.Name = blockName & "|" & tLayer.Name
            Next
            Return BlockTable.Add(New BlockTableRecord With {.Name = blockName, .pXrefDatabase = tXDb})
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly pDatabase As Database
        Friend ReadOnly pStack As New Stack(Of Transaction)
        Friend Sub New(db As Database)
            pDatabase = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim tTr As New Transaction(Me)
            pStack.Push(tTr)
            Return tTr
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(pStack.Count = 0, Nothing, pStack.Peek)
            End Get
        End Property
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            ' The add argument is ignored here, and the object is not registered with the
            ' transaction at this point. This stub notes an object as added in Database.AddObject
            ' instead.
            If obj.Database Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
        End Sub
    End Class

    ''' <summary>Commit keeps what was added in it; Dispose without Commit erases that again.</summary>
    Public Class Transaction
        Implements IDisposable
        Public ReadOnly Property TransactionManager As TransactionManager
        Friend ReadOnly pAdded As New List(Of DBObject)
        Private pDone As Boolean
        Friend Sub New(tm As TransactionManager)
            TransactionManager = tm
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            If id.IsNull Then Throw New InvalidOperationException("eNullObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            id.Obj.pWriteEnabled = (mode = OpenMode.ForWrite)
            Return id.Obj
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            TransactionManager.AddNewlyCreatedDBObject(obj, add)
        End Sub
        Public Sub Commit()
            pDone = True
            Dispose()
            If TransactionManager.TopTransaction IsNot Nothing Then TransactionManager.TopTransaction.pAdded.AddRange(pAdded)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If TransactionManager.pStack.Contains(Me) Then
                Do While TransactionManager.pStack.Pop IsNot Me
                Loop
            End If
            ' Unlike a host abort, which rolls back every change made in the transaction, only
            ' objects added in this transaction are erased. Changes to objects that existed before
            ' the transaction stay in place.
            If Not pDone Then
                For Each tObj As DBObject In pAdded
                    tObj.Erase()
                Next
                pDone = True
            End If
        End Sub
    End Class

End Namespace

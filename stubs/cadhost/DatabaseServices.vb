' Stand-in for the CAD host: the drawing database, its tables and transactions.
Imports System.Reflection
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
        LayerName = 8
    End Enum

    Public Structure TypedValue
        Friend ReadOnly Property TypeCode As Short
        Friend ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Handle As Long
        Public Shared ReadOnly Null As ObjectId

        Friend Sub New(handle As Long)
            Me.Handle = handle
        End Sub

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle <> b.Handle
        End Operator
    End Structure

    Public Class Database
        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Private nextHandle As Long = 1
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property CurrentSpaceId As ObjectId
        Public ReadOnly Property TransactionManager As TransactionManager

        Public Sub New()
            TransactionManager = New TransactionManager(Me)
            LayerTableId = Add(New LayerTable(), ObjectId.Null)
            BlockTableId = Add(New BlockTable(), ObjectId.Null)
            AddRecord(LayerTableId, New LayerTableRecord With {.Name = "0"})
            CurrentSpaceId = AddRecord(BlockTableId, New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            AddRecord(BlockTableId, New BlockTableRecord With {.Name = "*Paper_Space"})
        End Sub

        ' Gives the object the next handle and puts it in the drawing under its owner.
        Friend Function Add(obj As DBObject, owner As ObjectId) As ObjectId
            obj.Id = New ObjectId(nextHandle)
            nextHandle += 1
            obj.Db = Me
            obj.OwnerId = owner
            Objects(obj.Id.Handle) = obj
            Return obj.Id
        End Function

        Friend Function AddRecord(table As ObjectId, record As SymbolTableRecord) As ObjectId
            Dim id As ObjectId = Add(record, table)
            Item(Of SymbolTable)(table).Records.Add(id)
            Return id
        End Function

        ' Takes an object out of the drawing and out of its owner's list.
        Friend Sub Remove(obj As DBObject)
            Objects.Remove(obj.Id.Handle)
            Dim owner As DBObject = Nothing
            If Objects.TryGetValue(obj.OwnerId.Handle, owner) Then
                If TypeOf owner Is BlockTableRecord Then CType(owner, BlockTableRecord).Ids.Remove(obj.Id)
                If TypeOf owner Is BlockReference Then CType(owner, BlockReference).AttributeCollection.Ids.Remove(obj.Id)
            End If
        End Sub

        Friend Function Item(Of T As DBObject)(id As ObjectId) As T
            Return CType(Objects(id.Handle), T)
        End Function
    End Class

    Public Class TransactionManager
        Friend ReadOnly Db As Database
        Friend ReadOnly Open As New Stack(Of Transaction)

        Friend Sub New(db As Database)
            Me.Db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Open.Push(tr)
            Return tr
        End Function
    End Class

    ' Changes are made in place and undone when the transaction ends without Commit; a nested
    ' transaction that commits hands its undo steps to the one around it.
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly manager As TransactionManager
        Private ReadOnly undo As New List(Of Action)
        Private ReadOnly written As New HashSet(Of DBObject)
        Private ended As Boolean

        Friend Sub New(manager As TransactionManager)
            Me.manager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Dim obj As DBObject = Nothing
            ' An erased object gives eInvalidObjectId here, while the real GetObject reports
            ' eWasErased for it.
            If Not manager.Db.Objects.TryGetValue(id.Handle, obj) OrElse (obj.Erased And Not openErased) Then
                Throw New Teigha.Runtime.Exception("eInvalidObjectId: " & id.Handle.ToString("X"))
            End If
            ' Opening for write never looks at the entity's layer, where the real GetObject throws
            ' eOnLockedLayer for an entity on a locked layer.
            If mode = OpenMode.ForWrite AndAlso written.Add(obj) Then
                Dim saved As DBObject = obj.Snapshot()
                undo.Add(Sub() obj.CopyFields(saved, GetType(Object)))
            End If
            Return obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then undo.Add(Sub() obj.Db.Remove(obj))
        End Sub

        Public Sub Commit()
            [End](True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [End](False)
        End Sub

        Private Sub [End](committed As Boolean)
            If ended Then Return
            ended = True
            manager.Open.Pop()
            If Not committed Then
                For i As Integer = undo.Count - 1 To 0 Step -1
                    undo(i)()
                Next
            ElseIf manager.Open.Count > 0 Then
                manager.Open.Peek().undo.AddRange(undo)
            End If
        End Sub
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend Id As ObjectId
        Friend Db As Database
        Friend OwnerId As ObjectId
        Friend Erased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' The flag is set without the object having been opened for write, unlike the real Erase,
        ''' which throws eNotOpenForWrite; an abort undoes the erase only through a snapshot taken
        ''' when GetObject opened this object ForWrite.
        ''' </summary>
        Public Sub [Erase]()
            Erased = True
        End Sub

        ' A copy that is not in the drawing.
        Public Function Clone() As Object
            Dim copy As DBObject = Snapshot()
            copy.Id = ObjectId.Null
            copy.Db = Nothing
            copy.OwnerId = ObjectId.Null
            copy.Erased = False
            Return copy
        End Function

        ' Copies geometry and properties, not the identity.
        Public Sub CopyFrom(source As DBObject)
            CopyFields(source, GetType(DBObject))
        End Sub

        Friend Function Snapshot() As DBObject
            Return CType(MemberwiseClone(), DBObject)
        End Function

        Friend Sub CopyFields(source As DBObject, upTo As Type)
            Dim t As Type = Me.GetType()
            Do Until t Is upTo
                For Each f As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(source))
                Next
                t = t.BaseType
            Loop
        End Sub

        ' Objects stay with the drawing; disposing the managed wrapper releases nothing here.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend ReadOnly Records As New List(Of ObjectId)

        ' Names compare ignoring case.
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                For Each id As ObjectId In Records
                    If String.Equals(Db.Item(Of SymbolTableRecord)(id).Name, key, StringComparison.OrdinalIgnoreCase) Then Return id
                Next
                Throw New Teigha.Runtime.Exception("eKeyNotFound: " & key)
            End Get
        End Property

        ''' <summary>
        ''' Erased records are enumerated too; the real enumerator leaves them out unless
        ''' IncludingErased is set.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property IsHidden As Boolean
        Public Property IsFrozen As Boolean
        Public Property IsLocked As Boolean
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Friend Origin As Point3d
        Friend ReadOnly Ids As New List(Of ObjectId)

        ''' <summary>
        ''' Neither the record's open mode nor whether the entity is already in a drawing is
        ''' checked, where the real AppendEntity throws eNotOpenForWrite or eAlreadyInDb.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            Db.Add(entity, Id)
            Ids.Add(entity.Id)
            Return entity.Id
        End Function

        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Ids.Any(Function(id) TypeOf Db.Objects(id.Handle) Is AttributeDefinition)
            End Get
        End Property

        ''' <summary>
        ''' As with symbol tables, ids of erased entities come too, which the real enumerator skips.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
    End Class
End Namespace

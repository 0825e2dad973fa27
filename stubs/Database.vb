' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices core: an in-memory drawing database with
' handles, symbol tables, header values and transactions that undo on Dispose without Commit.
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DwgVersion
        AC1015 = 23
        AC1018 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Current = 33
        Newest = 33
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    ''' <summary>Marks a property that the stand-in's drawing file stores. Table names the symbol table
    ''' (a Database property) whose record an ObjectId value names.</summary>
    <AttributeUsage(AttributeTargets.Property)> Friend Class DwgAttribute
        Inherits Attribute
        Public Table As String = ""
    End Class

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a.Value = b.Value
        End Operator
        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a.Value <> b.Value
        End Operator
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(o As DBObject)
            Obj = o
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Db IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.ErasedFlag
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Obj?.Db
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return If(Obj Is Nothing, Nothing, RXClass.GetClass(Obj.GetType()))
            End Get
        End Property
        ''' <summary>Opens the object in the top transaction.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Return Obj.Db.TransactionManager.GetObject(Me, mode, False, False)
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso DirectCast(o, ObjectId).Obj Is Obj
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, Obj.GetHashCode())
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(ids As IEnumerable(Of ObjectId))
            For Each id In ids : Add(id) : Next
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public MustInherit Class DBObject
        Inherits RXObject
        Implements IDisposable
        Friend Db As Database
        Friend HandleValue As Long
        Friend OwnerObj As DBObject
        Friend ErasedFlag As Boolean
        Friend WriteEnabled As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return If(OwnerObj Is Nothing, ObjectId.Null, OwnerObj.ObjectId)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return ErasedFlag
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return WriteEnabled OrElse Db Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsReadEnabled As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsNewObject As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property
        Public Sub UpgradeOpen()
            WriteEnabled = True
        End Sub
        Public Sub DowngradeOpen()
            WriteEnabled = False
        End Sub

        Friend Sub CheckWrite()
            If Db IsNot Nothing AndAlso Not WriteEnabled Then Throw New Exception(ErrorStatus.NotOpenForWrite)
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub
        Public Overridable Sub [Erase](erasing As Boolean)
            CheckWrite()
            If erasing AndAlso ErasedFlag Then Throw New Exception(ErrorStatus.WasErased)
            If erasing Then CheckCanErase()
            ErasedFlag = erasing
        End Sub
        ''' <summary>Throws when AutoCAD would refuse to erase the object.</summary>
        Friend Overridable Sub CheckCanErase()
        End Sub

        ''' <summary>A copy that is not in any database; lists are copied, references shared.</summary>
        Public Overrides Function Clone() As Object
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            StateCopy.Restore(c, StateCopy.Capture(Me))
            c.Db = Nothing : c.HandleValue = 0 : c.OwnerObj = Nothing : c.ErasedFlag = False : c.WriteEnabled = False : c.ExtDict = ObjectId.Null
            Return c
        End Function

        ''' <summary>
        ''' Only marks the object disposed; AutoCAD's Dispose also closes an object opened with Open
        ''' and deletes one that was never added to a database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub
        ''' <summary>
        ''' Does nothing in this stub, whereas AutoCAD closes an object opened with Open; write
        ''' access here lasts until DowngradeOpen or until the last transaction ends.
        ''' </summary>
        Public Sub Close()
        End Sub
        Private Disposed As Boolean
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Disposed
            End Get
        End Property

        ''' <summary>Every object this one owns that lives in the database list (entities, attributes).</summary>
        Friend Overridable Function OwnedObjects() As IEnumerable(Of DBObject)
            Return New DBObject() {}
        End Function

        Public Overrides Function ToString() As String
            Return RXClass.GetClass(Me.GetType).Name & "(" & Handle.ToString() & ")"
        End Function
    End Class

    ''' <summary>Captures and restores the fields of an object, copying lists and arrays, so a
    ''' transaction can be rolled back and a clone gets its own lists.</summary>
    Friend NotInheritable Class StateCopy
        Private Shared ReadOnly Fields As New Dictionary(Of Type, FieldInfo())

        Private Shared Function FieldsOf(t As Type) As FieldInfo()
            SyncLock Fields
                If Not Fields.ContainsKey(t) Then
                    Dim l As New List(Of FieldInfo)
                    Dim b = t
                    While b IsNot Nothing AndAlso b IsNot GetType(Object)
                        l.AddRange(b.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                        b = b.BaseType
                    End While
                    Fields(t) = l.ToArray()
                End If
                Return Fields(t)
            End SyncLock
        End Function

        Private Shared Function Copy(v As Object) As Object
            If v Is Nothing Then Return Nothing
            Dim t = v.GetType()
            If t.IsArray Then Return DirectCast(v, Array).Clone()
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(List(Of )) Then Return Activator.CreateInstance(t, v)
            Return v
        End Function

        Public Shared Function Capture(o As Object) As Object()
            Return FieldsOf(o.GetType()).Select(Function(f) Copy(f.GetValue(o))).ToArray()
        End Function

        Public Shared Sub Restore(o As Object, values As Object())
            Dim f = FieldsOf(o.GetType())
            For i = 0 To f.Length - 1 : f(i).SetValue(o, Copy(values(i))) : Next
        End Sub
    End Class

    Public Class TransactionManager
        Friend ReadOnly Db As Database
        Friend ReadOnly Stack As New List(Of Transaction)
        Friend Sub New(db As Database)
            Me.Db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Stack.Add(t)
            Return t
        End Function
        Public Function StartOpenCloseTransaction() As Transaction
            Dim t = StartTransaction()
            t.OpenClose = True
            Return t
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Stack.Count = 0, Nothing, Stack(Stack.Count - 1))
            End Get
        End Property
        Public ReadOnly Property NumberOfActiveTransactions As Integer
            Get
                Return Stack.Count
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function
        ''' <summary>
        ''' Works even when no transaction is active in this stub, whereas AutoCAD throws
        ''' eNoActiveTransactions; ObjectId.GetObject reaches here the same way.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If id.IsNull Then Throw New Exception(ErrorStatus.NullObjectId)
            Dim o = id.Obj
            If o.ErasedFlag AndAlso Not openErased Then Throw New Exception(ErrorStatus.WasErased)
            If mode = OpenMode.ForWrite Then
                Dim e = TryCast(o, Entity)
                If e IsNot Nothing AndAlso Not forceOpenOnLockedLayer Then
                    Dim l = TryCast(e.LayerId.Obj, LayerTableRecord)
                    If l IsNot Nothing AndAlso l.IsLocked Then Throw New Exception(ErrorStatus.OnLockedLayer)
                End If
                o.WriteEnabled = True
            End If
            Return o
        End Function
        ''' <summary>
        ''' With add True nothing happens in this stub, whereas AutoCAD hands the new object to the
        ''' top transaction; rollback here instead drops every object not in the snapshot taken when
        ''' the transaction started.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If Not add AndAlso obj.Db IsNot Nothing Then obj.ErasedFlag = True
        End Sub
        ''' <summary>
        ''' A no-op here, as the stub draws nothing; AutoCAD queues the pending graphics updates.
        ''' </summary>
        Public Sub QueueForGraphicsFlush()
        End Sub
    End Class

    ''' <summary>A transaction; it keeps a snapshot of the whole database and restores it when it
    ''' is disposed without Commit.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly Tm As TransactionManager
        Private ReadOnly Saved As List(Of Tuple(Of Object, Object()))
        Private Done As Boolean
        Private pDisposed As Boolean
        ''' <summary>Opens objects as ObjectId.Open does: one already open for write cannot be opened again.</summary>
        Friend OpenClose As Boolean

        Friend Sub New(tm As TransactionManager)
            Me.Tm = tm
            Saved = New List(Of Tuple(Of Object, Object())) From {Tuple.Create(Of Object, Object())(tm.Db, StateCopy.Capture(tm.Db))}
            For Each o In tm.Db.Objects
                Saved.Add(Tuple.Create(Of Object, Object())(o, StateCopy.Capture(o)))
            Next
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Tm
            End Get
        End Property
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If OpenClose AndAlso Not id.IsNull AndAlso id.Obj.WriteEnabled Then Throw New Exception(ErrorStatus.WasOpenedForWrite)
            Return Tm.GetObject(id, mode, openErased, forceOpenOnLockedLayer)
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Tm.AddNewlyCreatedDBObject(obj, add)
        End Sub
        Public Sub Commit()
            If Done Then Throw New Exception(ErrorStatus.NotApplicable, "transaction already ended")
            Done = True
            Finish()
        End Sub
        Public Sub Abort()
            If Done Then Return
            Done = True
            Dim keep As New HashSet(Of Object)(Saved.Select(Function(s) s.Item1))
            For Each o In Tm.Db.Objects.Where(Function(x) Not keep.Contains(x)).ToList()
                o.Db = Nothing
            Next
            For Each s In Saved : StateCopy.Restore(s.Item1, s.Item2) : Next
            Finish()
        End Sub
        Private Sub Finish()
            Tm.Stack.Remove(Me)
            If Tm.Stack.Count = 0 Then
                For Each o In Tm.Db.Objects : o.WriteEnabled = False : Next
            End If
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
            pDisposed = True
        End Sub
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pDisposed
            End Get
        End Property
    End Class

    Public Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

End Namespace

' Stand-in for AutoCAD's copying of objects between drawings (Database.WblockCloneObjects).
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DuplicateRecordCloning
        NotApplicable = 0
        Ignore = 1
        Replace = 2
        XrefMangleName = 3
        MangleName = 4
    End Enum

    Public Structure IdPair
        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        ''' <summary>True for an object asked to be copied, False for one copied along with it.</summary>
        Public ReadOnly Property IsPrimary As Boolean
        Public Sub New(key As ObjectId, value As ObjectId, Optional isPrimary As Boolean = False)
            Me.Key = key : Me.Value = value : Me.IsPrimary = isPrimary
        End Sub
    End Structure

    Public Class IdMapping
        Implements IEnumerable(Of IdPair), IDisposable
        Friend ReadOnly Map As New Dictionary(Of ObjectId, ObjectId)
        Friend ReadOnly Primary As New HashSet(Of ObjectId)
        Default Public ReadOnly Property Item(key As ObjectId) As IdPair
            Get
                If Not Map.ContainsKey(key) Then Throw New Exception(ErrorStatus.KeyNotFound)
                Return New IdPair(key, Map(key), Primary.Contains(key))
            End Get
        End Property
        Public Function Contains(key As ObjectId) As Boolean
            Return Map.ContainsKey(key)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of IdPair) Implements IEnumerable(Of IdPair).GetEnumerator
            Return Map.Select(Function(kv) New IdPair(kv.Key, kv.Value, Primary.Contains(kv.Key))).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        ''' <summary>
        ''' Does nothing in this stub, unlike AutoCAD's IdMapping, whose Dispose releases the native
        ''' mapping it wraps.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class Database

        ''' <summary>Copies the objects into the drawing that owns ownerId (a symbol table or a block
        ''' record), with the records they refer to; existing records of the same name are kept
        ''' (Ignore) or overwritten (Replace).</summary>
        Public Sub WblockCloneObjects(ids As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' deferTranslation is ignored here: references are always translated before this call
            ' returns, whereas AutoCAD with True leaves them untranslated for a later step.
            Dim dest = ownerId.Database
            Dim made As New List(Of DBObject)
            For Each id In ids
                CloneInto(dest, id.Obj, ownerId.Obj, mapping, cloning, made)
            Next
            Dim i = 0
            While i < made.Count
                Translate(dest, made(i), mapping, made)
                i += 1
            End While
        End Sub

        Private Shared Function CloneInto(dest As Database, o As DBObject, owner As DBObject, mapping As IdMapping, cloning As DuplicateRecordCloning, made As List(Of DBObject)) As ObjectId
            If mapping.Contains(o.ObjectId) Then Return mapping(o.ObjectId).Value
            Dim rec = TryCast(o, SymbolTableRecord)
            If rec IsNot Nothing Then
                Dim table = DirectCast(owner, SymbolTable)
                If table.Has(rec.Name) Then
                    Dim existing = table(rec.Name).Obj
                    mapping.Map(o.ObjectId) = existing.ObjectId
                    ' Only Replace changes an existing record in this stub; MangleName and
                    ' XrefMangleName act as Ignore, whereas AutoCAD copies the record under a
                    ' changed name.
                    If cloning = DuplicateRecordCloning.Replace Then
                        existing.WriteEnabled = True
                        For Each p In o.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Where(Function(x) x.GetCustomAttribute(Of DwgAttribute)(True) IsNot Nothing AndAlso x.Name <> "Name")
                            p.SetValue(existing, p.GetValue(o))
                        Next
                        If TypeOf existing Is BlockTableRecord Then
                            Dim btr = DirectCast(existing, BlockTableRecord)
                            For Each e In btr.Entities : e.Obj.ErasedFlag = True : Next
                            CloneEntities(dest, DirectCast(o, BlockTableRecord), btr, mapping, made)
                        End If
                        made.Add(existing)
                    End If
                    Return existing.ObjectId
                End If
                Dim n = DirectCast(o.Clone(), SymbolTableRecord)
                dest.AddObject(n, table)
                mapping.Map(o.ObjectId) = n.ObjectId
                made.Add(n)
                If TypeOf n Is BlockTableRecord Then CloneEntities(dest, DirectCast(o, BlockTableRecord), n, mapping, made)
                Return n.ObjectId
            End If
            Dim ent = DirectCast(o.Clone(), Entity)
            Dim btrOwner = DirectCast(owner, BlockTableRecord)
            dest.AddObject(ent, btrOwner)
            btrOwner.Entities.Add(ent.ObjectId)
            mapping.Map(o.ObjectId) = ent.ObjectId
            made.Add(ent)
            Dim br = TryCast(ent, BlockReference)
            If br IsNot Nothing Then
                br.Attributes = New List(Of ObjectId)
                For Each a In DirectCast(o, BlockReference).Attributes.Where(Function(x) Not x.IsErased)
                    Dim ac = DirectCast(a.Obj.Clone(), AttributeReference)
                    dest.AddObject(ac, br)
                    br.Attributes.Add(ac.ObjectId)
                    mapping.Map(a) = ac.ObjectId
                    made.Add(ac)
                Next
            End If
            Return ent.ObjectId
        End Function

        Private Shared Sub CloneEntities(dest As Database, src As BlockTableRecord, target As BlockTableRecord, mapping As IdMapping, made As List(Of DBObject))
            For Each e In src
                CloneInto(dest, e.Obj, target, mapping, DuplicateRecordCloning.Ignore, made)
            Next
        End Sub

        ''' <summary>Points the references of a copied object at the destination drawing: copied objects
        ''' by the mapping, records by name (copied along when missing).</summary>
        Private Shared Sub Translate(dest As Database, o As DBObject, mapping As IdMapping, made As List(Of DBObject))
            For Each p In o.GetType().GetProperties().Where(Function(x) x.PropertyType Is GetType(ObjectId) AndAlso x.CanWrite AndAlso x.GetCustomAttribute(Of DwgAttribute)(True) IsNot Nothing)
                Dim v As ObjectId = p.GetValue(o)
                If v.IsNull OrElse v.Database Is dest Then Continue For
                Dim w As ObjectId
                If mapping.Contains(v) Then
                    w = mapping(v).Value
                ElseIf TypeOf v.Obj Is SymbolTableRecord Then
                    w = CloneInto(dest, v.Obj, dest.TableOf(p.GetCustomAttribute(Of DwgAttribute)(True).Table), mapping, DuplicateRecordCloning.Ignore, made)
                Else
                    w = ObjectId.Null
                End If
                Dim wasWrite = o.WriteEnabled
                o.WriteEnabled = True
                p.SetValue(o, w)
                o.WriteEnabled = wasWrite
            Next
        End Sub
    End Class

End Namespace

' Stand-in for AutoCAD's dictionaries (Autodesk.AutoCAD.DatabaseServices): DBDictionary with named
' entries, extension dictionaries of objects, the group dictionary with its groups, and deep cloning
' of objects with what they own (Database.DeepCloneObjects).
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key : Me.Value = value
        End Sub
    End Structure

    ''' <summary>Named entries in the order added; names ignore case.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Friend Entries As New List(Of DBDictionaryEntry)

        Private Function Find(key As String) As Integer
            Return Entries.FindIndex(Function(e) e.Key.Equals(key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property
        Public Function Contains(key As String) As Boolean
            Return Find(key) >= 0
        End Function
        Public Function GetAt(key As String) As ObjectId
            If Find(key) < 0 Then Throw New Exception(ErrorStatus.KeyNotFound, key)
            Return Entries(Find(key)).Value
        End Function
        ''' <summary>Adds the object under key (replacing an entry of that name) and makes it resident.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            CheckWrite()
            If value.Db Is Nothing Then Db.AddObject(value, Me)
            ' An entry already under the key is only dropped from the list, and the object it
            ' named is left as it is, unlike AutoCAD, whose SetAt erases the object it replaces.
            If Find(key) >= 0 Then Entries.RemoveAt(Find(key))
            Entries.Add(New DBDictionaryEntry(key, value.ObjectId))
            Return value.ObjectId
        End Function
        Public Function NameAt(id As ObjectId) As String
            Dim i = Entries.FindIndex(Function(e) e.Value = id)
            If i < 0 Then Throw New Exception(ErrorStatus.KeyNotFound)
            Return Entries(i).Key
        End Function
        Public Sub SetName(oldName As String, newName As String)
            CheckWrite()
            Dim i = Find(oldName)
            If i < 0 Then Throw New Exception(ErrorStatus.KeyNotFound, oldName)
            If Not oldName.Equals(newName, StringComparison.OrdinalIgnoreCase) AndAlso Find(newName) >= 0 Then Throw New Exception(ErrorStatus.DuplicateRecordName, newName)
            Entries(i) = New DBDictionaryEntry(newName, Entries(i).Value)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return Entries.Where(Function(e) Not e.Value.IsErased).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return Entries.Select(Function(e) e.Value.Obj)
        End Function
    End Class

    ''' <summary>A named group of entities (an entry of the group dictionary).</summary>
    Public Class Group
        Inherits DBObject
        Friend Ids As New List(Of ObjectId)
        Public Function GetAllEntityIds() As ObjectId()
            Return Ids.Where(Function(i) Not i.IsErased).ToArray()
        End Function
        Public Sub Append(id As ObjectId)
            CheckWrite()
            If Not Ids.Contains(id) Then Ids.Add(id)
        End Sub
        ''' <summary>The group's name: its key in the group dictionary.</summary>
        Public ReadOnly Property Name As String
            Get
                ' Name can only be read here, as the group's key in its owning dictionary;
                ' AutoCAD's Group.Name can also be set.
                Return DirectCast(OwnerObj, DBDictionary).NameAt(ObjectId)
            End Get
        End Property
        ''' <summary>The entities in the drawing file: their handles, "#100;#101".</summary>
        <Dwg> Friend Property Entities As String
            Get
                Return String.Join(";", GetAllEntityIds().Select(Function(i) "#" & i.Handle.ToString()))
            End Get
            Set(value As String)
                Ids = value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Db.GetObjectId(False, New Handle(Convert.ToInt64(h.TrimStart("#"c), 16)), 0)).ToList()
            End Set
        End Property
    End Class

    Partial Public MustInherit Class DBObject
        Friend ExtDict As ObjectId
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return ExtDict
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            CheckWrite()
            If ExtDict.IsNull Then ExtDict = Db.AddObject(New DBDictionary, Me)
        End Sub
    End Class

    Partial Public Class Database
        Private pGroupDictionary As ObjectId
        ''' <summary>The group dictionary, made when first asked for.</summary>
        Public ReadOnly Property GroupDictionaryId As ObjectId
            Get
                If pGroupDictionary.IsNull Then pGroupDictionary = AddObject(New DBDictionary, Nothing)
                Return pGroupDictionary
            End Get
        End Property

        ''' <summary>Copies the objects, with the objects they own (dictionary entries, extension
        ''' dictionaries), into the owner ownerId of this drawing: a dictionary (under the name the
        ''' original has in its own dictionary) or a block record.</summary>
        Public Sub DeepCloneObjects(ids As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, deferTranslation As Boolean)
            ' deferTranslation is ignored, and references held inside the clones are never
            ' translated through mapping, which only collects old-to-new ids and the primary ids;
            ' AutoCAD, when deferTranslation is False, translates those references to the new ids
            ' within the call.
            For Each id In ids
                DeepClone(id.Obj, ownerId.Obj, mapping, True)
            Next
        End Sub
        Private Function DeepClone(o As DBObject, owner As DBObject, mapping As IdMapping, primary As Boolean) As DBObject
            Dim c = DirectCast(o.Clone(), DBObject)
            AddObject(c, owner)
            mapping.Map(o.ObjectId) = c.ObjectId
            If primary Then mapping.Primary.Add(o.ObjectId)
            If TypeOf owner Is BlockTableRecord Then DirectCast(owner, BlockTableRecord).Entities.Add(c.ObjectId)
            Dim d = TryCast(owner, DBDictionary)
            If d IsNot Nothing Then
                Dim od = TryCast(o.OwnerObj, DBDictionary)
                Dim key = If(od Is Nothing, "*A" & c.Handle.ToString(), od.NameAt(o.ObjectId))
                d.Entries.Add(New DBDictionaryEntry(If(d.Contains(key), "*A" & c.Handle.ToString(), key), c.ObjectId))
            End If
            Dim cd = TryCast(c, DBDictionary)
            If cd IsNot Nothing Then
                cd.Entries = New List(Of DBDictionaryEntry)
                For Each e In DirectCast(o, DBDictionary)
                    DeepClone(e.Value.Obj, cd, mapping, False)
                Next
            End If
            If Not o.ExtDict.IsNull Then c.ExtDict = DeepClone(o.ExtDict.Obj, c, mapping, False).ObjectId
            Return c
        End Function
    End Class

End Namespace

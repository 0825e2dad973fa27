' Stand-in for the DWG file: the stand-in's own plain text drawing format (see stubs/README.md).
' One object a line: the class name, then Name=Value pairs of the properties marked <Dwg>.
Imports System.Globalization
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend NotInheritable Class DwgFile
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Function Format(p As Point3d) As String
            Return p.X.ToString("R", Inv) & "," & p.Y.ToString("R", Inv) & "," & p.Z.ToString("R", Inv)
        End Function
        Friend Shared Function ParsePoint(s As String) As Point3d
            Return New Point3d(s.Split(","c).Select(Function(x) Double.Parse(x.Trim(), Inv)).ToArray())
        End Function

        Private Shared Function Props(t As Type) As IEnumerable(Of PropertyInfo)
            Dim chain As New List(Of Type)
            Dim b = t
            While b IsNot Nothing : chain.Insert(0, b) : b = b.BaseType : End While
            Return chain.SelectMany(Function(c) c.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)) _
                        .Where(Function(p) p.GetCustomAttribute(Of DwgAttribute)(True) IsNot Nothing) _
                        .GroupBy(Function(p) p.Name).Select(Function(g) g.Last())
        End Function

        Private Shared Function ToText(db As Database, p As PropertyInfo, v As Object) As String
            If v Is Nothing Then Return ""
            Select Case True
                Case TypeOf v Is Double : Return DirectCast(v, Double).ToString("R", Inv)
                Case TypeOf v Is Point3d : Return Format(v)
                Case TypeOf v Is Point2d : Dim x As Point2d = v : Return x.X.ToString("R", Inv) & "," & x.Y.ToString("R", Inv)
                Case TypeOf v Is Vector3d : Dim x As Vector3d = v : Return Format(New Point3d(x.X, x.Y, x.Z))
                Case TypeOf v Is Scale3d : Dim x As Scale3d = v : Return Format(New Point3d(x.X, x.Y, x.Z))
                Case TypeOf v Is ObjectId
                    Dim id As ObjectId = v
                    If id.IsNull Then Return ""
                    If TypeOf id.Obj Is SymbolTableRecord AndAlso p.GetCustomAttribute(Of DwgAttribute)(True).Table <> "" Then Return DirectCast(id.Obj, SymbolTableRecord).Name
                    Return "#" & id.Handle.ToString()
                Case Else : Return Convert.ToString(v, Inv)
            End Select
        End Function

        Private Shared Function FromText(db As Database, p As PropertyInfo, s As String, byHandle As Dictionary(Of String, DBObject)) As Object
            Dim t = p.PropertyType
            If t Is GetType(String) Then Return s
            If t Is GetType(Double) Then Return Double.Parse(s, Inv)
            If t Is GetType(Boolean) Then Return s = "1" OrElse s.Equals("True", StringComparison.OrdinalIgnoreCase)
            If t Is GetType(Point3d) Then Return ParsePoint(s)
            If t Is GetType(Point2d) Then Dim x = ParsePoint(s) : Return New Point2d(x.X, x.Y)
            If t Is GetType(Vector3d) Then Dim x = ParsePoint(s) : Return New Vector3d(x.X, x.Y, x.Z)
            If t Is GetType(Scale3d) Then Dim x = ParsePoint(s) : Return New Scale3d(x.X, x.Y, x.Z)
            If t Is GetType(Color) Then Return Color.Parse(s)
            If t.IsEnum Then Return [Enum].Parse(t, s, True)
            If t Is GetType(ObjectId) Then
                If s = "" Then Return ObjectId.Null
                If s.StartsWith("#") Then
                    If Not byHandle.ContainsKey(s.Substring(1).ToUpperInvariant()) Then Throw New Exception(ErrorStatus.KeyNotFound, "handle " & s)
                    Return byHandle(s.Substring(1).ToUpperInvariant()).ObjectId
                End If
                Return db.TableOf(p.GetCustomAttribute(Of DwgAttribute)(True).Table).Item(s)
            End If
            Return Convert.ChangeType(s, t, Inv)
        End Function

        ''' <summary>Splits a line into words; a value in double quotes may hold spaces, \" and \n.</summary>
        Friend Shared Function Words(line As String) As List(Of String)
            Dim r As New List(Of String), sb As New Text.StringBuilder, q = False, i = 0
            While i < line.Length
                Dim c = line(i)
                If q AndAlso c = "\"c AndAlso i + 1 < line.Length Then
                    i += 1 : sb.Append(If(line(i) = "n"c, vbLf, line(i).ToString()))
                ElseIf c = """"c Then
                    q = Not q
                ElseIf Not q AndAlso Char.IsWhiteSpace(c) Then
                    If sb.Length > 0 Then r.Add(sb.ToString()) : sb.Clear()
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            If sb.Length > 0 Then r.Add(sb.ToString())
            Return r
        End Function

        Private Shared Function Quote(s As String) As String
            If s <> "" AndAlso Not s.Any(Function(c) Char.IsWhiteSpace(c) OrElse c = """"c OrElse c = "\"c) Then Return s
            Return """" & s.Replace("\", "\\").Replace("""", "\""").Replace(vbLf, "\n") & """"
        End Function

        ''' <summary>
        ''' Only the plain text format that Write produces is understood, so a binary DWG file saved
        ''' by AutoCAD cannot be read as a drawing here, where AutoCAD's Database.ReadDwgFile would
        ''' load it.
        ''' </summary>
        Public Shared Sub Read(db As Database, path As String)
            If Not IO.File.Exists(path) Then Throw New Exception(ErrorStatus.FileNotFound, path)
            db.BuildDefaults()
            Dim byHandle As New Dictionary(Of String, DBObject)
            Dim rows As New List(Of Tuple(Of Object, List(Of KeyValuePair(Of String, String))))
            Dim ms = DirectCast(db.TableOf("BlockTableId").Item(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
            Dim explicitHandles As New HashSet(Of Long), implicitObjects As New List(Of DBObject)(db.Objects)
            Dim block As BlockTableRecord = ms, lastRef As BlockReference = Nothing, n = 0
            For Each line In IO.File.ReadAllLines(path)
                n += 1
                Dim w = Words(line)
                If w.Count = 0 OrElse w(0).StartsWith("#") Then Continue For
                Dim pairs = w.Skip(1).Select(Function(x) New KeyValuePair(Of String, String)(x.Split("="c)(0), x.Substring(x.IndexOf("="c) + 1))).ToList()
                Dim get1 = Function(k As String) pairs.Where(Function(x) x.Key.Equals(k, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault()
                If w(0) = "Database" Then
                    If get1("Version") IsNot Nothing Then db.Version = [Enum].Parse(GetType(DwgVersion), get1("Version"))
                    rows.Add(Tuple.Create(Of Object, List(Of KeyValuePair(Of String, String)))(db, pairs.Where(Function(x) x.Key <> "Version").ToList()))
                    Continue For
                End If
                Dim t = GetType(Database).Assembly.GetType("Autodesk.AutoCAD.DatabaseServices." & w(0))
                If t Is Nothing OrElse Not GetType(DBObject).IsAssignableFrom(t) Then Throw New Exception(ErrorStatus.BadDxfSequence, path & ":" & n & ": unknown class " & w(0))
                Dim o As DBObject = Nothing
                Dim name = get1("Name")
                If GetType(SymbolTableRecord).IsAssignableFrom(t) Then
                    Dim table = db.Objects.OfType(Of SymbolTable).First(Function(x) x.RecordType Is t)
                    If name IsNot Nothing AndAlso table.Has(name) Then o = table(name).Obj
                    If o Is Nothing Then
                        o = Activator.CreateInstance(t)
                        DirectCast(o, SymbolTableRecord).Name = name
                        db.AddObject(o, table)
                    End If
                    If TypeOf o Is BlockTableRecord Then block = o
                ElseIf t Is GetType(MLeaderStyle) Then
                    Dim dict = DirectCast(db.MLeaderStyleDictionaryId.Obj, DBDictionary)
                    If dict.Contains(name) Then o = dict.GetAt(name).Obj Else o = New MLeaderStyle With {.Name = name} : dict.SetAt(name, o)
                ElseIf t Is GetType(Group) Then
                    o = New Group : DirectCast(db.GroupDictionaryId.Obj, DBDictionary).SetAt(name, o)
                ElseIf t Is GetType(Layout) Then
                    ' a layout of the same name, or the one of the same block, is changed
                    o = db.Objects.OfType(Of Layout).FirstOrDefault(Function(l) l.LayoutName.Equals(get1("LayoutName"), StringComparison.OrdinalIgnoreCase) OrElse DirectCast(l.BlockTableRecordId.Obj, BlockTableRecord).Name.Equals(get1("BlockTableRecord"), StringComparison.OrdinalIgnoreCase))
                    If o Is Nothing Then o = New Layout : db.AddObject(o, Nothing)
                ElseIf t Is GetType(AttributeReference) Then
                    o = Activator.CreateInstance(t)
                    db.AddObject(o, lastRef)
                    lastRef.Attributes.Add(o.ObjectId)
                Else
                    o = Activator.CreateInstance(t)
                    db.AddObject(o, block)
                    block.Entities.Add(o.ObjectId)
                    If TypeOf o Is BlockReference Then lastRef = o
                End If
                Dim h = get1("Handle")
                If h IsNot Nothing Then
                    If byHandle.ContainsKey(h.ToUpperInvariant()) AndAlso byHandle(h.ToUpperInvariant()) IsNot o Then Throw New Exception(ErrorStatus.DuplicateRecordName, path & ":" & n & ": handle " & h & " used twice")
                    byHandle(h.ToUpperInvariant()) = o
                    o.HandleValue = Convert.ToInt64(h, 16)
                    explicitHandles.Add(o.HandleValue)
                    implicitObjects.Remove(o)
                ElseIf Not implicitObjects.Contains(o) Then
                    implicitObjects.Add(o)
                End If
                rows.Add(Tuple.Create(Of Object, List(Of KeyValuePair(Of String, String)))(o, pairs.Where(Function(x) x.Key <> "Handle" AndAlso x.Key <> "Name").ToList()))
            Next
            ' Objects without a handle in the file get one that no other object uses.
            db.NextHandle = db.Objects.Max(Function(x) x.HandleValue) + 1
            For Each o In implicitObjects.Where(Function(x) explicitHandles.Contains(x.HandleValue))
                o.HandleValue = db.NextHandle : db.NextHandle += 1
            Next
            ' Second pass: properties, once every object and name exists; the header last.
            For Each r In rows.OrderBy(Function(x) If(TypeOf x.Item1 Is Database, 1, 0))
                Dim ps = Props(r.Item1.GetType()).ToList()
                For Each kv In r.Item2
                    Dim p = ps.FirstOrDefault(Function(x) x.Name.Equals(kv.Key, StringComparison.OrdinalIgnoreCase) OrElse x.Name.Equals(kv.Key & "Id", StringComparison.OrdinalIgnoreCase))
                    If p Is Nothing Then Throw New Exception(ErrorStatus.InvalidInput, path & ": " & r.Item1.GetType().Name & " has no property " & kv.Key)
                    p.SetValue(r.Item1, FromText(db, p, kv.Value, byHandle))
                Next
                If TypeOf r.Item1 Is Entity Then DirectCast(r.Item1, Entity).FillDefaults(db)
            Next
            db.FilePath = IO.Path.GetFullPath(path)
            db.LoadXrefs()
            For Each o In db.Objects : o.WriteEnabled = False : Next
        End Sub

        Private Shared Function ObjectLine(db As Database, o As Object) As String
            Dim sb As New Text.StringBuilder(If(TypeOf o Is Database, "Database Version=" & DirectCast(o, Database).Version.ToString(), o.GetType().Name))
            If TypeOf o Is SymbolTableRecord OrElse TypeOf o Is MLeaderStyle OrElse TypeOf o Is Group Then sb.Append(" Name=" & Quote(CallByName(o, "Name", CallType.Get)))
            If TypeOf o Is DBObject Then sb.Append(" Handle=" & DirectCast(o, DBObject).Handle.ToString())
            For Each p In Props(o.GetType()).Where(Function(x) x.Name <> "Name")
                Dim key = If(p.Name.EndsWith("Id") AndAlso p.GetCustomAttribute(Of DwgAttribute)(True).Table <> "", p.Name.Substring(0, p.Name.Length - 2), p.Name)
                sb.Append(" " & key & "=" & Quote(ToText(db, p, p.GetValue(o))))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Writes the text format instead of a DWG file: version changes only the Version= field of
        ''' the header line and db.Version afterwards, where AutoCAD's SaveAs writes the file in
        ''' that DWG version's binary format.
        ''' </summary>
        Public Shared Sub Write(db As Database, path As String, version As DwgVersion)
            Dim lines As New List(Of String) From {"# drawing of the CAD stand-in (stubs/README.md)"}
            Dim v = db.Version
            db.Version = version
            lines.Add(ObjectLine(db, db))
            db.Version = v
            Dim live = Function(o As DBObject) Not o.ErasedFlag
            For Each table In {"LinetypeTableId", "LayerTableId", "TextStyleTableId", "DimStyleTableId", "RegAppTableId"}
                For Each id In db.TableOf(table) : lines.Add(ObjectLine(db, id.Obj)) : Next
            Next
            For Each kv In DirectCast(db.MLeaderStyleDictionaryId.Obj, DBDictionary).Entries.Where(Function(x) Not x.Value.IsErased)
                lines.Add(ObjectLine(db, kv.Value.Obj))
            Next
            For Each id In db.TableOf("BlockTableId")
                Dim btr = DirectCast(id.Obj, BlockTableRecord)
                lines.Add(ObjectLine(db, btr))
                Dim order = If(btr.DrawOrder.IsNull, btr.Entities, DirectCast(btr.DrawOrder.Obj, DrawOrderTable).GetFullDrawOrder(0).ToList())
                ' An xref's content comes from its own drawing.
                For Each e In order.Where(Function(x) Not x.IsErased AndAlso Not btr.IsFromExternalReference)
                    lines.Add(ObjectLine(db, e.Obj))
                    For Each a In e.Obj.OwnedObjects().Where(live)
                        lines.Add(ObjectLine(db, a))
                    Next
                Next
            Next
            For Each l In db.Objects.OfType(Of Layout).Where(live) : lines.Add(ObjectLine(db, l)) : Next
            For Each g In db.Objects.OfType(Of Group).Where(live) : lines.Add(ObjectLine(db, g)) : Next
            Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            If Not IO.Directory.Exists(dir) Then Throw New Exception(ErrorStatus.FileNotFound, dir)
            IO.File.WriteAllLines(path, lines)
            db.FilePath = IO.Path.GetFullPath(path)
            db.Version = version
        End Sub
    End Class

End Namespace

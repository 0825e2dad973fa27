' Stand-in for AutoCAD's external references (xrefs): a block record whose PathName names another
' drawing of the stand-in's format. Opening the host drawing loads that drawing's model space into the
' block, its layers as "XREF|LAYER" (a layer the host already lists keeps the host's state); a missing
' file leaves the xref unresolved. BindXrefs turns a loaded xref into a plain block, its layers into
' "XREF$0$LAYER".
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum XrefStatus
        NotAnXref = 0
        Resolved = 1
        Unloaded = 2
        Unreferenced = 3
        FileNotFound = 4
        Unresolved = 5
    End Enum

    Public Class XrefGraphNode
        Public ReadOnly Property Name As String
        Public ReadOnly Property BlockTableRecordId As ObjectId
        Public ReadOnly Property XrefStatus As XrefStatus
        Friend Sub New(name As String, id As ObjectId, status As XrefStatus)
            Me.Name = name : BlockTableRecordId = id : XrefStatus = status
        End Sub
    End Class

    ''' <summary>The host drawing (node 0) and its xrefs.</summary>
    Public Class XrefGraph
        Private ReadOnly Nodes As List(Of XrefGraphNode)
        Friend Sub New(nodes As List(Of XrefGraphNode))
            Me.Nodes = nodes
        End Sub
        Public ReadOnly Property NumNodes As Integer
            Get
                Return Nodes.Count
            End Get
        End Property
        Public Function GetXrefNode(index As Integer) As XrefGraphNode
            Return Nodes(index)
        End Function
    End Class

    Partial Public Class BlockTableRecord
        Friend XrefLoaded As Boolean
        Friend XrefDb As Database
        ''' <summary>The xref's drawing as it was loaded (its layers "XREF|LAYER"); Nothing when not loaded.</summary>
        Public Function GetXrefDatabase(includeUnresolvedXrefs As Boolean) As Database
            Return If(XrefLoaded, XrefDb, Nothing)
        End Function
        Public ReadOnly Property XrefStatus As XrefStatus
            Get
                If Not IsFromExternalReference Then Return XrefStatus.NotAnXref
                Return If(XrefLoaded, XrefStatus.Resolved, XrefStatus.FileNotFound)
            End Get
        End Property
        ''' <summary>An empty copy of the record, not in any database.</summary>
        Public Overrides Function Clone() As Object
            Dim c = DirectCast(MyBase.Clone(), BlockTableRecord)
            c.Entities = New List(Of ObjectId) : c.DrawOrder = ObjectId.Null : c.XrefLoaded = False
            Return c
        End Function
    End Class

    Partial Public Class Database

        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            Dim nodes As New List(Of XrefGraphNode) From {New XrefGraphNode(IO.Path.GetFileNameWithoutExtension(FilePath), ObjectId.Null, XrefStatus.NotAnXref)}
            For Each id In TableOf("BlockTableId")
                Dim btr = DirectCast(id.Obj, BlockTableRecord)
                If btr.IsFromExternalReference Then nodes.Add(New XrefGraphNode(btr.Name, id, btr.XrefStatus))
            Next
            Return New XrefGraph(nodes)
        End Function

        ''' <summary>Binds loaded xrefs (insertBind False): each becomes a plain block and its layers
        ''' "XREF|L" become "XREF$n$L", n the lowest number whose name is free.</summary>
        Public Sub BindXrefs(xrefIds As ObjectIdCollection, insertBind As Boolean)
            If insertBind Then Throw New Exception(ErrorStatus.NotApplicable, "insert-bind")
            Dim layers = TableOf("LayerTableId")
            For Each id In xrefIds
                Dim btr = DirectCast(id.Obj, BlockTableRecord)
                If btr.XrefStatus <> XrefStatus.Resolved Then Throw New Exception(ErrorStatus.InvalidInput, "xref " & btr.Name & " is not resolved")
                For Each l In layers.Select(Function(x) DirectCast(x.Obj, LayerTableRecord)).Where(Function(x) x.Name.StartsWith(btr.Name & "|", StringComparison.OrdinalIgnoreCase)).ToList()
                    Dim n = 0
                    While layers.Has(btr.Name & "$" & n & "$" & l.Name.Substring(btr.Name.Length + 1)) : n += 1 : End While
                    l.WriteEnabled = True
                    l.Name = btr.Name & "$" & n & "$" & l.Name.Substring(btr.Name.Length + 1)
                Next
                btr.WriteEnabled = True
                btr.PathName = ""
                btr.XrefLoaded = False
            Next
        End Sub

        ''' <summary>Loads every xref whose drawing exists (a relative path is taken from the host's folder).</summary>
        Friend Sub LoadXrefs()
            For Each btr In TableOf("BlockTableId").Select(Function(x) DirectCast(x.Obj, BlockTableRecord)).Where(Function(x) x.IsFromExternalReference).ToList()
                Dim path = IO.Path.Combine(IO.Path.GetDirectoryName(FilePath), btr.PathName)
                If Not IO.File.Exists(path) Then Continue For
                Dim src As New Database(False, True)
                src.ReadDwgFile(path, IO.FileShare.Read, True, "")
                For Each l In src.TableOf("LayerTableId").Select(Function(x) DirectCast(x.Obj, LayerTableRecord)).Where(Function(x) x.Name <> "0")
                    l.WriteEnabled = True
                    l.Name = btr.Name & "|" & l.Name
                Next
                Dim ms = DirectCast(src.TableOf("BlockTableId").Item(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
                src.WblockCloneObjects(New ObjectIdCollection(ms), btr.ObjectId, New IdMapping, DuplicateRecordCloning.Ignore, False)
                btr.XrefLoaded = True : btr.XrefDb = src
            Next
        End Sub
    End Class

End Namespace

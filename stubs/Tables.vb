' Stand-in for AutoCAD's drawing database: the Database with its header values, the symbol tables
' and their records. Drawings are read and written in the stand-in's text format (DwgFile.vb).
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    Partial Public Class Database
        Implements IDisposable
        Friend ReadOnly Objects As New List(Of DBObject)
        Friend NextHandle As Long = 1
        Private pTm As TransactionManager
        Private pBlockTable, pLayerTable, pTextStyleTable, pDimStyleTable, pLinetypeTable, pRegAppTable As ObjectId
        Private pClayer, pTextstyle, pDimstyle, pCeltype, pMLeaderStyleDict, pMLeaderstyle As ObjectId
        Friend FilePath As String = ""
        Friend Version As DwgVersion = DwgVersion.Current

        Public Sub New()
            Me.New(True, True)
        End Sub

        ''' <summary>
        ''' Both arguments are ignored here, so the default tables and records are always built; in
        ''' AutoCAD, buildDefaultDrawing False gives an empty database that ReadDwgFile is meant to
        ''' fill.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            pTm = New TransactionManager(Me)
            BuildDefaults()
            If HostApplicationServices.WorkingDatabase Is Nothing Then HostApplicationServices.WorkingDatabase = Me
        End Sub

        ''' <summary>The tables and records every drawing has.</summary>
        Friend Sub BuildDefaults()
            Objects.Clear()
            NextHandle = 1
            pBlockTable = AddObject(New BlockTable, Nothing)
            pLayerTable = AddObject(New LayerTable, Nothing)
            pTextStyleTable = AddObject(New TextStyleTable, Nothing)
            pDimStyleTable = AddObject(New DimStyleTable, Nothing)
            pLinetypeTable = AddObject(New LinetypeTable, Nothing)
            pRegAppTable = AddObject(New RegAppTable, Nothing)
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                AddObject(New LinetypeTableRecord With {.Name = n}, pLinetypeTable.Obj)
            Next
            pCeltype = DirectCast(pLinetypeTable.Obj, SymbolTable).Item("ByLayer")
            pClayer = AddObject(New LayerTableRecord With {.Name = "0"}, pLayerTable.Obj)
            pTextstyle = AddObject(New TextStyleTableRecord With {.Name = "Standard", .FileName = "txt"}, pTextStyleTable.Obj)
            pDimstyle = AddObject(New DimStyleTableRecord With {.Name = "Standard"}, pDimStyleTable.Obj)
            AddObject(New RegAppTableRecord With {.Name = "ACAD"}, pRegAppTable.Obj)
            pMLeaderStyleDict = AddObject(New DBDictionary, Nothing)
            pMLeaderstyle = DirectCast(pMLeaderStyleDict.Obj, DBDictionary).SetAt("Standard", New MLeaderStyle With {.Name = "Standard"})
            AddObject(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}, pBlockTable.Obj)
            AddObject(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace}, pBlockTable.Obj)
            AddDefaultLayouts()
        End Sub

        ''' <summary>Makes an object database-resident with a new handle and puts it into its owner.</summary>
        Friend Function AddObject(o As DBObject, owner As DBObject) As ObjectId
            If o.Db IsNot Nothing Then Throw New Exception(ErrorStatus.InvalidInput, "object is already in a database")
            o.Db = Me
            o.HandleValue = NextHandle
            NextHandle += 1
            o.OwnerObj = owner
            o.WriteEnabled = True
            Objects.Add(o)
            If TypeOf owner Is SymbolTable Then DirectCast(owner, SymbolTable).Records.Add(o.ObjectId)
            Return o.ObjectId
        End Function

        Friend Function TableOf(name As String) As SymbolTable
            Return DirectCast(CallByName(Me, name, CallType.Get), ObjectId).Obj
        End Function

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTm
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTable
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTable
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return pTextStyleTable
            End Get
        End Property
        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return pDimStyleTable
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return pLinetypeTable
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return pRegAppTable
            End Get
        End Property
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                ' This stub always returns model space, unlike AutoCAD, which returns the
                ' paper-space block record while a layout is current.
                Return DirectCast(pBlockTable.Obj, SymbolTable).Item(BlockTableRecord.ModelSpace)
            End Get
        End Property

        ''' <summary>The id, when it names a record of the header value's table.</summary>
        Private Shared Function Checked(Of T As SymbolTableRecord)(id As ObjectId) As ObjectId
            If Not TypeOf id.Obj Is T Then Throw New Exception(ErrorStatus.InvalidInput)
            Return id
        End Function
        <Dwg(Table:="LayerTableId")> Public Property Clayer As ObjectId
            Get
                Return pClayer
            End Get
            Set(value As ObjectId)
                pClayer = Checked(Of LayerTableRecord)(value)
            End Set
        End Property
        <Dwg(Table:="TextStyleTableId")> Public Property Textstyle As ObjectId
            Get
                Return pTextstyle
            End Get
            Set(value As ObjectId)
                pTextstyle = Checked(Of TextStyleTableRecord)(value)
            End Set
        End Property
        <Dwg(Table:="DimStyleTableId")> Public Property Dimstyle As ObjectId
            Get
                Return pDimstyle
            End Get
            Set(value As ObjectId)
                pDimstyle = Checked(Of DimStyleTableRecord)(value)
            End Set
        End Property
        <Dwg(Table:="LinetypeTableId")> Public Property Celtype As ObjectId
            Get
                Return pCeltype
            End Get
            Set(value As ObjectId)
                pCeltype = Checked(Of LinetypeTableRecord)(value)
            End Set
        End Property
        <Dwg> Public Property Cecolor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        <Dwg> Public Property Celweight As LineWeight = LineWeight.ByLayer
        ''' <summary>The current MLeader style, a style of the MLeader style dictionary.</summary>
        <Dwg> Public Property MLeaderstyle As ObjectId
            Get
                Return pMLeaderstyle
            End Get
            Set(value As ObjectId)
                If Not TypeOf value.Obj Is MLeaderStyle Then Throw New Exception(ErrorStatus.InvalidInput)
                pMLeaderstyle = value
            End Set
        End Property
        Public ReadOnly Property MLeaderStyleDictionaryId As ObjectId
            Get
                Return pMLeaderStyleDict
            End Get
        End Property
        ''' <summary>The current dimension settings, copied from a style by SetDimstyleData.</summary>
        <Dwg> Public Property Dimtxt As Double = 2.5
        <Dwg> Public Property Dimasz As Double = 2.5
        <Dwg> Public Property Dimscale As Double = 1
        <Dwg> Public Property Dimdec As Integer = 2

        ''' <summary>
        ''' Only Dimtxt, Dimasz, Dimscale and Dimdec are copied, since the stub keeps no other
        ''' dimension settings; AutoCAD copies every dimension variable of the style.
        ''' </summary>
        Public Sub SetDimstyleData(style As DimStyleTableRecord)
            Dimtxt = style.Dimtxt : Dimasz = style.Dimasz : Dimscale = style.Dimscale : Dimdec = style.Dimdec
        End Sub
        ''' <summary>A copy of the current dimension settings, in no database.</summary>
        Public Function GetDimstyleData() As DimStyleTableRecord
            Return New DimStyleTableRecord With {.Dimtxt = Dimtxt, .Dimasz = Dimasz, .Dimscale = Dimscale, .Dimdec = Dimdec}
        End Function

        Public ReadOnly Property Filename As String
            Get
                Return FilePath
            End Get
        End Property
        Public ReadOnly Property OriginalFileVersion As DwgVersion
            Get
                Return Version
            End Get
        End Property

        ''' <summary>
        ''' In both overloads the share or open mode, the code-page flag and the password are
        ''' ignored, and only the path is used.
        ''' </summary>
        Public Sub ReadDwgFile(path As String, mode As IO.FileShare, allowCPConversion As Boolean, password As String)
            DwgFile.Read(Me, path)
        End Sub
        Public Sub ReadDwgFile(path As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            DwgFile.Read(Me, path)
        End Sub
        Public Sub SaveAs(path As String, version As DwgVersion)
            DwgFile.Write(Me, path, version)
        End Sub
        Public Sub Save()
            DwgFile.Write(Me, FilePath, Version)
        End Sub

        ''' <summary>
        ''' createIfNotFound and identifier are ignored, so a handle that is not in the drawing
        ''' always throws KeyNotFound here; in AutoCAD, createIfNotFound True gives an id for such a
        ''' handle instead.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, h As Handle, identifier As Integer) As ObjectId
            Dim o = Objects.FirstOrDefault(Function(x) x.HandleValue = h.Value)
            If o Is Nothing Then Throw New Exception(ErrorStatus.KeyNotFound, "handle " & h.ToString())
            Return o.ObjectId
        End Function

        ''' <summary>
        ''' The body is empty, so disposing frees nothing, unlike AutoCAD, where Dispose releases
        ''' the database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend Records As New List(Of ObjectId)
        Friend MustOverride ReadOnly Property RecordType As Type

        Private Function Find(name As String) As ObjectId
            Return Records.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(DirectCast(r.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Not Find(name).IsNull
        End Function
        Public Function Has(id As ObjectId) As Boolean
            Return Records.Contains(id) AndAlso Not id.IsErased
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id = Find(name)
                If id.IsNull Then Throw New Exception(ErrorStatus.KeyNotFound, name)
                Return id
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            CheckWrite()
            If Not RecordType.IsInstanceOfType(record) Then Throw New Exception(ErrorStatus.InvalidInput)
            If String.IsNullOrEmpty(record.Name) OrElse Has(record.Name) Then Throw New Exception(ErrorStatus.DuplicateRecordName, record.Name)
            Return Db.AddObject(record, Me)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Where(Function(r) Not r.IsErased).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Private pName As String = ""
        <Dwg> Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                CheckWrite()
                Dim t = TryCast(OwnerObj, SymbolTable)
                If t IsNot Nothing AndAlso t.Has(value) AndAlso t(value) <> ObjectId Then Throw New Exception(ErrorStatus.DuplicateRecordName, value)
                pName = value
            End Set
        End Property
        Public ReadOnly Property IsDependent As Boolean
            Get
                Return pName.Contains("|")
            End Get
        End Property
        ''' <summary>
        ''' This is always True in this stub, even for names with "|"; AutoCAD gives False for
        ''' records from an unresolved xref.
        ''' </summary>
        Public ReadOnly Property IsResolved As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    Public Class LayerTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property RecordType As Type = GetType(LayerTableRecord)
    End Class
    Public Class TextStyleTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property RecordType As Type = GetType(TextStyleTableRecord)
    End Class
    Public Class DimStyleTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property RecordType As Type = GetType(DimStyleTableRecord)
    End Class
    Public Class LinetypeTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property RecordType As Type = GetType(LinetypeTableRecord)
    End Class
    Public Class RegAppTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property RecordType As Type = GetType(RegAppTableRecord)
    End Class
    Public Class BlockTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property RecordType As Type = GetType(BlockTableRecord)
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    ''' <summary>A view: its centre and size in display coordinates (Editor.SetCurrentView).</summary>
    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Height As Double
        Public Property Width As Double
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        <Dwg> Public Property AsciiDescription As String = ""
        <Dwg> Public Property PatternLength As Double
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        <Dwg> Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        <Dwg> Public Property IsFrozen As Boolean
        <Dwg> Public Property IsOff As Boolean
        <Dwg> Public Property IsLocked As Boolean
        <Dwg> Public Property IsPlottable As Boolean = True
        <Dwg> Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        <Dwg(Table:="LinetypeTableId")> Public Property LinetypeObjectId As ObjectId
        <Dwg> Public Property Description As String = ""
        Public Property IsHidden As Boolean
        ''' <summary>The layer's colour per viewport (LayerViewportProperties).</summary>
        Friend VpColors As New List(Of KeyValuePair(Of ObjectId, Color))
        Public Function GetViewportOverrides(viewportId As ObjectId) As LayerViewportProperties
            Return New LayerViewportProperties(Me, viewportId)
        End Function
        ''' <summary>VpColors in the drawing file's form: "#viewport handle:colour", separated by ';'.</summary>
        <Dwg> Friend Property ViewportColors As String
            Get
                Return String.Join(";", VpColors.Where(Function(kv) Not kv.Key.IsErased).Select(Function(kv) "#" & kv.Key.Handle.ToString() & ":" & kv.Value.ToString()))
            End Get
            Set(value As String)
                VpColors = value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) New KeyValuePair(Of ObjectId, Color)(Db.GetObjectId(False, New Handle(Convert.ToInt64(x.Split(":"c)(0).TrimStart("#"c), 16)), 0), Color.Parse(x.Split(":"c)(1)))).ToList()
            End Set
        End Property
        ''' <summary>Layer "0", the current layer and a layer that a live entity or attribute uses (in
        ''' any space or block definition) cannot be erased.</summary>
        Friend Overrides Sub CheckCanErase()
            Dim inUse = Db.Objects.OfType(Of Entity).Any(Function(e) e.pLayer.Obj Is Me AndAlso Not e.ErasedFlag AndAlso Not (e.OwnerObj IsNot Nothing AndAlso e.OwnerObj.ErasedFlag))
            If Name = "0" OrElse Db.Clayer.Obj Is Me OrElse inUse Then Throw New Exception(ErrorStatus.CannotBeErasedByCaller, "layer " & Name)
        End Sub
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        <Dwg> Public Property FileName As String = ""
        <Dwg> Public Property BigFontFileName As String = ""
        <Dwg> Public Property TextSize As Double
        <Dwg> Public Property XScale As Double = 1
        <Dwg> Public Property ObliquingAngle As Double
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
        <Dwg> Public Property Dimtxt As Double = 2.5
        <Dwg> Public Property Dimasz As Double = 2.5
        <Dwg> Public Property Dimscale As Double = 1
        <Dwg> Public Property Dimdec As Integer = 2
        <Dwg(Table:="TextStyleTableId")> Public Property Dimtxsty As ObjectId
    End Class

    ''' <summary>An MLeader style; its name is its key in the MLeader style dictionary.</summary>
    Public Class MLeaderStyle
        Inherits DBObject
        <Dwg> Public Property Name As String = ""
    End Class

End Namespace

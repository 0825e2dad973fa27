' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime and Autodesk.AutoCAD.Colors: errors, class names, colours.
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>
    ''' Only OK keeps the library's number. The other members count up from 1 in this stub, so their
    ''' numbers differ from the library's: InvalidInput is 1 here and 3 in AutoCAD. The library also
    ''' has many more members.
    ''' </summary>
    Public Enum ErrorStatus
        OK = 0
        InvalidInput
        KeyNotFound
        DuplicateRecordName
        WasErased
        NotOpenForWrite
        OnLockedLayer
        CannotBeErasedByCaller
        NullObjectId
        NotApplicable
        FileNotFound
        InvalidDwgVersion
        LayerGroupCodeMissing
        NotInDatabase
        BadDxfSequence
        WasOpenedForWrite
    End Enum

    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            Me.New(status, status.ToString())
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New("e" & status.ToString() & If(message = status.ToString(), "", ": " & message))
            ErrorStatus = status
        End Sub
    End Class

    ''' <summary>AutoCAD's runtime class of a database object: the C++ class name and the DXF name.</summary>
    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Friend ReadOnly Type As Type

        Private Shared ReadOnly Names As New Dictionary(Of String, String()) From {
            {"DBText", {"AcDbText", "TEXT"}}, {"MText", {"AcDbMText", "MTEXT"}},
            {"Polyline", {"AcDbPolyline", "LWPOLYLINE"}}, {"Polyline2d", {"AcDb2dPolyline", "POLYLINE"}},
            {"Polyline3d", {"AcDb3dPolyline", "POLYLINE"}}, {"BlockReference", {"AcDbBlockReference", "INSERT"}},
            {"AttributeDefinition", {"AcDbAttributeDefinition", "ATTDEF"}}, {"AttributeReference", {"AcDbAttribute", "ATTRIB"}},
            {"DBPoint", {"AcDbPoint", "POINT"}}, {"BlockTableRecord", {"AcDbBlockTableRecord", "BLOCK_RECORD"}},
            {"LayerTableRecord", {"AcDbLayerTableRecord", "LAYER"}}, {"TextStyleTableRecord", {"AcDbTextStyleTableRecord", "STYLE"}},
            {"DimStyleTableRecord", {"AcDbDimStyleTableRecord", "DIMSTYLE"}}, {"LinetypeTableRecord", {"AcDbLinetypeTableRecord", "LTYPE"}},
            {"DBDictionary", {"AcDbDictionary", "DICTIONARY"}}}
        Private Shared ReadOnly Cache As New Dictionary(Of Type, RXClass)

        Private Sub New(t As Type)
            Type = t
            Dim n As String() = Nothing
            If Names.TryGetValue(t.Name, n) Then
                Name = n(0) : DxfName = n(1)
            Else
                Name = "AcDb" & t.Name : DxfName = t.Name.ToUpperInvariant()
            End If
        End Sub

        Public Shared Function GetClass(t As Type) As RXClass
            SyncLock Cache
                If Not Cache.ContainsKey(t) Then Cache(t) = New RXClass(t)
                Return Cache(t)
            End SyncLock
        End Function

        Public Function IsDerivedFrom(other As RXClass) As Boolean
            Return other IsNot Nothing AndAlso other.Type.IsAssignableFrom(Type)
        End Function
    End Class

    ''' <summary>Names the class of an assembly that holds its command methods.</summary>
    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> Public Class CommandClassAttribute
        Inherits Attribute
        Public ReadOnly Property Type As Type
        Public Sub New(type As Type)
            Me.Type = type
        End Sub
    End Class

    Public Class RXObject
        Public Shared Function GetClass(t As Type) As RXClass
            Return RXClass.GetClass(t)
        End Function
        Public Overridable Function Clone() As Object
            Return MemberwiseClone()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Colors

    Public Structure Transparency
        Public ReadOnly Alpha As Byte
        Public Sub New(alpha As Byte)
            Me.Alpha = alpha
        End Sub
    End Structure

    ''' <summary>
    ''' The values shown match the library's, but this stub leaves out ByPen (196), LayerOff (198)
    ''' and LayerFrozen (199), which AutoCAD's ColorMethod has.
    ''' </summary>
    Public Enum ColorMethod
        ByBlock = 193
        ByLayer = 192
        ByColor = 194
        ByAci = 195
        Foreground = 197
        None = 200
    End Enum

    ''' <summary>Reads a colour from its text ("ByLayer", "ByBlock", "1".."255", "r,g,b").</summary>
    Public Class ColorTextConverter
        Inherits ComponentModel.TypeConverter
        Public Overrides Function CanConvertFrom(context As ComponentModel.ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function
        Public Overrides Function ConvertFrom(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            Return If(TypeOf value Is String, Color.Parse(value), MyBase.ConvertFrom(context, culture, value))
        End Function
    End Class

    ''' <summary>A colour: ByLayer, ByBlock, an index colour (1-255) or true colour.</summary>
    <Serializable(), ComponentModel.TypeConverter(GetType(ColorTextConverter))> Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte

        Private Sub New(method As ColorMethod, index As Short, r As Byte, g As Byte, b As Byte)
            ColorMethod = method : ColorIndex = index : Red = r : Green = g : Blue = b
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Select Case index
                Case 0 : Return New Color(ColorMethod.ByBlock, 0, 0, 0, 0)
                Case 256 : Return New Color(ColorMethod.ByLayer, 256, 0, 0, 0)
                Case Else : Return New Color(If(method = ColorMethod.ByLayer OrElse method = ColorMethod.ByBlock, method, ColorMethod.ByAci),
                                             If(method = ColorMethod.ByLayer, 256S, If(method = ColorMethod.ByBlock, 0S, index)), 0, 0, 0)
            End Select
        End Function

        Public Shared Function FromRgb(r As Byte, g As Byte, b As Byte) As Color
            Return New Color(ColorMethod.ByColor, -1, r, g, b)
        End Function

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return ColorMethod = ColorMethod.ByLayer
            End Get
        End Property
        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return ColorMethod = ColorMethod.ByBlock
            End Get
        End Property
        Public ReadOnly Property IsByAci As Boolean
            Get
                Return ColorMethod = ColorMethod.ByAci
            End Get
        End Property
        Public ReadOnly Property ColorNameForDisplay As String
            Get
                Return ToString()
            End Get
        End Property

        ''' <summary>"ByLayer", "ByBlock", an index ("1") or "r,g,b": also the form the drawing file uses.</summary>
        Public Overrides Function ToString() As String
            Select Case ColorMethod
                Case ColorMethod.ByLayer : Return "ByLayer"
                Case ColorMethod.ByBlock : Return "ByBlock"
                Case ColorMethod.ByColor : Return Red & "," & Green & "," & Blue
                Case Else : Return ColorIndex.ToString()
            End Select
        End Function

        Friend Shared Function Parse(s As String) As Color
            Dim t = s.Trim()
            If t.Equals("ByLayer", StringComparison.OrdinalIgnoreCase) Then Return FromColorIndex(ColorMethod.ByLayer, 256)
            If t.Equals("ByBlock", StringComparison.OrdinalIgnoreCase) Then Return FromColorIndex(ColorMethod.ByBlock, 0)
            Dim p = t.Split(","c)
            If p.Length = 3 Then Return FromRgb(CByte(p(0)), CByte(p(1)), CByte(p(2)))
            Return FromColorIndex(ColorMethod.ByAci, CShort(t))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim c = TryCast(obj, Color)
            Return c IsNot Nothing AndAlso c.ToString() = ToString()
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function
        Public Shared Operator =(a As Color, b As Color) As Boolean
            Return If(a Is Nothing, b Is Nothing, a.Equals(b))
        End Operator
        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator
    End Class

End Namespace

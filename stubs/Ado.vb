' Stand-in for the ADODB and ADOX COM libraries (Access databases through the ACE / Jet OLE DB
' providers), which need Windows and the Access database engine: no provider is here, so opening a
' connection or creating a database fails as it does on a machine without the engine. Only the
' members the script objects call.
Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum
    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum
    Public Enum AffectEnum
        adAffectAll = 3
    End Enum

    Public Class Field
        Public Property Value As Object
    End Class

    Public Class Connection
        Public Property ConnectionString As String = ""
        Public Sub Open()
            Throw New Runtime.InteropServices.COMException("Provider cannot be found. It may not be properly installed. (" & ConnectionString & ")")
        End Sub
        Public Sub Close()
        End Sub
    End Class

    Public Class Recordset
        Private ReadOnly pFields As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)
        Public Sub Open(source As String, connection As Connection, cursorType As CursorTypeEnum, lockType As LockTypeEnum)
            connection.Open()
        End Sub
        Public ReadOnly Property RecordCount As Integer = -1
        Public Sub Delete(affect As AffectEnum)
        End Sub
        Public Sub AddNew()
        End Sub
        Public ReadOnly Property Fields(name As String) As Field
            Get
                If Not pFields.ContainsKey(name) Then pFields(name) = New Field
                Return pFields(name)
            End Get
        End Property
        Public Sub Update()
        End Sub
    End Class

End Namespace

Namespace ADOX

    Public Enum ColumnAttributesEnum
        adColFixed = 1
        adColNullable = 2
    End Enum
    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adVarWChar = 202
    End Enum

    Public Class Column
        Public Property Name As String = ""
        Public Property ParentCatalog As Catalog
        Public Property Attributes As ColumnAttributesEnum
        Public Property Type As DataTypeEnum
        Public Property DefinedSize As Integer
        Public Property Precision As Integer
    End Class

    Public Class Columns
        Inherits List(Of Column)
        Public Sub Append(item As Column)
            Add(item)
        End Sub
    End Class

    Public Class Table
        Public Property Name As String = ""
        Public Property ParentCatalog As Catalog
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Tables
        Inherits List(Of Table)
        Public Sub Append(item As Table)
            Add(item)
        End Sub
        Public Sub Delete(name As String)
            RemoveAll(Function(t) t.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Sub
    End Class

    Public Class Catalog
        Public Property ActiveConnection As Object
        Public ReadOnly Property Tables As New Tables
        ''' <summary>Creates the database file: needs the provider, which is not here.</summary>
        Public Function Create(connectionString As String) As Object
            Dim c As New ADODB.Connection With {.ConnectionString = connectionString}
            c.Open()
            Return c
        End Function
    End Class

End Namespace

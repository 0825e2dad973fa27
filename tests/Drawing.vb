''' <summary>Runs the start as a user would: a drawing file written from text, the steps with their
''' properties, answers on standard input; gives back what it printed and the saved drawing.</summary>
Public Class Drawing
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cbox-test-" & Guid.NewGuid().ToString("N"))
    Public Output As String = ""
    ''' <summary>The saved drawing after Run, opened in a database of its own.</summary>
    Public Saved As Database

    Public Sub New(Optional text As String = "", Optional template As String = Nothing)
        Directory.CreateDirectory(Folder)
        File.WriteAllText(FilePath("in.dwg"), text)
        TORTERIO.CBox.My.MySettings.Default.TemplateDWG = ""
        If template IsNot Nothing Then
            File.WriteAllText(FilePath("template.dwg"), template)
            TORTERIO.CBox.My.MySettings.Default.TemplateDWG = FilePath("template.dwg")
        End If
    End Sub

    Public Function FilePath(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Runs the start on the drawing with these steps; returns what it printed.</summary>
    Public Function Run(steps As String, Optional input As String = "") As String
        Dim args = {FilePath("in.dwg")}.Concat(Split(steps)).Concat({"--out", FilePath("out.dwg")}).ToArray()
        Dim oldOut = Console.Out, oldIn = Console.In
        Dim sw As New StringWriter
        Try
            Console.SetOut(sw)
            Console.SetIn(New StringReader(input))
            Start.Program.Run(args)
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Output = sw.ToString()
        Saved = New Database(False, True)
        Saved.ReadDwgFile(FilePath("out.dwg"), FileShare.Read, True, "")
        Return Output
    End Function

    ''' <summary>Opens an object of the saved drawing for reading.</summary>
    Public Function Open(Of T As DBObject)(id As ObjectId) As T
        Using tr = Saved.TransactionManager.StartTransaction()
            Return DirectCast(tr.GetObject(id, OpenMode.ForRead), T)
        End Using
    End Function

    Public Function Layer(name As String) As LayerTableRecord
        Return Open(Of LayerTableRecord)(Open(Of LayerTable)(Saved.LayerTableId)(name))
    End Function

    ''' <summary>The entities of model space (or of a block definition).</summary>
    Public Function Entities(Optional block As String = BlockTableRecord.ModelSpace) As List(Of Entity)
        Dim btr = Open(Of BlockTableRecord)(Open(Of BlockTable)(Saved.BlockTableId)(block))
        Return btr.Cast(Of ObjectId).Select(Function(i) Open(Of Entity)(i)).ToList()
    End Function
End Class

''' <summary>Objects of the saved drawing by handle.</summary>
Public Module SavedObjects
    Public Function Obj(Of T As DBObject)(d As Drawing, handle As Long) As T
        Return d.Open(Of T)(d.Saved.GetObjectId(False, New Handle(handle), 0))
    End Function

    ''' <summary>The values of these attribute references.</summary>
    Public Function Texts(d As Drawing, ParamArray handleValues As Long()) As String()
        Return handleValues.Select(Function(h) Obj(Of AttributeReference)(d, h).TextString).ToArray()
    End Function
End Module

Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox

''' <summary>
''' The host's part: lists the script objects, or opens a drawing and runs steps on it.
'''   Start                                   lists class, group and display name of every step
'''   Start drawing class [Name=Value ...] [class [Name=Value ...] ...] [--out file]
''' Each property is set through its TypeConverter, as the property grid does (invariant culture).
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Return Run(args)
    End Function

    Public Function Run(args As String()) As Integer
        Dim steps = GetType(CBoxBase).Assembly.GetTypes().Where(Function(t) GetType(CBoxBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract).OrderBy(Function(t) t.Name).ToList()
        If args.Length = 0 Then
            For Each t In steps
                Dim o = DirectCast(Activator.CreateInstance(t), CBoxBase)
                Console.WriteLine(t.Name & vbTab & o.AcScriptItemGroupName & vbTab & o.AcScriptItemName_DISPLAY)
            Next
            Return 0
        End If

        Dim outFile As String = Nothing
        Dim runs As New List(Of CBoxBase)
        Dim i = 1
        While i < args.Length
            Dim a = args(i)
            If a = "--out" AndAlso i + 1 < args.Length Then
                outFile = args(i + 1) : i += 1
            ElseIf a.Contains("="c) AndAlso runs.Count > 0 Then
                Dim name = a.Substring(0, a.IndexOf("="c)), value = a.Substring(a.IndexOf("="c) + 1)
                Dim pd = TypeDescriptor.GetProperties(runs.Last())(name)
                If pd Is Nothing Then Console.Error.WriteLine(runs.Last().GetType().Name & " has no property " & name) : Return 2
                pd.SetValue(runs.Last(), pd.Converter.ConvertFromInvariantString(value))
            Else
                Dim t = steps.FirstOrDefault(Function(x) x.Name.Equals(a, StringComparison.OrdinalIgnoreCase) OrElse x.Name.Equals("AcScriptObjects_" & a, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then Console.Error.WriteLine("no script object " & a) : Return 2
                runs.Add(DirectCast(Activator.CreateInstance(t), CBoxBase))
            End If
            i += 1
        End While

        Dim doc = Application.DocumentManager.Open(args(0))
        Dim folder = IO.Path.GetDirectoryName(GetType(CBoxBase).Assembly.Location)
        For Each s In runs
            Console.WriteLine("== " & s.GetType().Name & " (" & s.AcScriptItemName_DISPLAY & ")")
            Dim ok = s.initAssembly(folder) AndAlso s.executeFunction(Application.DocumentManager.MdiActiveDocument)
            ' The host's part: AutoCAD runs the command line once the step has returned; the next step
            ' begins when this one is no longer active. A step still active when the command line has
            ' nothing left to run is cancelled (Ctrl+C), as a user would; then it is no longer waited for.
            Dim cancelled = False
            Do
                If Application.RunCommandLine() Then Continue Do
                If Not s.isActive OrElse cancelled Then Exit Do
                cancelled = True
                Application.DocumentManager.MdiActiveDocument.SendStringToExecute(ChrW(3) & ChrW(3), True, False, False)
            Loop
            Console.WriteLine("Result: " & ok.ToString())
        Next
        If outFile IsNot Nothing Then doc.Database.SaveAs(outFile, doc.Database.OriginalFileVersion)
        Return 0
    End Function

End Module

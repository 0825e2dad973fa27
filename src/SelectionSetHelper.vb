Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>The selection one step stores for the next, one for each drawing (the active one's).</summary>
Public NotInheritable Class SelectionSetHelper

    Private Shared ReadOnly Selections As New Dictionary(Of Database, List(Of ObjectId))

    Private Shared Function Current() As List(Of ObjectId)
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        If Not Selections.ContainsKey(db) Then Selections(db) = New List(Of ObjectId)
        Return Selections(db)
    End Function

    ''' <summary>Replaces the stored selection.</summary>
    Public Shared Sub CBoxSelection_SET(ByVal ids As ObjectId())
        CBoxSelection_CLEAR()
        CBoxSelection_ADD(ids)
    End Sub

    ''' <summary>Adds the objects not yet stored.</summary>
    Public Shared Sub CBoxSelection_ADD(ByVal ids As ObjectId())
        Dim sel As List(Of ObjectId) = Current()
        sel.AddRange(If(ids, {}).Where(Function(id) Not sel.Contains(id)))
    End Sub

    Public Shared Sub CBoxSelection_CLEAR()
        Current().Clear()
    End Sub

    Public Shared Function CBoxSelection_GET() As ObjectId()
        Return Current().ToArray()
    End Function

End Class

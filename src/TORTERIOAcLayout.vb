Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Interop
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Layouts: looked up by name, copied from a template drawing.</summary>
    Public Class TORTERIOAcLayout

        ''' <summary>The layout LayoutName (any case) of db opened in Mode, or Nothing.</summary>
        Public Shared Function getLayout(ByVal tr As Transaction, ByVal db As Database, ByVal LayoutName As String, ByVal Mode As OpenMode) As Layout
            For Each btrId As ObjectId In CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim btr As BlockTableRecord = tr.GetObject(btrId, OpenMode.ForRead)
                If btr.IsLayout AndAlso Not btr.LayoutId.IsNull Then
                    Dim lay As Layout = tr.GetObject(btr.LayoutId, Mode)
                    If lay.LayoutName.Equals(LayoutName, StringComparison.OrdinalIgnoreCase) Then Return lay
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the layout TemplateLayoutName of the drawing TemplateDwg into doc as NewLayoutName,
        ''' with what is on its paper space; the layers frozen in its viewports come along and stay
        ''' frozen (with CopyFrozenLayersForOtherXRefs, a frozen xref layer 'X|A' also freezes 'A' of
        ''' every other xref). An existing layout of that name is replaced when Overwrite, else kept
        ''' (False). LPADialog: the copy may show a dialog (the batch shows none). ActivateLayout makes
        ''' the new layout current. A failure is reported as MsgType and gives False.
        ''' </summary>
        Public Shared Function createLayoutFromTemplate(ByVal doc As Document, ByVal TemplateDwg As String, ByVal TemplateLayoutName As String, ByVal NewLayoutName As String, ByVal Overwrite As Boolean, Optional ByVal MsgType As MsgTypes = MsgTypes.LogOnly, Optional ByVal LPADialog As Boolean = False, Optional ByVal ActivateLayout As Boolean = False, Optional ByVal CopyFrozenLayersForOtherXRefs As Boolean = False) As Boolean
            Try
                Dim lm As LayoutManager = LayoutManager.Current
                If lm.LayoutExists(NewLayoutName) Then
                    If Not Overwrite Then Return False
                    lm.DeleteLayout(NewLayoutName)
                End If
                Using src As New Database(False, True), tr As Transaction = doc.TransactionManager.StartTransaction
                    src.ReadDwgFile(TemplateDwg, IO.FileShare.Read, True, "")
                    Using srcTr As Transaction = src.TransactionManager.StartTransaction
                        Dim srcLayout As Layout = getLayout(srcTr, src, TemplateLayoutName, OpenMode.ForRead)
                        If srcLayout Is Nothing Then
                            MessageAdd2("Layout '" & TemplateLayoutName & "' not found in '" & TemplateDwg & "'.", Nothing, MsgType, False, Nothing)
                            Return False
                        End If
                        Dim newLayout As Layout = tr.GetObject(lm.CreateLayout(NewLayoutName), OpenMode.ForRead)
                        Dim srcIds As New ObjectIdCollection(CType(srcTr.GetObject(srcLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId))
                        Dim map As New IdMapping
                        src.WblockCloneObjects(srcIds, newLayout.BlockTableRecordId, map, DuplicateRecordCloning.Ignore, False)
                        Dim lt As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead)
                        For Each vp As Viewport In srcIds.Cast(Of ObjectId).Select(Function(i) srcTr.GetObject(i, OpenMode.ForRead)).OfType(Of Viewport)
                            Dim frozen As ObjectIdCollection = vp.GetFrozenLayers
                            src.WblockCloneObjects(frozen, doc.Database.LayerTableId, map, DuplicateRecordCloning.Ignore, False)
                            Dim copy As Viewport = tr.GetObject(map(vp.ObjectId).Value, OpenMode.ForWrite)
                            copy.ThawLayersInViewport(frozen.GetEnumerator)
                            Dim ids As New ObjectIdCollection(frozen.Select(Function(i) map(i).Value))
                            If CopyFrozenLayersForOtherXRefs Then
                                Dim names = frozen.Select(Function(i) CType(srcTr.GetObject(i, OpenMode.ForRead), LayerTableRecord).Name).Where(Function(n) n.Contains("|")).Select(Function(n) n.Substring(n.IndexOf("|"c)))
                                For Each id As ObjectId In lt
                                    Dim ltr As LayerTableRecord = tr.GetObject(id, OpenMode.ForRead)
                                    If names.Any(Function(n) ltr.Name.EndsWith(n, StringComparison.OrdinalIgnoreCase)) AndAlso Not ids.Contains(id) Then ids.Add(id)
                                Next
                            End If
                            copy.FreezeLayersInViewport(ids.GetEnumerator)
                        Next
                    End Using
                    tr.Commit()
                End Using
                If ActivateLayout Then lm.CurrentLayout = NewLayoutName
                Return True
            Catch ex As Exception
                MessageAdd2("Layout '" & NewLayoutName & "' can't be created from '" & TemplateDwg & "'.", ex, MsgType, False, Nothing)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>What differs between AutoCAD versions: the COM object of a document.</summary>
    Public Class AcadVersionSpecific
        ''' <summary>The document's COM object; with Activate, doc is made the active document first.</summary>
        Public Shared Function getAcadDocCOM(ByVal doc As Document, ByVal Activate As Boolean) As AcadDocument
            If Activate Then Application.DocumentManager.MdiActiveDocument = doc
            Return CType(doc.AcadDocument, AcadDocument)
        End Function
    End Class

    Partial Public Class TORTERIOAcTools
        ''' <summary>The object with that handle in db, opened in Mode; Nothing when db has none.</summary>
        Public Shared Function getObjectByHandle(ByVal tr As Transaction, ByVal db As Database, ByVal Handle As Long, ByVal Mode As OpenMode) As DBObject
            Try
                Return tr.GetObject(db.GetObjectId(False, New Handle(Handle), 0), Mode)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Return Nothing
            End Try
        End Function
    End Class

End Namespace

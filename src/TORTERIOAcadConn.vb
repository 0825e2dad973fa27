Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>The connection to the running CAD application: command line and current document.</summary>
    Public Class TORTERIOAcConn

        ''' <summary>Writes a message to the command line of the active document.</summary>
        Public Shared Sub AcSendMessage(ByVal Message As String, Optional ByVal toCommandLine As Boolean = True, Optional ByVal toLog As Boolean = False, Optional ByVal newLine As Boolean = True)
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim text As String = Message & If(newLine, vbNewLine, "")
            If toCommandLine Then
                If doc IsNot Nothing Then doc.Editor.WriteMessage(text) Else Console.Out.Write(text)
            End If
            If toLog Then TORTERIOTools.TORTERIOMessaging.MessageAdd2(Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly)
        End Sub

    End Class

    ''' <summary>Lookups and helpers on the drawing database.</summary>
    Partial Public Class TORTERIOAcTools

        ''' <summary>The text style of that name, or Nothing when the drawing has none.</summary>
        Public Shared Function getTextStyleDef(ByVal tr As Transaction, ByVal db As Database, ByVal Name As String, ByVal mode As OpenMode) As TextStyleTableRecord
            Dim tst As TextStyleTable = tr.GetObject(db.TextStyleTableId, OpenMode.ForRead)
            If Not tst.Has(Name) Then Return Nothing
            Return tr.GetObject(tst(Name), mode)
        End Function

        Public Shared Function getModelSpace(ByVal tr As Transaction, ByVal db As Database, ByVal mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Return tr.GetObject(bt(BlockTableRecord.ModelSpace), mode)
        End Function

        ''' <summary>The id of the drawing's model space (read in the drawing's top transaction).</summary>
        Public Shared Function getModelSpaceID(ByVal db As Database) As ObjectId
            Return CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace)
        End Function

        ''' <summary>The text of the reference's attribute with that tag (any case); "" when it has none.</summary>
        Public Shared Function BlockRefGetAttValue(ByVal tr As Transaction, ByVal atts As AttributeCollection, ByVal Tag As String) As String
            For Each id As ObjectId In atts
                Dim att As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                If att.Tag.Equals(Tag, StringComparison.OrdinalIgnoreCase) Then Return att.TextString
            Next
            Return ""
        End Function

        ''' <summary>Sets the text of the reference's first attribute with that tag (any case), opened for
        ''' write as Transaction.GetObject does with OpenErased / ForceOpenOnLockedLayer; False when the
        ''' reference has no such attribute.</summary>
        Public Shared Function BlockRefSetAttValue(ByVal tr As Transaction, ByVal atts As AttributeCollection, ByVal Tag As String, ByVal Value As String, Optional ByVal OpenErased As Boolean = False, Optional ByVal ForceOpenOnLockedLayer As Boolean = False) As Boolean
            For Each id As ObjectId In atts
                Dim att As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                If att.Tag.Equals(Tag, StringComparison.OrdinalIgnoreCase) Then
                    att = tr.GetObject(id, OpenMode.ForWrite, OpenErased, ForceOpenOnLockedLayer)
                    att.TextString = Value
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace

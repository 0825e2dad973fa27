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


        ''' <summary>The document the user works in (the active one).</summary>
        Public Shared ReadOnly Property AcadDocument_Current As Document
            Get
                Return Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        ''' <summary>Sends the text to the command line of the current document (CR = ENTER); it runs
        ''' once control is back with AutoCAD.</summary>
        Public Shared Sub AcSendCommand(ByVal Command As String)
            AcadDocument_Current.SendStringToExecute(Command, True, False, True)
        End Sub

        ''' <summary>The application's COM object (an IAcadApplication).</summary>
        Public Shared ReadOnly Property AcadAppCOM As Object
            Get
                Return Application.AcadApplication
            End Get
        End Property

        ''' <summary>Gives the drawing window the focus before the user picks; the batch has no window.</summary>
        Public Shared Sub AcSetFocus()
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

        ''' <summary>The block references of the drawing (in every block) whose effective block name is
        ''' Name, any case, anonymous references of a dynamic block included.</summary>
        Public Shared Function getBlockRefsByName(ByVal tr As Transaction, ByVal db As Database, ByVal Name As String) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each btrId As ObjectId In CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                For Each id As ObjectId In CType(tr.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                    Dim br = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                    If br IsNot Nothing AndAlso getBlockName(tr, br, True).Equals(Name, StringComparison.OrdinalIgnoreCase) Then ids.Add(id)
                Next
            Next
            Return ids
        End Function

        Public Shared Function getObjectByObjectID(ByVal tr As Transaction, ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Return tr.GetObject(id, mode)
        End Function

        Public Shared Function getModelSpace(ByVal tr As Transaction, ByVal db As Database, ByVal mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Return tr.GetObject(bt(BlockTableRecord.ModelSpace), mode)
        End Function

        ''' <summary>The id of the drawing's model space (read in the drawing's top transaction).</summary>
        Public Shared Function getModelSpaceID(ByVal db As Database) As ObjectId
            Return CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace)
        End Function

    End Class

End Namespace

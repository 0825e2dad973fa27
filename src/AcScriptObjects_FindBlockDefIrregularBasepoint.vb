''' <summary>
''' Scans the drawing's block definitions, skipping anonymous, proxy, external-reference and layout
''' records, merges the extents of each one's geometry, and reports those whose base point, the
''' definition's origin, lies outside that box in X or Y. Matching names are printed one per
''' command-line message in sorted order, then joined into a comma list from which a selection set
''' of their references is built and made the implied selection. All work happens under a document
''' lock and one transaction, both released in the Finally block whatever the outcome.
''' </summary>
<System.Serializable()>
Public Class AcScriptObjects_FindBlockDefIrregularBasepoint
    Inherits CBoxBase
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                Return "Blöcke mit fernem Basispunkt finden"
            End If
            'if language fallback
            Return "Blocks find with basepoint far away"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Blöcke mit fernem Basispunkt finden."
            End If
            'if language fallback
            Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Blocks find with basepoint far away."
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(CBoxBase.LanguageCodeAsInt())
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                Return "Blöcke mit fernem Basispunkt finden"
            End If
            'if language fallback
            Return "Blocks find with basepoint far away"
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim localInfo As String = ""
        If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
            localInfo = "Diese Funktion sucht Blockdefinitionen, deren Blockbasispunkt weit entfernt vom der Blockgeometrie liegt."
            localInfo &= vbNewLine
            localInfo &= vbNewLine & "Die Blockreferenzen dieser Basisblöcke werden selektiert und die Namen der Blockdefinitionen als Liste angezeigt."
        Else
            localInfo = "This function lets searches for block-definitions which have the block-basepoint far away from block geometry."
            localInfo &= vbNewLine
            localInfo &= vbNewLine & "Blockreferences will be selected and a list of blocknames will be shown in the command-line."
        End If
        Return localInfo
    End Function
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-01-14"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-01-14"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim retbool As Boolean = False
        Try
            retbool = True
        Catch ex As Exception
        End Try
        Return retbool
    End Function
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bContinue As Boolean = True
        Dim bFound As Boolean = True
        Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim Lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            ' The lock is taken first and released last, after the transaction is disposed, so the
            ' database stays locked for the whole scan.
            Lock = AcadDoc.LockDocument()
            TrAct = AcadDoc.Database.TransactionManager.StartTransaction
            ' Keyed by block name, which also sorts the printed list; block table names are
            ' unique, so Add meets no duplicate key.
            Dim tmpBlkSelectList As New System.Collections.Generic.SortedList(Of String, Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
            Dim BTblAct As Autodesk.AutoCAD.DatabaseServices.BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            For Each SymActId As Autodesk.AutoCAD.DatabaseServices.ObjectId In BTblAct
                If SymActId.IsValid AndAlso Not SymActId.IsErased Then
                    Dim BtRcAct As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TrAct.GetObject(SymActId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    ' Skipping layout records keeps model and paper space out of the results.
                    If BtRcAct.IsAnonymous OrElse BtRcAct.IsAProxy OrElse BtRcAct.IsFromExternalReference OrElse BtRcAct.IsFromOverlayReference OrElse BtRcAct.IsLayout Then Continue For
                    Dim BlkExt As New Autodesk.AutoCAD.DatabaseServices.Extents3d
                    ' The first entity's extents replace the empty starting box, and later ones
                    ' are merged into it with AddExtents.
                    Dim bFirstExtents As Boolean = True
                    Dim tmpBlkName As String = BtRcAct.Name
                    For Each EntId As Autodesk.AutoCAD.DatabaseServices.ObjectId In BtRcAct
                        If Not EntId.IsValid OrElse EntId.IsErased Then Continue For
                        ' Attribute definitions do not widen the box.
                        If EntId.ObjectClass.DxfName = "ATTDEF" Then Continue For
                        Dim EntAct As Autodesk.AutoCAD.DatabaseServices.Entity = TrAct.GetObject(EntId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        ' An entity without extents (GeometricExtents would throw), such as an
                        ' empty text, adds nothing.
                        If EntAct.Bounds.HasValue = False Then Continue For
                        If bFirstExtents Then BlkExt = EntAct.GeometricExtents : bFirstExtents = False Else BlkExt.AddExtents(EntAct.GeometricExtents)
                    Next
                    ' The origin lies inside the box only when MinPoint is at most 0 and MaxPoint
                    ' at least 0 on both X and Y. Example: geometry spanning X 10 to 20 has
                    ' MinPoint.X 10 greater than 0 and is listed; X -5 to 5 with Y 3 to 8 passes
                    ' the X test but fails on Y because 3 is greater than 0. Z is not checked.
                    If BlkExt.MinPoint.X > 0 OrElse BlkExt.MaxPoint.X < 0 Then
                        tmpBlkSelectList.Add(BtRcAct.Name, BtRcAct)
                    ElseIf BlkExt.MinPoint.Y > 0 OrElse BlkExt.MaxPoint.Y < 0 Then
                        tmpBlkSelectList.Add(BtRcAct.Name, BtRcAct)
                    End If
                End If
            Next
            If tmpBlkSelectList.Count > 0 Then
                Dim sAllBlocks As String = ""
                For Each BtActItem As KeyValuePair(Of String, Autodesk.AutoCAD.DatabaseServices.BlockTableRecord) In tmpBlkSelectList
                    ' Names are joined with a trailing comma, for example A,B, and handed to the
                    ' selection helper.
                    sAllBlocks &= BtActItem.Key & ","
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(BtActItem.Key)
                Next
                ' Builds the selection only when something besides commas and blanks remains.
                If sAllBlocks.Replace(",", "").Trim.Length > 0 Then
                    Dim ssetBlkRef As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, sAllBlocks)
                    ' The returned set, if any, becomes the pickfirst selection, so the references
                    ' stay selected for the next command.
                    If ssetBlkRef IsNot Nothing Then AcadDoc.Editor.SetImpliedSelection(ssetBlkRef.GetObjectIds)
                End If
            Else
                If CBoxBase.LanguageCodeShort().ToUpper().StartsWith("DE") Then
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine Blöcke mit aussenliegenden Basispunkten gefunden")
                Else
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("No block-definitions with basepoint outside block-geometry found.")
                End If
            End If
            ' Committing closes the transaction normally; disposing an uncommitted transaction
            ' aborts it instead.
            If bFound Then TrAct.Commit()
        Catch ex As System.Exception
            ' Any exception during the scan or selection is reported with one bilingual message
            ' and makes the function return False.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting block(s) / Fehler beim ersetzen von Blöcken", ex)
            bContinue = False
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If Not Lock Is Nothing Then
                Lock.Dispose()
                Lock = Nothing
            End If
        End Try
        Return bContinue
    End Function
End Class

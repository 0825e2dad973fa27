' Deletes one or more configured layers along with the objects drawn on them, as a scriptable CAD
' action. executeFunction turns Layername into a semicolon-delimited list. Inside one transaction
' and document lock it then erases the matching selection-set entities, scans every block table
' record through CleanLayersByBTR, erases matching attribute references of all block references,
' and finally erases the layer table records. Every match is a case-insensitive search for
' ";name;" in that list. If any step throws, the error is reported and the transaction is disposed
' without commit, so the drawing keeps its prior state.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

<Serializable>
Public Class AcScriptObjects_DeleteLayer
    Inherits CBoxBase

    ''' <summary>
    ''' Backs Layername and may hold several names separated by commas. It is stored unchanged and
    ''' only normalized when executeFunction runs.
    ''' </summary>
    Private pLayerName As String = ""

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The short language code is compared case-insensitively. Any code starting with "DE"
            ' selects German text, and every other code falls back to English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layer löschen"
            Else
                Return "Layer delete"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layer löschen"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layer delete"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group caption is looked up by the language code in its integer form.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layer löschen"
            Else
                Return "Layer delete"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim s As String = ""
        ' Same language rule as the name properties. Each language adds its second sentence after
        ' a line break.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            s = "Diese Funktion löscht einen Layer + alle Elemente auf diesem."
            s &= ControlChars.NewLine & "Es werden nur Modellbereichselemente gelöscht, wenn dieser Layer in Blöcken verwendet wurde, bleibt der Layer erhalten."
        Else
            s = "This function deltes a layer and it's content."
            s &= ControlChars.NewLine & "Only modelspace objects will be deleted, if this layer is used within block-defintions then the layer will not be erased."
        End If
        Return s
    End Function

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim mok As Boolean = False
        Try
            ' The flag is set inside the Try, so the method returns True for any path.
            mok = True
        Catch ex As Exception

        End Try
        Return mok
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2018-11-15"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2018-11-15"
        End Get
    End Property

    ''' <summary>
    ''' Erases the entities of one block table record whose layer matches. When layer "0" alone is
    ''' given (";0;"), the record is left as it is. An exception ends the scan of this record
    ''' silently, and the caller goes on with the next record.
    ''' </summary>
    Private Sub CleanLayersByBTR(ByVal acaddoc As Document, ta As Transaction, btr As BlockTableRecord, layerNames As String)
        Try
            If layerNames <> ";0;" Then
                'Check all Entities in Blocks
                For Each objid As ObjectId In btr
                    ' openErased is False and forceOpenOnLockedLayer is True, so entities on
                    ' locked layers are still opened for write and can be erased.
                    Dim e As Entity = ta.GetObject(objid, OpenMode.ForWrite, False, True)
                    ' The semicolons on both sides prevent partial matches. Layer "A" is not found
                    ' in ";AB;C;", but it is found in ";A;C;". Lowercasing both sides makes
                    ' "Walls" match "WALLS".
                    If layerNames.ToLower.Contains(";" & e.Layer.ToLower & ";") Then
                        e.Erase()
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim fOK As Boolean = True
        ' Commas become semicolons and the whole value is wrapped. For example, "Walls,Doors"
        ' gives ";Walls;Doors;".
        Dim sLayerNames As String = ";" & pLayerName.Replace(",", ";") & ";"
        If Not sLayerNames.StartsWith(";") Then sLayerNames = ";" & sLayerNames
        If Not sLayerNames.EndsWith(";") Then sLayerNames = sLayerNames & ";"

        Dim ta As Transaction = Nothing
        Dim dl As DocumentLock = Nothing
        Try
            ' The transaction is started first and the lock taken second. Finally releases them in
            ' the same order.
            ta = AcadDoc.TransactionManager.StartTransaction
            dl = AcadDoc.LockDocument
            'include all ents in Layer
            Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, sLayerNames.Replace(";", ","), False, False, "")
            ' The selection helper receives the comma form, e.g. ",Walls,Doors,". A missing or
            ' empty set skips this step rather than failing.
            If Not ss Is Nothing AndAlso ss.GetObjectIds().Length > 0 Then
                Dim doccol As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                ' Every selected entity is erased without a further layer check, because the
                ' selection was already filtered by layer name.
                For Each adbent As Entity In doccol
                    adbent.Erase()
                Next
            End If

            'Check all Entities in Blocks
            Dim bt As BlockTable = CType(ta.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
            For Each bid As ObjectId In bt
                Dim btr As BlockTableRecord = CType(ta.GetObject(bid, OpenMode.ForWrite), BlockTableRecord)
                CleanLayersByBTR(AcadDoc, ta, btr, sLayerNames)
            Next
            'Check Attributes of Blockreferences
            ss = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "*", "*", False, False, "")
            If Not ss Is Nothing AndAlso ss.GetObjectIds().Length > 0 Then
                ' Read only: each attribute is opened below, so a block on a locked layer does not abort the run.
                Dim doccol As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForRead)
                ' Attribute references are separate objects owned by their block reference, so
                ' they are not reached through the block table record scan above.
                For Each brefdb As BlockReference In doccol
                    For Each acid In brefdb.AttributeCollection
                        Dim brefatt As ObjectId = CType(acid, ObjectId)
                        ' Ids already erased are skipped before opening, so GetObject is never
                        ' asked for an erased attribute.
                        If brefatt.IsErased Then Continue For
                        ' Like the block scan, this forces locked layers open so their attributes
                        ' can still be erased.
                        Dim attrefdb As AttributeReference = CType(ta.GetObject(brefatt, OpenMode.ForWrite, False, True), AttributeReference)
                        If sLayerNames.ToLower.Contains(";" & attrefdb.Layer.ToLower & ";") Then
                            attrefdb.Erase()
                        End If
                    Next
                Next
            End If

            ' Layers are handled last, after their entities have been erased.
            Dim orglayertable As LayerTable = CType(ta.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite, False), LayerTable)
            If Not orglayertable Is Nothing Then
                For Each orgid As ObjectId In orglayertable
                    ' Invalid or erased layer ids are skipped before the record is opened.
                    If orgid.IsValid AndAlso Not orgid.IsErased Then
                        Dim alt As LayerTableRecord = CType(ta.GetObject(orgid, OpenMode.ForWrite), LayerTableRecord)
                        If Not alt Is Nothing Then
                            ' This uses the same delimited, case-insensitive name test as the
                            ' entity checks.
                            If sLayerNames.ToLower.Contains(";" & alt.Name.ToLower & ";") Then
                                ' An Erase that throws for one layer, such as layer "0", is
                                ' swallowed here. The loop continues with the remaining layers,
                                ' and the commit still happens.
                                Try
                                    alt.Erase()
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                Next
            End If
            ' Commit is reached only if no earlier step threw outside the inner catches. Only then
            ' do all erasures take effect together.
            ta.Commit()
            fOK = True
        Catch ex As Exception
            ' The error message language follows the same "DE" prefix rule.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler bei Ausführung von 'executeFunction'", ex, TORTERIOMessaging.MsgTypes.ERROR, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error while 'executeFunction'", ex, TORTERIOMessaging.MsgTypes.ERROR, False, Nothing)
            End If
            ' Falling through to Finally disposes the uncommitted transaction, which discards
            ' every erasure made in this run.
            fOK = False
        Finally
            If Not ta Is Nothing Then
                ta.Dispose()
            End If
            If Not dl Is Nothing Then
                dl.Dispose()
            End If
        End Try

        Return fOK
    End Function

#Region "-----------------------------Public Properties-----------------------------"
    ''' <summary>
    ''' These attributes expose Layername in a property grid under "Function-Details" with a
    ''' bilingual description.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername")>
    <System.ComponentModel.Description("Name of layer to be deleted." & vbNewLine &
                                       "Layer, welcher gelöscht werden soll")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property Layername() As String
        Get
            Return pLayerName
        End Get
        Set(ByVal rhs As String)
            pLayerName = rhs
        End Set
    End Property

#End Region

End Class

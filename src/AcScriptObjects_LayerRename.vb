Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants

''' <summary>
''' Renames one layer. If the new name already exists, objects are moved onto that layer and the old
''' layer is erased instead.
''' </summary>
<Serializable>
Public Class AcScriptObjects_LayerRename
    Inherits CBoxBase

    ''' <summary>
    ''' Target name, stored trimmed by the NewLayerName setter. executeFunction assigns it as the
    ''' layer's new name when no other layer holds it; otherwise it uses it to look up the layer
    ''' that receives the moved objects.
    ''' </summary>
    Private pNewLayerName As String = ""
    ''' <summary>
    ''' Name of the layer to rename, stored trimmed by the OldLayerName setter. It is matched
    ''' case-insensitively against the layer table, so "walls" finds a layer named "WALLS".
    ''' </summary>
    Private pOldLayerName As String = ""

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The short language code is upper-cased and only its prefix is tested, so "de", "DE"
            ' and "de-AT" all give German text; every other code gives English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layer umbenennen"
            Else
                Return "Rename Layer"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is built from AcScriptItemGroupName, so it changes with that
                ' group constant; a line break separates the group from the title.
                Return AcScriptItemGroupName & ": " & vbNewLine & "Layer umbenennen"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Rename Layer"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is indexed by the integer language code, unlike the other texts,
            ' which branch on the short code string.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' The item is always reported as enabled; neither the drawing nor the stored names are
            ' checked.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            ' Returns the same text as AcScriptItemName for each language.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layer umbenennen"
            Else
                Return "Rename Layer"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Builds the two-line help text, joining the lines with ControlChars.NewLine.
        Dim s As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            s = "Diese Funktion benennt Layer um."
            s &= ControlChars.NewLine & "Ein Layer mit dem neuen Namen darf daher vorher noch nicht existieren."
        Else
            s = "This function renames a layer in the current drawing."
            s &= ControlChars.NewLine & "Renaming can only be done if a layer with the new name does not already exist."
        End If
        Return s
    End Function

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' No setup is performed. mok is set to True inside the Try, so the function returns True
        ' whatever Path holds.
        Dim mok As Boolean = False
        Try
            mok = True
        Catch ex As Exception

        End Try
        Return mok
    End Function


    ''' <summary>
    ''' Checks that both names are set, then works inside one transaction. It either renames the
    ''' first layer matching the old name, or, when another layer already has the new name, moves
    ''' entities and attributes onto that layer and erases the old one. It returns False on a
    ''' missing name or an exception.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        ' fOK gates each stage. Once a check sets it False, the later blocks are skipped and it
        ' becomes the return value.
        Dim fOK As Boolean = True
        '------------------------------------------------------------------------------------------
        'CHECK GIVEN DATA - START
        '------------------------------------------------------------------------------------------
        If fOK Then
            ' The setters already trim and reject "0", "Defpoints" and disallowed characters, so
            ' only an empty name can arrive here as invalid.
            If String.IsNullOrEmpty(pOldLayerName.Trim) Then
                fOK = False

                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "'Layername OLD' nicht definiert, Funktion abgebrochen.", True, False, True)
                Else
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "'Layername OLD' not defined, function cancelled.", True, False, True)
                End If
            End If
        End If

        If fOK Then
            If String.IsNullOrEmpty(pNewLayerName.Trim) Then
                fOK = False
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "'Layername NEW' nicht definiert, Funktion abgebrochen.", True, False, True)
                Else
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "'Layername NEW' not defined, function cancelled.", True, False, True)
                End If
            End If
        End If
        '------------------------------------------------------------------------------------------
        'CHECK GIVEN DATA - END
        '------------------------------------------------------------------------------------------

        If fOK Then
            ' Both are declared outside the Try so that Finally can dispose whichever one was
            ' created, even when a later step throws.
            Dim ta As Transaction = Nothing
            Dim acaddoclock As DocumentLock = Nothing
            Try
                ' The transaction is started before the document lock is taken. Finally releases
                ' them in the same order: transaction first, then lock.
                ta = AcadDoc.Database.TransactionManager.StartTransaction
                acaddoclock = AcadDoc.LockDocument
                Dim orglayertable As LayerTable = ta.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
                ' Each record is opened read-only for the name test. Only the matching record is
                ' reopened for write.
                For Each layerid As ObjectId In orglayertable
                    ' Invalid or erased ids are skipped, so an erased layer with the old name is
                    ' never matched.
                    If layerid.IsValid AndAlso Not layerid.IsErased Then
                        Dim alt As LayerTableRecord = ta.GetObject(layerid, OpenMode.ForRead)
                        ' Matched case-insensitively; only the first matching record is handled,
                        ' see Exit For below.
                        If alt.Name.ToLower = pOldLayerName.ToLower Then
                            alt = ta.GetObject(layerid, OpenMode.ForWrite)
                            ' A plain rename keeps the layer's ObjectId, so objects on it follow
                            ' without being touched.
                            If Not orglayertable.Has(NewLayerName) OrElse orglayertable(NewLayerName) = layerid Then
                                ' Plain rename path. It is taken when no layer has the new name,
                                ' or when the lookup returns this very record. An example is a
                                ' case-only change from "walls" to "Walls": AutoCAD symbol names
                                ' are case-insensitive, so Has finds the old layer itself.
                                alt.Name = pNewLayerName
                            Else
                                ' delete old
                                ' but change linked objects to the new one
                                Dim linklayerid As ObjectId = orglayertable(pNewLayerName)
                                ' Every block table record, layouts included, is searched for
                                ' objects on the old layer.
                                Dim bt As BlockTable = ta.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
                                ' Example: old "A" and new "B" both exist. Every entity on "a" or
                                ' "A" in model space, in the layouts and in block definitions is
                                ' pointed at B's ObjectId before A is erased.
                                For Each s As ObjectId In bt
                                    If s.IsValid AndAlso Not s.IsErased Then
                                        Dim btr As BlockTableRecord = ta.GetObject(s, OpenMode.ForRead)

                                        ' Proxy records and records from external or overlay
                                        ' references are left alone, so their objects keep the old
                                        ' layer.
                                        If btr.IsAProxy Then Continue For
                                        If btr.IsFromExternalReference Then Continue For
                                        If btr.IsFromOverlayReference Then Continue For

                                        ' Iterates every object in the record, not only graphical
                                        ' ones; the TryCast below filters out non-entities.
                                        For Each e As ObjectId In btr
                                            If e.IsValid AndAlso Not e.IsErased Then
                                                ' Objects that are not entities are skipped.
                                                Dim ent As Entity = TryCast(ta.GetObject(e, OpenMode.ForRead), Entity)
                                                If Not ent Is Nothing Then
                                                    ' Compared against the trimmed old name, ignoring
                                                    ' case.
                                                    If ent.Layer.ToUpper = pOldLayerName.Trim.ToUpper Then
                                                        ' Entities are opened for read and upgraded only
                                                        ' when they match, so non-matching ones are never
                                                        ' opened for write.
                                                        ent.UpgradeOpen()
                                                        ' The layer is assigned by the ObjectId fetched once
                                                        ' before the loops, so no name lookup is done per
                                                        ' entity.
                                                        ent.LayerId = linklayerid
                                                    End If
                                                    ' Attribute references belong to the block
                                                    ' reference, not to the block table record, so the
                                                    ' outer loop never reaches them. They are checked
                                                    ' here whether or not the reference itself matched.
                                                    If TypeOf ent Is BlockReference Then
                                                        For Each attId As ObjectId In CType(ent, BlockReference).AttributeCollection
                                                            Dim att As Entity = ta.GetObject(attId, OpenMode.ForRead)
                                                            ' Same rule as for entities: the attribute is read
                                                            ' first and upgraded to write only when its layer
                                                            ' matches the trimmed old name.
                                                            If att.Layer.ToUpper = pOldLayerName.Trim.ToUpper Then att.UpgradeOpen() : att.LayerId = linklayerid
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Next

                                ' alt was already reopened for write above; the check avoids
                                ' upgrading twice.
                                If Not alt.IsWriteEnabled Then alt.UpgradeOpen()
                                ' A failed erase is reported but does not abort. The moved objects
                                ' still commit, and the old layer remains.
                                Try
                                    ' Erase runs only after every reachable entity and attribute
                                    ' has been moved, so nothing in the searched records still
                                    ' points at the old layer.
                                    alt.Erase()
                                Catch ex As Exception
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        ' The message is queued through MessageAdd2 with ERROR
                                        ' type, and the transaction still commits afterwards.
                                        TORTERIOMessaging.MessageAdd2("Fehler beim Umbenennen des Layers, alter Layer kann nicht gelöscht werden ('" & pOldLayerName & "' to '" & pNewLayerName & "').", ex, TORTERIOMessaging.MsgTypes.ERROR, False, Nothing)
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Error renaming layer, old layer can't be erased ('" & pOldLayerName & "' to '" & pNewLayerName & "').", ex, TORTERIOMessaging.MsgTypes.ERROR, False, Nothing)
                                    End If
                                End Try
                            End If
                            ' Leaves the layer loop after the first match, whether it was renamed
                            ' or merged. Later records with the same name ignoring case are not
                            ' examined.
                            Exit For
                        End If
                    End If
                Next
                ' If no layer matched the old name, this commits with no change and the function
                ' still returns True.
                ta.Commit()
                ' fOK is set again after Commit; reaching this line already required it to be
                ' True.
                fOK = True
            Catch ex As Exception
                ' Any exception lands here, including one from opening a record, setting the name
                ' or upgrading an object. Commit is skipped, so every change made in this run is
                ' discarded, the moved entities included.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler beim Umbenennen des Layers ('" & pOldLayerName & "' to '" & pNewLayerName & "').", ex, TORTERIOMessaging.MsgTypes.ERROR, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error renaming layer ('" & pOldLayerName & "' to '" & pNewLayerName & "').", ex, TORTERIOMessaging.MsgTypes.ERROR, False, Nothing)
                End If
                fOK = False
            Finally
                ' Disposing a transaction that was never committed aborts it; this is how the
                ' error path rolls back.
                If Not ta Is Nothing Then
                    ta.Dispose()
                End If
                ' The document lock is released last, after the transaction has ended.
                If Not acaddoclock Is Nothing Then
                    acaddoclock.Dispose()
                End If
            End Try
        End If
        ' True when both names were set and the transaction committed, which includes the case
        ' where no layer matched.
        Return fOK
    End Function


#Region "-----------------------------Public Properties-----------------------------"

    ''' <summary>
    ''' These attributes show the property in a property grid under "Function-Details", with a
    ''' bilingual description.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername OLD")>
    <System.ComponentModel.Description("Layername to be renamed / Layername ALT der umbenannt werden soll.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property OldLayerName() As String
        Get
            Return pOldLayerName
        End Get
        Set(ByVal rhs As String)
            ' An empty value is stored so the field can be cleared; executeFunction then refuses
            ' to run.
            If rhs.Trim.Length = 0 Then
                ' Whitespace-only input is stored as "".
                pOldLayerName = rhs.Trim
            ElseIf rhs.Trim = "0" Then
                ' Rejected values leave the stored name unchanged. The setter shows a message box
                ' instead of throwing. "0" is compared exactly and "Defpoints" without regard to
                ' case, both after trimming, so " defpoints " is rejected.
                MsgBox("Layer '0' can't be renamed." & vbNewLine & "Layer '0' kann nicht umbenannt werden.")
            ElseIf rhs.Trim.ToUpper = "DEFPOINTS" Then
                MsgBox("Layer 'Defpoints' can't be renamed." & vbNewLine & "Layer 'Defpoints' kann nicht umbenannt werden.")
            ElseIf rhs.Trim.IndexOfAny(TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                ' illegal char found
                MsgBox("Layername OLD contains invalid characters (not allowed: '" & TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "')." & vbNewLine & "Layername OLD enthält ungültige Zeichen.")
            Else
                ' Stored trimmed, so "  Walls " becomes "Walls". That trimmed value is what
                ' executeFunction compares and reports in its messages.
                pOldLayerName = rhs.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Layername NEW")>
    <System.ComponentModel.Description("New name for the layer / Neuer Layername")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property NewLayerName() As String
        Get
            Return pNewLayerName
        End Get
        Set(ByVal rhs As String)
            ' An empty value is stored and later stops executeFunction. Rejected names keep the
            ' previous value.
            If rhs.Trim.Length = 0 Then
                ' Unlike OldLayerName, this setter has no check for "0" or "Defpoints"; only
                ' emptiness and the disallowed characters are tested.
                pNewLayerName = rhs.Trim
            ElseIf rhs.Trim.IndexOfAny(TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                ' illegal char found
                MsgBox("Layername NEW contains invalid characters (not allowed: '" & TORTERIO.CBox.CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "')." & vbNewLine & "Layername NEW enthält ungültige Zeichen.")
            Else
                ' Stored trimmed. The value is used unchanged as the new layer name, so its case
                ' is kept exactly as entered.
                pNewLayerName = rhs.Trim
            End If
        End Set
    End Property

#End Region

End Class

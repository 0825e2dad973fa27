' Provides two block-attribute commands that a host runs through executeFunction, each configured
' through property-grid properties backed by private fields. The text-to-attribute command loops
' interactively: each pass opens a transaction, asks for a source text, multiline text or
' attribute definition, and reads its string (or tag). It then writes that value into a picked
' attribute reference or a configured attribute of a picked block, optionally erases the source,
' and commits. The attribute-removal command works in one transaction with layers temporarily
' unlocked: it selects block references by name and layer filters, erases matching attribute
' references and optionally the matching attribute definitions, then relocks layers and commits.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Autodesk

Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports acCore = Autodesk.AutoCAD.ApplicationServices.Core
Imports BaseObjs = Autodesk.AutoCAD.DatabaseServices
Imports EdInput = Autodesk.AutoCAD.EditorInput
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Copies the content of a picked text object into a block attribute, repeating until the user
''' cancels or picks something unusable. pDestAtt selects the mode: "*" or empty means the target
''' attribute is picked interactively, and any other value names the attribute to set on a picked
''' block.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_txt2Att
    Inherits CBoxBase

    ''' <summary>
    ''' "*" is the interactive-pick marker tested in executeFunction and matches the DefaultValue on
    ''' DestAtt.
    ''' </summary>
    Private pDestAtt As String = "*"
    Private pTextRemove As Boolean = False

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Text to Att"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Set configured Att from Text"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return "Text to Att"
        End Get
    End Property

    ''' <summary>
    ''' Success is set inside a Try that cannot fail, so the result is always True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim Success As Boolean = False

        Try
            Success = True
        Catch ex As Exception
        End Try

        Return Success
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-06-07"
        End Get
    End Property

    ''' <summary>
    ''' Each loop pass has its own transaction, committed when the pass succeeds. Earlier transfers
    ''' therefore persist even if a later pass throws or is cancelled.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim Success As Boolean = True
        Dim Trans As BaseObjs.Transaction = Nothing
        Dim lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

        Dim brObj As BaseObjs.BlockReference

        Try
            Dim ContinueSearch As Boolean = True
            Dim attVal As String = ""

            ' The passed document is replaced by the active document, so the prompts and the
            ' database always belong to the document the user is working in.
            AcadDoc = acCore.Application.DocumentManager.MdiActiveDocument
            Do While ContinueSearch
                Trans = AcadDoc.Database.TransactionManager.StartTransaction
                ' One lock for all passes, released in Finally.
                If lock Is Nothing Then lock = AcadDoc.LockDocument
                ' A nested pick is used so text inside a block or an attribute on an insertion can
                ' serve as the source.
                Dim selRes As EdInput.PromptNestedEntityResult = AcadDoc.Editor.GetNestedEntity("Quellobjekt wählen")

                If selRes.Status = EdInput.PromptStatus.OK Then
                    Dim isNestedObject As Boolean = False

                    Dim selEnt As BaseObjs.Entity = Trans.GetObject(selRes.ObjectId, BaseObjs.OpenMode.ForRead)
                    Dim selBlk As BaseObjs.BlockReference = Nothing
                    If Not selRes.GetContainers Is Nothing AndAlso selRes.GetContainers.Length > 0 Then
                        selBlk = Trans.GetObject(selRes.GetContainers(selRes.GetContainers.Length - 1), BaseObjs.OpenMode.ForRead)
                        isNestedObject = selEnt.ObjectId.ObjectClass.DxfName <> "ATTRIB"
                    End If
                    ' AttributeDefinition derives from DBText, so it passes this test too and is
                    ' handled by its own branch below.
                    If TypeOf selEnt Is BaseObjs.DBText OrElse TypeOf selEnt Is BaseObjs.MText OrElse TypeOf selEnt Is BaseObjs.AttributeDefinition Then
                        Dim select2 = False
                        ' Trim lets values such as " * " still select interactive mode.
                        If String.IsNullOrEmpty(DestAtt) OrElse pDestAtt.Trim = "*" Then
                            Dim psno As New Autodesk.AutoCAD.EditorInput.PromptNestedEntityOptions("Attribut selektieren: ")
                            psno.AllowNone = False
                            Dim sRes As EdInput.PromptNestedEntityResult = AcadDoc.Editor.GetNestedEntity(psno)

                            ' Only an attribute reference is accepted as the target. Any other
                            ' pick writes nothing, but the loop keeps running and the next pass
                            ' prompts for a new source.
                            If Not sRes Is Nothing AndAlso sRes.Status = EdInput.PromptStatus.OK AndAlso sRes.ObjectId.IsValid AndAlso sRes.ObjectId.ObjectClass.DxfName = "ATTRIB" Then
                                Dim attRef As BaseObjs.AttributeReference = Trans.GetObject(sRes.ObjectId, BaseObjs.OpenMode.ForWrite)
                                Dim _attVal As String = ""
                                ' The DBText branch excludes AttributeDefinition because, as a
                                ' DBText subclass, it would otherwise return its default text
                                ' instead of reaching the Tag branch below.
                                If TypeOf selEnt Is BaseObjs.DBText AndAlso Not TypeOf selEnt Is BaseObjs.AttributeDefinition Then
                                    _attVal = CType(selEnt, BaseObjs.DBText).TextString
                                ElseIf TypeOf selEnt Is BaseObjs.MText Then
                                    _attVal = CType(selEnt, BaseObjs.MText).Text
                                ElseIf TypeOf selEnt Is BaseObjs.AttributeDefinition Then
                                    _attVal = CType(selEnt, BaseObjs.AttributeDefinition).Tag
                                End If
                                attRef.TextString = _attVal
                                select2 = True
                            ElseIf Not sRes Is Nothing AndAlso sRes.Status = EdInput.PromptStatus.Cancel Then
                                ContinueSearch = False
                            End If
                        Else
                            ' In the fixed-name mode the user picks a whole block. If this prompt
                            ' does not return OK, the pass ends without a change and the loop asks
                            ' for a new source again.
                            Dim sRes As EdInput.PromptEntityResult = AcadDoc.Editor.GetEntity("Zielblock wählen")
                            If sRes.Status = EdInput.PromptStatus.OK Then
                                Dim tarEnt As BaseObjs.Entity = Trans.GetObject(sRes.ObjectId, BaseObjs.OpenMode.ForWrite)
                                If TypeOf tarEnt Is BaseObjs.BlockReference Then
                                    Dim _attVal As String = ""
                                    If TypeOf selEnt Is BaseObjs.DBText AndAlso Not TypeOf selEnt Is BaseObjs.AttributeDefinition Then
                                        _attVal = CType(selEnt, BaseObjs.DBText).TextString
                                    ElseIf TypeOf selEnt Is BaseObjs.MText Then
                                        _attVal = CType(selEnt, BaseObjs.MText).Text
                                    ElseIf TypeOf selEnt Is BaseObjs.AttributeDefinition Then
                                        _attVal = CType(selEnt, BaseObjs.AttributeDefinition).Tag
                                    End If
                                    attVal = _attVal
                                    ' The configured attribute name and the extracted value are
                                    ' handed to BlockRefSetAttValue together with the block's
                                    ' attribute collection.
                                    TORTERIOAcTools.BlockRefSetAttValue(Trans, CType(tarEnt, BaseObjs.BlockReference).AttributeCollection, pDestAtt, _attVal, False, False)
                                    select2 = True
                                Else
                                    ' Picking something other than a block reference as the target
                                    ' ends the loop.
                                    ContinueSearch = False
                                End If
                            End If
                        End If
                        If select2 AndAlso TextRemove AndAlso Not isNestedObject Then
                            If Not selEnt.IsWriteEnabled Then selEnt.UpgradeOpen()
                            selEnt.Erase()
                        End If
                    ElseIf TypeOf selBlk Is BaseObjs.BlockReference AndAlso attVal <> String.Empty Then
                        TORTERIOAcTools.BlockRefSetAttValue(Trans, selBlk.AttributeCollection(), pDestAtt, attVal, False, False)
                    Else
                        ContinueSearch = False
                    End If
                Else
                    ContinueSearch = False
                End If

                ' Commit when the pass ends normally; otherwise dispose without committing, which
                ' discards whatever the final pass changed.
                If ContinueSearch Then
                    Trans.Commit()
                Else
                    Trans.Dispose()
                End If
            Loop

        Catch ex As Exception
            ' The error is shown to the user, and false is returned to the caller.
            MsgBox("Es ist ein Fehler beim kopieren des Textes aufgetreten." & vbNewLine & vbNewLine & vbNewLine & ex.Message)
            Success = False
        Finally
            If Not Trans Is Nothing Then Trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
            brObj = Nothing
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Destination attribute name. "*" (the default) or empty switches to picking the target
    ''' attribute interactively.
    ''' </summary>
    <Browsable(True), DefaultValue("*")>
    <DisplayName("Attributename")>
    <Description("Name of the destinationattribute")>
    <Category("Function-Details")>
    Public Property DestAtt As String
        Get
            Return pDestAtt
        End Get
        Set(value As String)
            pDestAtt = value
        End Set
    End Property

    ''' <summary>
    ''' When true, the source is erased after a successful transfer, unless it is nested text inside
    ''' a block.
    ''' </summary>
    <Browsable(True), DefaultValue(False)>
    <DisplayName("Text delete")>
    <Description("Delete text object after tranferring to attribute.")>
    <Category("Function-Details")>
    Public Property TextRemove As Boolean
        Get
            Return pTextRemove
        End Get
        Set(value As Boolean)
            pTextRemove = value
        End Set
    End Property
End Class

''' <summary>
''' Erases attributes whose tag matches a pattern, both from block references selected by name and
''' layer filters and, optionally, from their block definitions.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_RemoveAttributes
    Inherits CBoxBase

    ''' <summary>
    ''' The filter fields default to empty, and deletion from block definitions defaults to on.
    ''' </summary>
    Private pSearchLayerName As String = ""
    Private pSearchBlkName As String = ""
    Private pAttTag As String = ""
    Private pDeleteFromDef As Boolean = True

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any language code starting with "DE" (case-insensitive) gets the German text; every
            ' other code gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute löschen"
            Else
                Return "Delete attribute"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Attribut aus Blockeinfügungen und Blockdefinitionen löschen"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Delete attribute within block-insertions as well as within block-definitions"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute löschen"
            Else
                Return "Delete attribute"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strRet As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            strRet = "Diese Funktion löscht ein Attribut aus bestehenden Blockeinfügungen und Blockdefinitionen."
            strRet &= ControlChars.NewLine
            strRet &= ControlChars.NewLine
            strRet &= "Es wird nach Blöcken gesucht, die dem Blocknamen und -layerfilter entsprechen. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            strRet &= ControlChars.NewLine
            strRet &= "Aus diesen Blöcken werden dann Attribute mit dem gesuchten Namen gelöscht."
        Else
            strRet = "This function deletes an attribute from existing block-insertions as well as block-definitions."
            strRet &= ControlChars.NewLine
            strRet &= ControlChars.NewLine
            strRet &= "It will search for block-insertions defined by layer-filter as well as blockname-filter. These filters can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            strRet &= ControlChars.NewLine
            strRet &= "From these blocks the attribute will be erased."
        End If
        Return strRet
    End Function

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-12-16"
        End Get
    End Property

    ''' <summary>
    ''' As in the other class, the body cannot throw, so this always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim Success As Boolean = False

        Try
            Success = True
        Catch ex As Exception
        End Try

        Return Success
    End Function

    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim FunctionReturnValue As Boolean = True
        Dim trans As BaseObjs.Transaction = Nothing
        Dim lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

        Try
            lock = AcadDoc.LockDocument()
            trans = AcadDoc.Database.TransactionManager.StartTransaction
            Dim curLayersLocked As System.Collections.Specialized.StringCollection = CBoxToolsCAD.unLockLayers(AcadDoc.Database, trans)

            '------------------------------------
            ' Auswahl ermitteln
            Dim objIds As BaseObjs.ObjectIdCollection = Nothing
            ' Semicolons in the layer filter are turned into commas before the filter is handed to
            ' the selection helper; the block-name filter is passed unchanged.
            objIds = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, trans, pSearchBlkName, pSearchLayerName.Replace(";", ","), True, False, "")

            If Not objIds Is Nothing AndAlso objIds.Count > 0 Then
                Dim BlockTableRecordsDone As New Specialized.StringCollection
                For Each objId As BaseObjs.ObjectId In objIds
                    ' Ids that are invalid or already erased are skipped rather than opened.
                    If objId.IsValid AndAlso Not objId.IsErased Then
                        ' TryCast yields Nothing for selected entities that are not block
                        ' references, and the check below skips them.
                        Dim brObj As BaseObjs.BlockReference = TryCast(trans.GetObject(objId, BaseObjs.OpenMode.ForRead), BaseObjs.BlockReference)
                        If Not brObj Is Nothing Then
                            'ATT aus der Einfügung entfernen
                            For Each attId As BaseObjs.ObjectId In brObj.AttributeCollection
                                Dim attRef As BaseObjs.AttributeReference = trans.GetObject(attId, BaseObjs.OpenMode.ForWrite)

                                ' Both sides are lowercased, so the VB Like wildcard match ignores
                                ' case. For example, pattern "POS*" matches tags "pos_1" and
                                ' "Pos". An empty pattern matches only an empty tag.
                                If attRef.Tag.ToLower Like pAttTag.ToLower Then attRef.Erase()
                            Next

                            ' Each definition is cleaned once per run, keyed by the
                            ' reference's name (a dynamic one once per anonymous state). Other
                            ' insertions of the same definition that the filters did not
                            ' select keep their attribute references.
                            If pDeleteFromDef AndAlso Not BlockTableRecordsDone.Contains(brObj.Name) Then
                                'Abarbeiten dieser Def nur wenn noch nicht behandelt
                                Dim alreadyCleaned As Boolean = False

                                ' The definition is opened for write before its entities are
                                ' scanned, because matching definitions are erased in place; for
                                ' a dynamic block it is the dynamic definition, not the anonymous
                                ' state that is rebuilt from it.
                                Dim blockdef As BaseObjs.BlockTableRecord = trans.GetObject(brObj.DynamicBlockTableRecord, BaseObjs.OpenMode.ForWrite)
                                For Each ent As BaseObjs.ObjectId In blockdef
                                    ' Every entity in the definition is opened ForWrite, although
                                    ' only matching attribute definitions are erased.
                                    Dim tmpEnt As BaseObjs.Entity = trans.GetObject(ent, BaseObjs.OpenMode.ForWrite)
                                    If TypeOf (tmpEnt) Is BaseObjs.AttributeDefinition Then
                                        Dim attDef As BaseObjs.AttributeDefinition = tmpEnt
                                        ' The same case-insensitive Like test used for references
                                        ' decides which definitions are erased, so references and
                                        ' definitions stay consistent.
                                        If attDef.Tag.ToLower Like pAttTag.ToLower Then attDef.Erase()
                                    End If
                                Next

                                ' The name is recorded only after the definition has been
                                ' processed, so later references with the same name skip this
                                ' block.
                                BlockTableRecordsDone.Add(brObj.Name)
                            End If
                        End If
                    End If
                Next
            End If

            ' The previously locked layers are relocked in the same transaction before it is
            ' committed.
            Call CBoxToolsCAD.reLockLayers(AcadDoc.Database, trans, curLayersLocked)

            trans.Commit()
            FunctionReturnValue = True

        Catch ex As Exception
            ' The error is queued through MessageAdd2 as an error message in the session language,
            ' and false is returned.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Löschen eines Attributs.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR, False)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error erasing an attribute.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR, False)
            End If
            FunctionReturnValue = False
        Finally
            If Not trans Is Nothing Then trans.Dispose()
            If Not lock Is Nothing Then lock.Dispose()
        End Try
        Return FunctionReturnValue
    End Function

    ''' <summary>
    ''' The layer filter for block references. At execution, ';' separators become ',' before
    ''' selection.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Block-Layername")>
    <Description("Layer of block-insertions to modify (multiple names separated by ';', wildchar allowed)." &
        vbCrLf &
        "Layer von Blockeinfügungen (Mehrfachangaben durch ';' getrennt, Wildchar zulässig)")>
    <Category("Function-Details")>
    Public Property SearchLayerName() As String
        Get
            Return pSearchLayerName
        End Get
        Set(value As String)
            pSearchLayerName = value
        End Set
    End Property

    ''' <summary>
    ''' The block-name filter, passed unchanged to the selection helper.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Blockname")>
    <Description("Name of block to modify / Name des zu modifizierenden Blocks.")>
    <Category("Function-Details")>
    Public Property SearchBlkName() As String
        Get
            Return pSearchBlkName
        End Get
        Set(value As String)
            pSearchBlkName = value
        End Set
    End Property

    ''' <summary>
    ''' The tag pattern, compared case-insensitively with Like against attribute references and,
    ''' when enabled, attribute definitions.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Attributename")>
    <Description("Name of attribute to delete / Name des zu löschenden Attributes")>
    <Category("Function-Details")>
    Public Property AttTag() As String
        Get
            Return pAttTag
        End Get
        Set(value As String)
            pAttTag = value
        End Set
    End Property

    ''' <summary>
    ''' When true, matching attribute definitions are erased in each referenced block definition
    ''' once per run.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Delete Attribute from BlockDef")>
    <Description("Attribute should be removed from the Block-Defintion too (not just from the Block-Insertions)." &
        vbCrLf &
        "Löschen des Attributs auch aus der Blockdefinition (sollte zwecks sauberer Struktur so gemacht werden).")>
    <Category("Function-Details")>
    Public Property DeleteFromDef As Boolean
        Get
            Return pDeleteFromDef
        End Get
        Set(value As Boolean)
            pDeleteFromDef = value
        End Set
    End Property
End Class

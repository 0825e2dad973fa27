' Explodes block references chosen by a block-name and layer filter. Each reference is replaced by
' its own entities in model space and then erased, all inside one transaction that commits only if
' no exception occurs. The string members supply localized names and help, the four browsable
' properties set the filter and two options, and executeFunction does the work. For each
' reference, its attribute references are indexed by tag. Exploded attribute definitions are
' swapped for text built by convertAttRefToText from the matching reference, and references left
' unmatched are converted afterwards, so a reference converted through its definition is not
' converted again.
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOMiscTypes.TORTERIOMiscTypes
Imports TORTERIO.TORTERIOTools

<Serializable>
Public Class AcScriptObjects_BlockExplodeLayer
    Inherits CBoxBase

    ''' <summary>
    ''' Block-name filter for the selection; the same string goes to the dynamic-block fallback, so
    ''' both searches use one filter.
    ''' </summary>
    Private pOldBlockName As String = ""
    ''' <summary>
    ''' Layer filter paired with the block-name filter in both selection calls.
    ''' </summary>
    Private pOldLayerName As String = ""

    ''' <summary>
    ''' When True, exploded entities and converted texts take the layer of the reference they came
    ''' from; on by default.
    ''' </summary>
    Private pSetLayerFromBlk As Boolean = True
    ''' <summary>
    ''' When True, exploded attribute definitions are dropped and attribute values become text; when
    ''' False, the definitions are appended like any other exploded entity and no text is created.
    ''' On by default.
    ''' </summary>
    Private pConvAttToText As Boolean = True

#Region "CBoxBase / interface IACScriptItem"
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any language code starting with DE, in any letter case, picks German; every other
            ' code falls back to English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke explodieren"
            Else
                Return "Explode blocks"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf _
                   & "Blöcke über Filterselektion explodieren, auf Wunsch explodierte Elemente auf Layer der ursprünglichen Blockeinfügung legen und Attribute zu Texten konvertieren."
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf _
                    & "Explode blocks by filter, if needed the resulting entities will be set to the layer of the block-insertion as well as convert attributes to text objects."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the same text as AcScriptItemName for both languages.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke explodieren"
            Else
                Return "Explode blocks"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim cntStr As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            cntStr = "Diese Funktion explodiert Block-Einfügungen nach Filter"
            cntStr &= vbCrLf
            cntStr &= vbCrLf & "Diese Filter für 'welche Blöcke sind zu explodieren' können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            cntStr &= vbCrLf
            cntStr &= vbCrLf _
                   & "Wird ein Attribut gefunden, dann wird es entweder zu einer Attributdefinition (verliert daher den Wert, aber das wäre entsprechend des Befehls URSPRUNG) oder es kann in ein Text-Objekt konvertiert werden, damit bleibt die Anzeige des Textwertes erhalten."
        Else
            cntStr = "This function explodes block-insertions to their entities."
            cntStr &= vbCrLf
            cntStr &= vbCrLf & "This filter for 'which blocks should be exploded' can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            cntStr &= vbCrLf
            cntStr &= vbCrLf _
                     & "If an attribut is found it will be exploded to an attribute-definition (as command _EXPLODE does it originally, the value of the attribute is lost), or in case the property is activated it can be converted to a text object, so the original value of the attribute stays on display, now as text object."
        End If
        Return cntStr
    End Function

    ''' <summary>
    ''' The Try holds only an assignment, so this returns True whatever path is given.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try
            bRet = True
        Catch ex As System.Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns True whenever the transaction commits, including when nothing matched and the
    ''' message reports zero. Any exception is logged, the transaction is disposed without commit so
    ''' the drawing is left unchanged, and False is returned.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim RetVal As Boolean = True
        Dim AcDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            ' ###########################################################################################################
            ' zuerst alle Properties, die der Benutzer geändert hat, permanent speichern
            ' ###########################################################################################################
            My.Settings.Save()

            ' The lock is taken before the transaction starts; both are released in Finally, the
            ' transaction first.
            AcDocLock = AcadDoc.LockDocument()

            ' ###########################################################################################################
            ' In neuer Transaktion fortfahren
            ' ##########################################################################################################
            TrAct = AcadDoc.Database.TransactionManager.StartTransaction

            ' Static block names are tried first, and the dynamic-block search runs only when this
            ' finds nothing, so a filter matching both kinds returns only the static matches.
            Dim oSelection As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, pOldBlockName, pOldLayerName, _
                                                                        True, False,
                                                                        "")

            Dim SelectedBlkRefs As DBObjectCollection = Nothing
            If (Not oSelection Is Nothing) AndAlso (oSelection.Count > 0) Then
                SelectedBlkRefs = SelectionSet_to_DBObjectCollection(oSelection, TrAct, OpenMode.ForRead)
            Else
                ' andere Methode nötig für dynamische Blöcke....!
                Dim SelectedDynBlkRefsIDs As ObjectIdCollection = getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, TrAct, pOldBlockName, pOldLayerName, _
                                                                                                      True, False,
                                                                                                      "")
                ' The dynamic search yields IDs rather than a selection set, so each is opened for
                ' read here to give the loop the same collection type as the static path.
                If (Not SelectedDynBlkRefsIDs Is Nothing) AndAlso (SelectedDynBlkRefsIDs.Count > 0) Then
                    SelectedBlkRefs = New DBObjectCollection

                    Dim myID As ObjectId
                    For Each myID In SelectedDynBlkRefsIDs
                        SelectedBlkRefs.Add(TrAct.GetObject(myID, OpenMode.ForRead))
                    Next
                End If
            End If

            Dim iCnt As Integer = 0
            Dim LastBlkDef As BlockTableRecord
            ' With nothing selected this block is skipped and the count stays zero; otherwise
            ' model space is opened for write, and every exploded entity and converted text is
            ' appended there.
            If (Not SelectedBlkRefs Is Nothing) AndAlso (SelectedBlkRefs.Count > 0) Then
                ' Modelbereich holen, dort werden die explodierten Elemente angehängt
                LastBlkDef = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

                For Each myBlk2Explode As BlockReference In SelectedBlkRefs
                    ' explodieren, exploded im gleichen Layer plazieren, dann Attribute übertragen
                    Dim myExplodeColl As New DBObjectCollection
                    ' Explode fills the collection with new entities that are not yet in the
                    ' database; each one must either be appended and registered with the
                    ' transaction or be disposed, which the loop below does.
                    myBlk2Explode.Explode(myExplodeColl)

                    ' Keyed by tag; being sorted, the leftover loop further down converts the
                    ' remaining references in tag order.
                    Dim allAttref As New SortedDictionary(Of String, AttributeReference)
                    ' neue Attributprüfung, da nach den Attributsdefinitionen Attref ausgewählt werden 
                    ' können mit dem Wunsch sie als Texte zu erhalten, müssen wir die MultiAssignment-Test hier schon ganz oben durchführen
                    If Not myBlk2Explode.AttributeCollection Is Nothing Then
                        For Each oBlockAttRefID As ObjectId In myBlk2Explode.AttributeCollection
                            ' Invalid or erased IDs in the attribute collection are skipped rather
                            ' than opened.
                            If oBlockAttRefID.IsValid AndAlso (Not oBlockAttRefID.IsErased) Then
                                Dim oTestAttRef As AttributeReference = TrAct.GetObject(oBlockAttRefID, OpenMode.ForRead)

                                ' A repeated tag only produces a message with the reference handle
                                ' in hex; the first reference with that tag stays indexed and
                                ' later ones are not added.
                                If (allAttref.ContainsKey(oTestAttRef.Tag)) Then
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        AcSendMessage("Blockreferenz enthält mehrere gleichnamige Attribute" _
                                                      & " (Block-Handle: &h" & Hex(myBlk2Explode.Handle.Value) & ")", True, False, True)
                                    Else
                                        AcSendMessage("Block-insertion contains multiple attributes with same name" _
                                                      & " (Block-Handle: &h" & Hex(myBlk2Explode.Handle.Value) & ")", True, False, True)
                                    End If
                                Else
                                    allAttref.Add(oTestAttRef.Tag, oTestAttRef)
                                End If
                            End If
                        Next
                    End If

                    ' jetzt die explodeten BlockAttDefs überprüfen
                    For Each oBlkExploded As Entity In myExplodeColl
                        ' TryCast gives Nothing for every other entity type, which sends it to the
                        ' append branch.
                        Dim oTestBlkAttDef As AttributeDefinition = TryCast(oBlkExploded, AttributeDefinition)
                        ' When conversion is off, attribute definitions also fall to the Else
                        ' branch and are appended as definitions.
                        If (Not oTestBlkAttDef Is Nothing) AndAlso pConvAttToText Then
                            ' Attribut wird hier konvertiert, daher aus der Liste der noch offenen Attrefs entfernen
                            If allAttref.ContainsKey(oTestBlkAttDef.Tag) Then
                                ' Removing the tag here keeps the leftover loop from converting
                                ' the same reference a second time.
                                allAttref.Remove(oTestBlkAttDef.Tag)
                            End If

                            ' aktuelles Attref holen und gleich in Text konvertieren
                            Dim MyAttRefOfAttDef As AttributeReference = BlockRefGetAttRef(TrAct, myBlk2Explode.AttributeCollection, oTestBlkAttDef.Tag, OpenMode.ForRead)
                            ' If no reference carries the definition's tag, nothing replaces the
                            ' definition, which is still disposed below.
                            If Not MyAttRefOfAttDef Is Nothing Then
                                ' Attributsreferenz gibt es !
                                ' Attribut in Text konvertieren
                                Dim oNewText As Entity = convertAttRefToText(TrAct, myBlk2Explode, MyAttRefOfAttDef)
                                If Not oNewText Is Nothing Then
                                    LastBlkDef.AppendEntity(oNewText)
                                    TrAct.AddNewlyCreatedDBObject(oNewText, True)
                                End If
                            End If
                            ' The definition's copy is not appended, so it is freed here.
                            oTestBlkAttDef.Dispose()
                        Else
                            ' konnte kein AttributText sein und wird hinzugefügt
                            If pSetLayerFromBlk Then
                                ' The layer is set before appending, so the entity enters the
                                ' database already on the reference's layer.
                                oBlkExploded.LayerId = myBlk2Explode.LayerId
                            End If
                            ' Each appended entity is also passed to AddNewlyCreatedDBObject with
                            ' True so the transaction owns it and a commit or rollback covers it.
                            LastBlkDef.AppendEntity(oBlkExploded)
                            TrAct.AddNewlyCreatedDBObject(oBlkExploded, True)
                        End If
                    Next

                    ' nicht konsumierte AttRef müssen als Texte/MText übernommen werden, es sei denn, es soll nicht konvertiert werden
                    If pConvAttToText AndAlso Not allAttref Is Nothing AndAlso allAttref.Count > 0 Then
                        For Each tmpblkAttRef As AttributeReference In allAttref.Values
                            Dim oNewText As Entity = convertAttRefToText(TrAct, myBlk2Explode, tmpblkAttRef)
                            If Not oNewText Is Nothing Then
                                LastBlkDef.AppendEntity(oNewText)
                                TrAct.AddNewlyCreatedDBObject(oNewText, True)
                            End If
                        Next
                    End If

                    ' The reference was opened for read by the selection step, and erasing needs
                    ' write access.
                    If Not myBlk2Explode.IsWriteEnabled = True Then
                        myBlk2Explode.UpgradeOpen()
                    End If
                    ' blockreferenz löschen
                    myBlk2Explode.Erase()


                    ' Counts erased references; the total is reported only after the commit.
                    iCnt += 1
                Next
            End If

            ' Commit comes after every reference is processed, so an exception on any one of them
            ' leaves the whole drawing untouched.
            TrAct.Commit()
            RetVal = True
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcSendMessage("Blöcke aufgelöst: " & iCnt.ToString, True, False, True)
            Else
                AcSendMessage("Blocks exploded: " & iCnt.ToString, True, False, True)
            End If
        Catch ex As System.Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim explodieren von Blöcken", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error while exploding blocks", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            RetVal = False
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
            End If
            If Not AcDocLock Is Nothing Then
                AcDocLock.Dispose()
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Builds an entity not yet in the database that shows the attribute's value; the caller
    ''' appends it. MText attributes are cloned from their MText, and single-line ones are copied
    ''' property by property into a new DBText. ByBlock colour, linetype and lineweight are then
    ''' replaced with the source reference's values. The layer option is applied last, so it wins
    ''' over the attribute's own layer.
    ''' </summary>
    Private Function convertAttRefToText(ByRef TrAct As Transaction, ByRef SourceBlkRef As BlockReference, ByRef AttRef As AttributeReference) As Entity
        Dim txtEnt As Entity = Nothing

        If AttRef.IsMTextAttribute Then
            ' MText-Attribut: das MText-Objekt direkt klonen
            txtEnt = CType(AttRef.MTextAttribute.Clone, Entity)
        Else
            ' DBText: Eigenschaften eins nach dem anderen übernehmen
            Dim oNewText As New DBText
            oNewText.TextString = AttRef.TextString
            ' Database defaults are applied before the explicit copies below, so the attribute's
            ' own values override them.
            oNewText.SetDatabaseDefaults(AttRef.Database)
            oNewText.Thickness = AttRef.Thickness
            oNewText.LayerId = AttRef.LayerId
            oNewText.Color = AttRef.Color
            oNewText.LinetypeId = AttRef.LinetypeId
            oNewText.LineWeight = AttRef.LineWeight
            oNewText.Transparency = AttRef.Transparency

            oNewText.Height = AttRef.Height
            oNewText.Rotation = AttRef.Rotation
            oNewText.Oblique = AttRef.Oblique
            oNewText.TextStyleId = AttRef.TextStyleId
            oNewText.IsMirroredInX = AttRef.IsMirroredInX
            oNewText.IsMirroredInY = AttRef.IsMirroredInY


            oNewText.HorizontalMode = AttRef.HorizontalMode
            oNewText.VerticalMode = AttRef.VerticalMode

            Dim TextPosPt As Point3d = getTextPositionPoint(AttRef)
            setPositionPoint(oNewText, TextPosPt)

            oNewText.Normal = AttRef.Normal
            oNewText.WidthFactor = AttRef.WidthFactor

            txtEnt = oNewText
        End If

        ' Colour index 0 means ByBlock, which no longer has a block to inherit from once the text
        ' stands alone, so the reference's index is taken. For example, an attribute at 0 in a
        ' reference with index 1 gives text with index 1.
        If AttRef.ColorIndex = 0 Then
            txtEnt.ColorIndex = SourceBlkRef.ColorIndex
        End If

        ' The linetype name is compared upper-cased, so any letter case of ByBlock is replaced by
        ' the reference's linetype ID.
        If AttRef.Linetype.ToUpper = "BYBLOCK" Then
            txtEnt.LinetypeId = SourceBlkRef.LinetypeId
        End If

        If AttRef.LineWeight = LineWeight.ByBlock Then
            txtEnt.LineWeight = SourceBlkRef.LineWeight
        End If

        ' Applied after the copied layer and the ByBlock checks, so with the option on the text
        ' always ends up on the reference's layer.
        If pSetLayerFromBlk Then
            txtEnt.LayerId = SourceBlkRef.LayerId
        End If

        Return txtEnt
    End Function


    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.DisplayName("Blockname"), _
    System.ComponentModel.Description("Name of blocks to be exploded / Name des zu explodierenden Blockes"), _
    System.ComponentModel.Category("Function-Details")> _
    Public Property OldBlockName() As String
        Get
            Return pOldBlockName
        End Get
        Set(ByVal value As String)
            pOldBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
   System.ComponentModel.DisplayName("Layername"), _
   System.ComponentModel.Description("Name of layer of the block-insertions to be exploded / Layer auf dem der alte Block liegt"), _
   System.ComponentModel.Category("Function-Details")> _
    Public Property OldLayerName() As String
        Get
            Return pOldLayerName
        End Get
        Set(ByVal value As String)
            pOldLayerName = value
        End Set
    End Property

    ''' <summary>
    ''' Governs both the exploded entities and the texts made from attributes.
    ''' </summary>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.DisplayName("Transfer objects to Block-Layer"), _
    System.ComponentModel.Description("Activating this property will move all exploded objects to the layer of the block-insertion." & vbCrLf _
                                      & "Soll der Layer der Blockdefinition auf die innenliegenden/explodierten Elemente übernommen werden"), _
    System.ComponentModel.Category("Function-Details")> _
    Public Property SetLayerFromBlk() As Boolean
        Get
            Return pSetLayerFromBlk
        End Get
        Set(ByVal value As Boolean)
            pSetLayerFromBlk = value
        End Set
    End Property

    ''' <summary>
    ''' Also decides whether exploded attribute definitions survive in the drawing.
    ''' </summary>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.DisplayName("Convert Attribute to Text/MText"), _
    System.ComponentModel.Description("If attributes are part of the block to explode, should they be converted to text objects (to hold the attribtutes value)." & vbCrLf _
                                      & "Sollen Attribute in Text/MText-Objekte konvertiert werden (damit gehen die Attributswerte nicht verloren)."), _
    System.ComponentModel.Category("Function-Details")> _
    Public Property ConvAttToText() As Boolean
        Get
            Return pConvAttToText
        End Get
        Set(ByVal value As Boolean)
            pConvAttToText = value
        End Set
    End Property

#End Region

End Class

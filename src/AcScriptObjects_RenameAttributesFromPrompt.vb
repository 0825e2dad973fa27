' Renames block attributes whose tag is the placeholder '*' to a tag built from each attribute
' definition's prompt, as one configurable step whose settings show in a property grid.
' executeFunction locks the document and selects insertions of the blocks matched by
' SearchBlkName. For each block definition met for the first time, it renames the '*' attribute
' definitions through getAttTagNew and remembers the new tags in order. That ordered list is then
' applied to the '*' attribute references of every matched insertion. All edits share one
' transaction, which is committed only when no exception occurs.
Imports Teigha = Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.ComponentModel
Imports Bricscad = Autodesk.AutoCAD
Imports TORTERIO.TORTERIOTools

<Serializable()>
Public Class AcScriptObjects_RenameAttributesFromPrompt
    Inherits CBoxBase

#Region "AUTOCAD-SCRIPT-ELEMENT-PROPERTIES"

    ''' <summary>
    ''' Backing field for SearchBlkName. Its initial '*' matches the DefaultValue attribute, so a
    ''' property grid shows the untouched value as the default. A null or empty value makes
    ''' executeFunction stop before it touches the drawing.
    ''' </summary>
    Private pSearchBlkName As String = "*"

    ''' <summary>
    ''' Several names are separated by ';', which becomes ',' before the selection helper is called;
    ''' e.g. 'PUMP*;VALVE' is passed on as 'PUMP*,VALVE'.
    ''' </summary>
    <Browsable(True), DefaultValue("*"), DisplayName("Blockname"),
    Description("Name of blocks to edit (multiple names allowed, separated by ';', wildchar allowed)" & vbNewLine & "Name des zu bearbeitenden Blockes (Mehrfachangaben zulässig, durch ';' getrennt, Wildchar möglich)"),
    Category("Function-Details")>
    Public Property SearchBlkName As String
        Get
            Return pSearchBlkName
        End Get
        Set(value As String)
            pSearchBlkName = value
        End Set
    End Property

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The language code is upper-cased before the test, so 'de' and 'DE-AT' both choose
            ' German; every other code gets English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Attributnamen -STERN- umbenennen aus Attributeingabeaufforderung"
            Else
                Return "Rename attribute-tag -ASTERISK- from attribute-prompt"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                ' The long group name is prefixed, followed by a line break, so the description
                ' starts with the step's group.
                Return AcScriptItemGroupName & ": " & vbNewLine & _
                        "Attribute in bestehenden Blockeinfügungen/Blockdefinitionen umbenennen, Attributname aus Eingabeaufforderung"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & _
                        "Rename attributes within existing block-insertions/-definitions, attribute-tag from attribute-prompt."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group title is read from a per-language table indexed by the numeric language
            ' code.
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
            ' These are the same strings that AcScriptItemName returns.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Attributnamen -STERN- umbenennen aus Attributeingabeaufforderung"
            Else
                Return "Rename attribute-tag -ASTERISK- from attribute-prompt"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strTMP As String = ""

        ' Paragraph breaks come from appending vbNewLine twice; a single vbNewLine only wraps a
        ' sentence.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            strTMP = "Diese Funktion benennt Attribute in Blöcken (Blockdefinitionen und Blockeinfügungen) um."
            strTMP = strTMP & vbNewLine
            strTMP = strTMP & vbNewLine & _
                        "Es wird nach Blöcken entsprechend des Filters gesucht. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            strTMP = strTMP & vbNewLine
            strTMP = strTMP & vbNewLine & _
                     "Es werden alle Blockeinfügungen durchgegangen und nach Attributen mit Attributname '*' gesucht"
            strTMP = strTMP & vbNewLine & _
                     "und, wenn gefunden, wird das Attribute entsprechend der Attributeingabeaufforderung umbenannt (verbotene Zeichnen für einen Attributtag wird durch '_' ersetzt."
            strTMP = strTMP & vbNewLine
            strTMP = strTMP & vbNewLine & _
                     "Sollte ein Attribute mit dem neuen Namen schon existieren, dann wird nicht umbenannt."
        Else
            strTMP = "This function renames an attribute (within block-insertions as well as within block-definitions)"
            strTMP = strTMP & vbNewLine
            strTMP = strTMP & vbNewLine & _
                        "It will search for block-insertions defined by a filter. This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            strTMP = strTMP & vbNewLine
            strTMP = strTMP & vbNewLine & _
                     "The selected block-insertions will be scanned for an attribute with attribute-tag = '*'"
            strTMP = strTMP & vbNewLine & _
                        "if such an attribute is found it's renamed with the attribute-prompt (characters which are not allowed as attribute-tag will be replaced by '_')."
            strTMP = strTMP & vbNewLine
            strTMP = strTMP & vbNewLine & _
                     "If an attribute with the new name already exists, nothing will be renamed."
        End If

        Return strTMP
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            ' Comma-separated list of name patterns, one of them ending in a '*' wildcard.
            Return "TORTERIO_*,DALVOVO"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-05-05"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-05-05"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' The Try block only sets the result, so the method does no setup and returns True for any
        ' Path; True means success here, as it does in executeFunction.
        Dim blnERR As Boolean = False

        Try


            blnERR = True

        Catch ex As Exception

        End Try

        Return blnERR
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' blnERR holds success rather than an error: the method returns True when it commits and
        ' False when no filter is set or any step throws.
        Dim blnERR As Boolean = True

        If blnERR = True Then
            If String.IsNullOrEmpty(pSearchBlkName) = True Then
                blnERR = False

                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True _
                    Then TORTERIOMessaging.MessageAdd2("Kein Blockname angegeben, Funktion abgebrochen.", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing) _
                    Else TORTERIOMessaging.MessageAdd2("No blockname defined, function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
        End If

        If blnERR = True Then
            'Lock the document
            Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing

            'Start a transaction
            Dim t As Teigha.DatabaseServices.Transaction = Nothing

            Try
                ' The lock is needed when the database is changed from a context that does not
                ' lock the document itself, such as a modeless dialog or the application context.
                docLock = AcadDoc.LockDocument()
                t = AcadDoc.Database.TransactionManager.StartTransaction

                Dim idCOL As ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, t, pSearchBlkName.Replace(";", ","), "*", False, False, "")
                Dim idOid As ObjectId = Nothing
                Dim blkREF As BlockReference = Nothing
                Dim tRec As BlockTableRecord = Nothing
                Dim idoTREC As ObjectId = Nothing
                Dim attDEF As AttributeDefinition = Nothing
                Dim idOAtt As ObjectId = Nothing
                Dim attREF As AttributeReference = Nothing
                Dim strNewAttTag As String = ""
                Dim idxArr As Integer = 0

                Dim dictBlkDefAttTagOld As New Generic.Dictionary(Of Teigha.DatabaseServices.ObjectId, Generic.Dictionary(Of Integer, String))
                Dim dictAttTagsOld As Generic.Dictionary(Of Integer, String)

                For Each idOid In idCOL
                    ' Ids that are invalid or erased are skipped without error.
                    If idOid.IsValid = True AndAlso idOid.IsErased = False Then

                        blkREF = t.GetObject(idOid, Teigha.DatabaseServices.OpenMode.ForRead)
                        tRec = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(t, blkREF, Teigha.DatabaseServices.OpenMode.ForRead, True)

                        '-----------------------------------------------------------------------
                        'Alle neuen Attributnamen für Blockrecord ermitteln und ggf. anpassen
                        '-----------------------------------------------------------------------
                        If dictBlkDefAttTagOld.ContainsKey(tRec.ObjectId) = False Then
                            dictAttTagsOld = New Generic.Dictionary(Of Integer, String)

                            For Each idoTREC In tRec
                                If idoTREC.IsValid = True AndAlso idoTREC.IsErased = False AndAlso (idoTREC.ObjectClass.DxfName = "ATTDEF") Then
                                    attDEF = t.GetObject(idoTREC, OpenMode.ForRead)

                                    'Attributname muss sich geändert haben
                                    If attDEF.Tag = "*" Then
                                        ' For example, the prompt 'Länge m' becomes 'LAENGE_M',
                                        ' provided no letter of it is in DisallowedCharForNAMES.
                                        strNewAttTag = getAttTagNew(attDEF.Prompt)
                                        ' A tag the block already has (also one given just before
                                        ' from the same prompt) is not given again.
                                        For Each idoTAG As ObjectId In tRec
                                            If idoTAG.ObjectClass.DxfName = "ATTDEF" AndAlso CType(t.GetObject(idoTAG, OpenMode.ForRead), AttributeDefinition).Tag.ToUpper = strNewAttTag Then strNewAttTag = ""
                                        Next

                                        ' A prompt that yields no characters, or a tag that exists,
                                        ' leaves the definition tagged '*'.
                                        If strNewAttTag.Length > 0 Then
                                            ' The definition was opened ForRead and must be
                                            ' upgraded before its tag can be written.
                                            If attDEF.IsWriteEnabled = False Then attDEF.UpgradeOpen()
                                            attDEF.Tag = strNewAttTag
                                        End If
                                        ' The key is the position among the '*' definitions that
                                        ' insertions carry (0, 1, 2, ...; constant ones have no
                                        ' attribute there); "" where the prompt gives no new tag.
                                        If Not attDEF.Constant Then dictAttTagsOld.Add(dictAttTagsOld.Count, strNewAttTag)

                                    End If
                                End If
                            Next

                            ' The list is stored even when it is empty. A second scan would find
                            ' no '*' definitions left after the renaming and would leave the
                            ' references untouched.
                            dictBlkDefAttTagOld.Add(tRec.ObjectId, dictAttTagsOld)
                        End If
                        '-----------------------------------------------------------------------


                        '----------------------------------------------------------------------
                        'Bei allen Blockeinfügungen die "alten" durch die neuen Namen ersetzen
                        '----------------------------------------------------------------------
                        idxArr = 0
                        ' This lookup always succeeds, because the entry was added above whenever
                        ' it was missing.
                        dictAttTagsOld = dictBlkDefAttTagOld(tRec.ObjectId)
                        ' A definition without '*' attribute definitions gives an empty list, and
                        ' its insertions are not opened for writing.
                        If Not dictAttTagsOld Is Nothing AndAlso dictAttTagsOld.Count > 0 Then
                            'Attribute der Blockeinfügung durchgehen und Namen wenn nötig ändern
                            For Each idOAtt In blkREF.AttributeCollection
                                If idOAtt.IsValid = True AndAlso idOAtt.IsErased = False Then
                                    attREF = t.GetObject(idOAtt, OpenMode.ForRead)

                                    'Attribute mit Namen '*' wurden umbenannt
                                    If attREF.Tag = "*" Then
                                        If attREF.IsWriteEnabled = False Then attREF.UpgradeOpen()

                                        ' Insertions keep their own tag copies, so they still read
                                        ' '*' after the definition was renamed. Each '*' reference
                                        ' takes the next new tag in order, which assumes insertion
                                        ' attributes follow the order of the definition's
                                        ' attributes. If a reference has more '*' tags than the
                                        ' list holds, the lookup throws and the whole transaction
                                        ' is discarded. A definition without a new tag leaves '*'.
                                        If dictAttTagsOld(idxArr) <> "" Then attREF.Tag = dictAttTagsOld(idxArr)
                                        idxArr += 1
                                    End If
                                End If
                            Next
                        End If
                        '----------------------------------------------------------------------

                    End If
                Next

                ' A commit is reached only after every insertion has been processed. Disposing an
                ' uncommitted transaction aborts it, so one failure also undoes the definition
                ' renames made before it.
                t.Commit()
                blnERR = True

            Catch ex As Exception
                ' The exception is passed to the message helper together with the text.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True _
                Then TORTERIOMessaging.MessageAdd2("Fehler beim Bearbeiten des Attributs.", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing) _
                Else TORTERIOMessaging.MessageAdd2("Error modifying attribute.", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                blnERR = False

            Finally
                ' The transaction is disposed before the lock is released. The null checks cover a
                ' failure inside LockDocument or StartTransaction, which leaves these variables
                ' Nothing.
                If t Is Nothing = False Then
                    t.Dispose()
                    t = Nothing
                End If
                If docLock Is Nothing = False Then
                    docLock.Dispose()
                    docLock = Nothing
                End If
            End Try
        End If

        Return blnERR
    End Function

    ''' <summary>
    ''' Builds a tag from the prompt one character at a time: German umlauts and 'ß' become
    ''' two-letter spellings, and whitespace or disallowed characters become '_'.
    ''' </summary>
    Private Function getAttTagNew(ByVal AttPrompt As String) As String
        Dim strTMP = ""
        ' Upper-casing first means the umlaut cases only need their capital forms.
        Dim strREST As String = AttPrompt.ToUpper

        Do While strREST.Length > 0
            ' Left and Mid consume the string from the front; Mid of a one-character string
            ' returns "", which ends the loop.
            Dim strCHAR As String = Left(strREST, 1)

            Select Case strCHAR
                Case "Ä" : strTMP = strTMP & "AE"
                Case "Ö" : strTMP = strTMP & "OE"
                Case "Ü" : strTMP = strTMP & "UE"
                Case "ß" : strTMP = strTMP & "SS"
                Case Else
                    ' A whitespace character (trims to "") is not allowed in a tag either.
                    If strCHAR.Trim = "" OrElse strCHAR.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                        strTMP = strTMP & "_"
                    Else
                        strTMP = strTMP & strCHAR
                    End If
            End Select

            strREST = Mid(strREST, 2)
        Loop

        ' An empty prompt returns "", which the caller treats as having no new tag.
        Return strTMP
    End Function

#End Region


End Class

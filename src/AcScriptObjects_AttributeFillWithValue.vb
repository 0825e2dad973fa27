' Fills one named attribute in filtered AutoCAD block references with a configured text, which may
' be built from other attribute values of the same block. The settings edited in the property grid
' are kept in private fields and read by executeFunction. executeFunction checks them, gets object
' ids from getSelectionSet_ByDynamicBlockNames, and writes the values inside one transaction while
' holding a document lock. A value with <<NAME>> tokens is expanded for each block by a
' left-to-right scanner, which replaces each token with what BlockRefGetAttValue returns for that
' name. Display texts are German when the language code begins with DE and English otherwise, and
' the constructor loads the tree icons from resources.
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxConstants
Imports System.Xml.Serialization
Imports System.ComponentModel

<Serializable()> _
Public Class AcScriptObjects_AttributeFillWithValue
    Inherits CBoxBase

    ''' <summary>
    ''' Both filters start as "*", and the setters turn blank input back into "*", so by default
    ''' every block name and every layer is accepted.
    ''' </summary>
    Private pBlkNameFilter As String = "*"
    Private pLayerNameFilter As String = "*"
    ''' <summary>
    ''' Empty until set, and executeFunction refuses to run while this is blank after trimming.
    ''' </summary>
    Private pAttTag As String = ""
    ''' <summary>
    ''' Stored untrimmed and written verbatim, unless it holds both "&lt;&lt;" and "&gt;&gt;", in
    ''' which case it is treated as a template.
    ''' </summary>
    Private pNewValue As String = ""
    ''' <summary>
    ''' When False, only attributes whose text is blank after trimming are written.
    ''' </summary>
    Private pNewValOverwriteExistingValue As Boolean = True
    ''' <summary>
    ''' This flag and the next one go straight to the selection helper, together with the two
    ''' filters.
    ''' </summary>
    Private pManualSelection As Boolean = False
    Private pModelSpaceOnly As Boolean = True

    ' Icons:
    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing

    ''' <summary>
    ''' Field initialisers run before this body, so both icon fields are still Nothing here and are
    ''' loaded from the resources; a failing resource load is swallowed and leaves that icon
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        ' USING constructor to force loading images from resourcedlls and override potential base images

        If pUserDef_FunctionTreeIconImageSmall Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BlockAttCountVal_16x16
            Catch ex As Exception
            End Try
        End If

        If pUserDef_FunctionTreeIconImageLarge Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BlockAttCountVal_32x32
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region "Icon-Images"
    <Browsable(True),
        XmlIgnore(),
        DisplayName("		Function Tree-IconImage small"),
        Description("Icon for function/node in tree"),
        Category("Global"),
        Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall() As Image
        Get
            ' Returns this class's copy, not the base class's.
            Return Me.pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(ByVal value As Image)
            Dim old As Image = pUserDef_FunctionTreeIconImageSmall
            Me.pUserDef_FunctionTreeIconImageSmall = value
            ' The image is stored here and also handed to the base property, so both copies hold
            ' the same image.
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property

    <Browsable(True),
        XmlIgnore(),
        DisplayName("		Function Tree-IconImage large"),
        Description("Icon for function/node in tree (preview in popup)"),
        Category("Global"),
        Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge() As Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(ByVal value As Image)
            Dim old As Image = pUserDef_FunctionTreeIconImageLarge
            Me.pUserDef_FunctionTreeIconImageLarge = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property
#End Region

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' ToUpper makes the test case-insensitive, so "de" or "de-AT" choose German, while any
            ' other code, including an empty one, gives English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute mit neuem Wert befüllen"
            Else
                Return "Fill attribute with new value"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The localised group name is prefixed, followed by a line break, before the short
                ' text.
                Return AcScriptItemGroupName & ": " & vbNewLine & "Attribute mit neuem Wert befülle."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Fill attribute with new value."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is picked from the shared constant by the numeric language code.
            Return CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always True, so the function is offered without any availability check.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Attribute mit neuem Wert befüllen"
            Else
                Return "Fill attribute with new value"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Built by concatenation, where a doubled vbNewLine separates the first paragraph from the
    ''' rest.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim retStr As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            retStr = "Diese Funktion befüllt Attribute (entsprechend der eingestellten Filterkriterien) mit einem hier definierten neuen Wert"
            retStr &= vbNewLine
            retStr &= vbNewLine & "Gefiltert wird nach Layername und Blockname. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
            retStr &= vbNewLine & "Wird das Attribut lt. Namensangabe darin gefunden, wird diesem Attribut der hier definierte neue Wert zugewiesen."
            retStr &= vbNewLine & "Es kann eingestellt werden, ob alle Attributsvorkommen befüllt werden oder nur die Attribute ausgefüllt werden, die aktuell leer sind."
            retStr &= vbNewLine & "Um Werte aus bestehenden Blockattributen zu verwenden können diese in doppelten spitzen Klammern eingeschlossen verwendet werden. Beispiel: <<RAUMID>>-<<RAUMBEZ>> ... bedeutet Attributswert 'RAUMID' auslesen, Attributeswert 'RAUMBEZ' auslesen und mit Bindestrich getrennt in das Zielattribut einsetzen."
        Else
            ' English
            retStr = "This function fills attributes with the value defined in this property setting ()"
            retStr &= vbNewLine
            retStr &= vbNewLine & "Objects can be filtered by Layernames as well as Blocknames. This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
            retStr &= vbNewLine & "If an attribut with the defined name exists in that block the enw value is filled into this attribute."
            retStr &= vbNewLine & "It can be configured, if all attributes get new values or only attributes which are currently empty."
            retStr &= vbNewLine & "To use existing values of other attributes inside the block you need to use this syntax: <<ATTNAME>>, as a sample: <<ROOMID>>-<<ROOMNAME>> ... will read the value of attribute 'ROOMID' and attribute 'ROOMNAME' and write this values (with the slash between them) into the destination attribute."
        End If

        Return retStr
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2018-10-09" ' "yyyy-MM-dd"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-02-24" ' "yyyy-MM-dd"
        End Get
    End Property

    ''' <summary>
    ''' The Try body only sets the flag, so this returns True and nothing is read from Path.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim initOK As Boolean = False
        Try

            initOK = True
        Catch ex As Exception
        End Try
        Return initOK
    End Function

    ''' <summary>
    ''' Returns False when a required setting is blank or an exception occurs, and True otherwise,
    ''' even when no block is found or nothing is written.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        ' Diese Funktion befüllt Attribute (entsprechend der eingestellten Filterkriterien) mit einem hier definierten neuen Wert
        ' Gefiltert wird nach Layername und Blockname. Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden
        ' Wird das Attribut lt. Namensangabe darin gefunden, wird diesem Attirbt ier der hier definierte neue Wert zugewiesen.
        ' Es kann eingestellt werden, ob alle Attributsvorkommen befüllt werden oder nur die Attributem die aktuell leer sind.

        Dim initOK As Boolean = True

        'setup variables
        Dim AcEditor As Editor = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim Trans1 As Transaction = Nothing

        Try
            AcEditor = AcadDoc.Editor
            ' The lock is held for the whole run and released in Finally, after the transaction
            ' has been disposed.
            AcadDocLock = AcadDoc.LockDocument

            ' The checks run in the order block filter, layer filter, attribute tag; only the
            ' first blank one is reported, and no transaction is started.
            If String.IsNullOrEmpty(pBlkNameFilter.Trim) Then
                initOK = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Kein 'BlockName-Filter' angegeben, Funktion abgebrochen!", Nothing, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
                Else
                    ' English
                    MessageAdd2("'BlockName-Filter' not defined, function cancelled!", Nothing, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
                End If

            ElseIf String.IsNullOrEmpty(pLayerNameFilter.Trim) Then
                initOK = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Kein 'Layername-Filter' angegeben, Funktion abgebrochen!", Nothing, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
                Else
                    ' English
                    MessageAdd2("'LayerName-Filter' not defined, function cancelled!", Nothing, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
                End If

            ElseIf String.IsNullOrEmpty(pAttTag.Trim) Then
                initOK = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Kein 'Attributename' angegeben, Funktion abgebrochen!", Nothing, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
                Else
                    ' English
                    MessageAdd2("'Attributename' not defined, function cancelled!", Nothing, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
                End If

            Else
                ' Every read and write below uses this one transaction, so if an exception occurs
                ' part way it is disposed uncommitted and no change is kept.
                Trans1 = AcadDoc.Database.TransactionManager.StartTransaction()

                ' The start value is replaced in both branches below.
                Dim SelectMessage As String = "Blöcke wählen: "
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    SelectMessage = "Blöcke wählen: "
                Else
                    ' English
                    SelectMessage = "Select blocks: "
                End If

                ' The filters and both flags are passed through unchanged, and the ids returned
                ' are tested for being block references further down.
                Dim SelectionSet As ObjectIdCollection = getSelectionSet_ByDynamicBlockNames(AcEditor, Trans1, pBlkNameFilter, pLayerNameFilter, pModelSpaceOnly, pManualSelection, SelectMessage)

                ' Nothing and an empty collection are handled alike: the transaction is only
                ' disposed, and the function still returns True.
                If SelectionSet Is Nothing OrElse SelectionSet.Count = 0 Then
                    ' keine Einfügepunkte gefunden >> Meldung ausgeben
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & "No block-insertions found", True, False, True)
                Else
                    ' Counts written attributes, which is at most one per block because of the
                    ' Exit For after the first matching tag.
                    Dim Counter As Integer = 0

                    ' Ids that are not block references yield Nothing from TryCast and are
                    ' skipped.
                    For Each xobjID As ObjectId In SelectionSet
                        ' Objekt durchlaufen
                        Dim SourceBlkRef As BlockReference = TryCast(Trans1.GetObject(xobjID, OpenMode.ForRead), BlockReference)

                        ' open attribute and set values
                        If SourceBlkRef IsNot Nothing Then
                            If SourceBlkRef.AttributeCollection IsNot Nothing AndAlso SourceBlkRef.AttributeCollection.Count > 0 Then
                                For Each attID As ObjectId In SourceBlkRef.AttributeCollection
                                    ' Invalid or erased attribute ids are skipped before they are
                                    ' opened.
                                    If attID.IsValid AndAlso Not attID.IsErased Then
                                        Dim attRef As AttributeReference = TryCast(Trans1.GetObject(attID, OpenMode.ForRead), AttributeReference)
                                        ' Both sides are upper-cased, so "roomid" matches
                                        ' "ROOMID"; AttTag is not trimmed here, so any surrounding
                                        ' spaces must match as well.
                                        If attRef.Tag.ToUpper = pAttTag.ToUpper Then
                                            ' Written when the current text is blank after
                                            ' trimming or when overwriting is on; otherwise the
                                            ' attribute is left as is, but it still ends the
                                            ' search in this block.
                                            If attRef.TextString.Trim.Length = 0 OrElse Me.NewValOverwriteExiting = True Then
                                                ' Both markers must occur somewhere, so a value such
                                                ' as "A<<B" is written literally by the Else branch.
                                                If pNewValue.Contains("<<") AndAlso pNewValue.Contains(">>") Then
                                                    ' es sind Attributswerte enthalten
                                                    Dim NewValTotal As String = ""
                                                    Dim tmpNewVal As String = pNewValue
                                                    ' Each pass consumes at most one complete token. The
                                                    ' loop ends on the first pass that finds none,
                                                    ' appending the rest, or after 100 passes, in which
                                                    ' case text still left in tmpNewVal is not added.
                                                    For ii1 As Integer = 0 To 99
                                                        ' IndexOf gives zero-based positions while Mid below
                                                        ' is one-based. Math.Max keeps the next search start
                                                        ' at zero or above when no "<<" exists, because a
                                                        ' negative start makes IndexOf throw.
                                                        Dim Pos1 As Integer = tmpNewVal.IndexOf("<<")
                                                        ' Only a ">>" after the "<<" closes the token.
                                                        Dim Pos2 As Integer = tmpNewVal.IndexOf(">>", Math.Max(Pos1, 0))
                                                        ' With ">>A<<B", Pos1 is 3 and no ">>" follows it,
                                                        ' so Pos2 is -1 and the whole text is appended
                                                        ' literally.
                                                        If Pos1 >= 0 AndAlso Pos2 >= 0 Then
                                                            If Pos1 > 0 Then
                                                                ' Rest vor den << dazu übernehmen
                                                                NewValTotal &= Mid(tmpNewVal, 1, Pos1)
                                                                ' Mid(tmp, 1, Pos1) is exactly the Pos1 characters
                                                                ' before "<<", and Mid(tmp, Pos1 + 1) starts at "<<"
                                                                ' itself. After the re-scan Pos1 is 0 and Pos2 is
                                                                ' the first ">>".
                                                                tmpNewVal = Mid(tmpNewVal, Pos1 + 1) ' Text ab "<<" übernehmen für nächsten Scan
                                                                Pos1 = tmpNewVal.IndexOf("<<")
                                                                Pos2 = tmpNewVal.IndexOf(">>")
                                                            End If
                                                            ' gefundenen Attributsnamen auslesen
                                                            Dim AttName As String = Mid(tmpNewVal, Pos1 + 3, Pos2 - 2)
                                                            ' With Pos1 at 0, Mid(tmp, 3, Pos2 - 2) takes the
                                                            ' characters between the markers. For
                                                            ' "<<ROOMID>>-<<ROOMNAME>>", Pos2 is 8, the name is
                                                            ' "ROOMID", and Mid(tmp, 11) leaves "-<<ROOMNAME>>".
                                                            ' An empty token "<<>>" gives an empty name and adds
                                                            ' nothing.
                                                            If AttName.Length > 0 Then
                                                                ' Attributswert auslesen...
                                                                NewValTotal &= BlockRefGetAttValue(Trans1, SourceBlkRef.AttributeCollection, AttName)
                                                            End If
                                                            ' Rest der Zeichenkette ab ">>" übernehmen (für nächsten Scan)
                                                            tmpNewVal = Mid(tmpNewVal, Pos2 + 3)
                                                        Else
                                                            ' Rest enthält keine Attribute >> dranhängen und überspringen
                                                            NewValTotal &= tmpNewVal
                                                            ' In the example, the second pass appends "-" and
                                                            ' the value for ROOMNAME, leaving an empty rest; the
                                                            ' third pass finds no "<<", appends the empty rest
                                                            ' and leaves.
                                                            Exit For
                                                        End If

                                                    Next
                                                    ' neue Werte übernehmen
                                                    attRef = TryCast(Trans1.GetObject(attID, OpenMode.ForWrite), AttributeReference)
                                                    ' Reopened for write only when a value is actually
                                                    ' set, and the token lookups used this block's own
                                                    ' attribute collection, so each block gets its own
                                                    ' expanded text.
                                                    attRef.TextString = NewValTotal

                                                Else
                                                    ' kein Attributswerte enthalten, Zeichenkette unverändert übernehmen
                                                    attRef = TryCast(Trans1.GetObject(attID, OpenMode.ForWrite), AttributeReference)
                                                    ' A plain value, even an empty one, is copied
                                                    ' unchanged.
                                                    attRef.TextString = pNewValue

                                                End If
                                                ' Counted only when a write happened.
                                                Counter += 1
                                            End If
                                            ' The search stops at the first attribute with a
                                            ' matching tag, whether written or not, so later
                                            ' attributes with the same tag in this block are never
                                            ' reached.
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    Next
                    ' Committed once after all blocks, so all writes of this run are kept
                    ' together.
                    Trans1.Commit()
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' The number reports attributes written, not blocks selected.
                        TORTERIOAcConn.AcSendMessage(Counter.ToString & " Attribute befüllt.", True, False, True)
                    Else
                        ' English
                        TORTERIOAcConn.AcSendMessage(Counter.ToString & " attributes filled.", True, False, True)
                    End If
                End If
            End If

        Catch ex As System.Exception
            ' Any exception from selection, reading or writing ends up here; the error is reported
            ' together with the exception, and the function returns False.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Befüllen der Attribute mit Zählerwerten.", ex, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
            Else
                MessageAdd2("Error assigning counter-values to attributes.", ex, MsgTypes.Err_TaskFailedButProgramCanContinue, False, Nothing)
            End If
            initOK = False

        Finally
            ' Disposing an uncommitted transaction discards its changes, and this happens before
            ' the document lock is released.
            If Trans1 IsNot Nothing Then Trans1.Dispose()
            Trans1 = Nothing
            If AcadDocLock IsNot Nothing Then AcadDocLock.Dispose()
            AcadDocLock = Nothing
        End Try
        Return initOK
    End Function


#Region "Properties Attributes - Action/Function related"

    ''' <summary>
    ''' DefaultValue("*") matches the field's initial value, so the property grid treats "*" as
    ''' unchanged. Several ";"-separated patterns are passed to the selection helper as one string.
    ''' </summary>
    <Browsable(True),
    DefaultValue("*"),
    DisplayName("BlockName-Filter"),
    Description("Name(s) of Blockreferences this function should work with (wildchar allowed, multiple names separated by ';')." & vbNewLine & "Filter für Blocknamen, Wildchar erlaubt, Mehrfachangaben durch ';' getrennt."),
    Category("Function-Details")>
    Public Property BlkNameFilter() As String
        Get
            Return Me.pBlkNameFilter
        End Get
        Set(ByVal value As String)
            ' Blank input becomes "*" and other input is stored trimmed, so this setter never
            ' stores a blank filter.
            If value.Trim.Length = 0 Then
                Me.pBlkNameFilter = "*"
            Else
                Me.pBlkNameFilter = value.Trim
            End If
        End Set
    End Property

    <Browsable(True),
    DefaultValue("*"),
    DisplayName("LayerName-Filter"),
    Description("Layername(s) of Blockreferences this function should work with (wildchar allowed, multiple names separated by ';')." & vbNewLine & "Filter für Layernamen, Wildchar erlaubt, Mehrfachangaben durch ';' getrennt."),
    Category("Function-Details")>
    Public Property LayerNameFilter() As String
        Get
            Return Me.pLayerNameFilter
        End Get
        Set(ByVal value As String)
            ' Same normalisation as the block-name filter.
            If value.Trim.Length = 0 Then
                Me.pLayerNameFilter = "*"
            Else
                Me.pLayerNameFilter = value.Trim
            End If
        End Set
    End Property

    <Browsable(True),
    DefaultValue(""),
    DisplayName("AttributeName"),
    Description("Name of the Attribute to apply the value to / Name des Attributs für Wertzuweisung."),
    Category("Function-Details")>
    Public Property AttTag() As String
        Get
            Return Me.pAttTag
        End Get
        Set(ByVal value As String)
            ' Stored as given, because executeFunction trims only to test for blank and compares
            ' the untrimmed tag.
            Me.pAttTag = value
        End Set
    End Property

    ''' <summary>
    ''' Tokens in &lt;&lt;NAME&gt;&gt; form are expanded for each block in executeFunction, and text
    ''' outside tokens is copied as is.
    ''' </summary>
    <Browsable(True),
    DisplayName("New Value"),
    Description("New value to set / Neuer Wert zu setzen." & vbNewLine & "If existing attribute values should be copied to this destination attribute the syntax is like this: <<ROOMID>>-<<ROOMNAME>> ... will get the value of attribute 'ROOMID' and value of attribute 'ROOMNAME' and write this new string into the destination attribute."),
    Category("Function-Details")>
    Public Property NewValue() As String
        Get
            Return Me.pNewValue
        End Get
        Set(ByVal value As String)
            ' Stored as given, so surrounding spaces end up in the attribute.
            Me.pNewValue = value
        End Set
    End Property

    <Browsable(True),
    DefaultValue(True),
    DisplayName("New Value: Overwrite existing Text"),
    Description("If the attribute already has a value, then should this value be overwritten or not." & vbNewLine & "Bestimmt, ob Attribute, die bereits ausgefüllt sind, überschrieben werden oder ignoriert werden."),
    Category("Function-Details")>
    Public Property NewValOverwriteExiting() As Boolean
        Get
            Return Me.pNewValOverwriteExistingValue
        End Get
        Set(ByVal value As Boolean)
            Me.pNewValOverwriteExistingValue = value
        End Set
    End Property

    ''' <summary>
    ''' When True, the choice of blocks is left to the selection helper together with the prompt
    ''' text built in executeFunction.
    ''' </summary>
    <Browsable(True),
    DefaultValue(False),
    DisplayName("Manual selection"),
    Description("Defines if all blocks according to filter should be used or the blocks should be selected manually." & vbNewLine & "Bestimmt, ob alle Blöcke entsprechend der Filterkriterien verwendet werden oder eine manuelle Selektion erfolgen soll."),
    Category("Function-Details")>
    Public Property ManualSelection() As Boolean
        Get
            Return Me.pManualSelection
        End Get
        Set(ByVal value As Boolean)
            Me.pManualSelection = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the selection helper, which decides whether only model-space references are
    ''' returned.
    ''' </summary>
    <Browsable(True),
    DefaultValue(True),
    DisplayName("Modelspace only"),
    Description("Work only on model-space objects." & vbNewLine & "Nur Modellbereichsobjekte bearbeiten."),
    Category("Function-Details")>
    Public Property ModelspaceOnly() As Boolean
        Get
            Return Me.pModelSpaceOnly
        End Get
        Set(ByVal value As Boolean)
            Me.pModelSpaceOnly = value
        End Set
    End Property

#End Region

End Class
